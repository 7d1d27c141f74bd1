<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' cartella di lavoro nuova per ogni esecuzione e globali come li imposta MainForm
Module Ambiente
    ' cartelle dei server di stubs/avvia_server.sh
    Public ReadOnly STUBS As String = If(Environment.GetEnvironmentVariable("NETSERVER_STUBS"), "/tmp/netserver-stubs")
    Public ReadOnly CARTELLA_FTP As String = STUBS & "/ftp/fileserver/files_server_out"
    ''' <summary>
    ''' This flag is module-level, so the one-time setup runs once per test run across all classes.
    ''' The assembly attribute keeps tests sequential, so constructors never race here.
    ''' </summary>
    Private bPronto As Boolean

    Public Sub Prepara()
        If Not bPronto Then
            ' Each process gets its own folder. On Unix "c:/..." is not a rooted path, so once
            ' CurrentDirectory points here, every such path in the program resolves inside this
            ' folder.
            Dim sCartella = Path.Combine(Path.GetTempPath(), "netserver-test-" & Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(sCartella)
            Environment.CurrentDirectory = sCartella
            ' The stub mailbox is emptied once so that MailRicevute sees only this run's mail. If
            ' either folder is missing, GetFiles throws and every test constructor fails.
            For Each sFile In Directory.GetFiles(STUBS & "/mail/Maildir/new").Concat(Directory.GetFiles(STUBS & "/mail/Maildir/cur"))
                File.Delete(sFile)
            Next
            bPronto = True
        End If
        ' These are reset on every call, and xUnit builds a new test class instance for each test.
        ' So a test that changes a global does not affect the next one.
        sAreaAppoggio = "c:/bratator/netserver/Appoggio"
        AREA_LAVORO_PROGRAMMA = "c:/bratator/netserver"
        USER_FTP = "netserver"
        PASSWORD_FTP = "ftp_segreta"
        SERVER_FTP = "ftp://127.0.0.1:2121/fileserver/files_server_out/"
        USER_MAIL = "netserver@localhost"
        PASSWORD_MAIL = "mail_segreta"
        SERVER_SMTP = "localhost"
        SERVER_POP3 = "127.0.0.1"
        PORTA_POP3 = 1110
        SERVER_REST = "http://127.0.0.1:8085/FatturazioneXmlUser.svc/rest/"
        INFO_RAGIONE_SOCIALE = "Ditta"
        INFO_NOME_PC = "PC01"
        INFO_NUMERO_HARD_DISK = "HD123"
        CreaAreaDiLavoro()
    End Sub
End Module

Module Aiuti
    ' le risposte asincrone tornano sul thread della finestra, come nel programma
    Public Sub AttendiFinoA(ByVal fCondizione As Func(Of Boolean), Optional ByVal iSecondi As Integer = 30)
        ' This returns on success or after iSecondi without failing, so the caller must assert the
        ' condition itself. DoEvents lets the asynchronous replies reach their handlers.
        Dim dFine = Now.AddSeconds(iSecondi)
        Do Until fCondizione() OrElse Now > dFine
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ' zip con il FileComandi.txt dei campi di FileScambio, come lo spedisce NetServer
    Public Function CreaZipComandi(ByVal sZip As String) As String
        Dim sDir = "c:/bratator/prova_zip"
        ' The folder is wiped so the zip holds only FileComandi.txt, written from the current
        ' FileScambio.
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
        Directory.CreateDirectory(sDir)
        ScriviFileComandi(sDir & "/FileComandi.txt")
        ' CreateFromDirectory throws if the destination already exists, hence the delete.
        If File.Exists(sZip) Then File.Delete(sZip)
        Compression.ZipFile.CreateFromDirectory(sDir, sZip)
        Return sZip
    End Function

    ' le mail consegnate dal server SMTP nella Maildir, con quell'oggetto
    Public Function MailRicevute(ByVal sOggetto As String) As List(Of MimeKit.MimeMessage)
        Dim lista As New List(Of MimeKit.MimeMessage)
        For Each sCartella In {"new", "cur"}
            For Each sFile In Directory.GetFiles(STUBS & "/mail/Maildir/" & sCartella)
                Dim oMessaggio = MimeKit.MimeMessage.Load(sFile)
                If oMessaggio.Subject = sOggetto Then lista.Add(oMessaggio)
            Next
        Next
        Return lista
    End Function

    ''' <summary>
    ''' The query must name its count column N, and each value binds by position to a "?".
    ''' </summary>
    Public Function ContaRighe(ByVal sSql As String, ParamArray valori() As Object) As Long
        Using conn As New System.Data.OleDb.OleDbConnection(connectionString)
            conn.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSql, conn)
            For Each v In valori
                cmd.Parameters.AddWithValue("", v)
            Next
            Dim reader = cmd.ExecuteReader()
            reader.Read()
            Return reader("N")
        End Using
    End Function

    Public Function Messaggio(ByVal sOggetto As String, ByVal sAllegato As String, Optional ByVal sNomeAllegato As String = Nothing) As MimeKit.MimeMessage
        Dim oMessaggio As New MimeKit.MimeMessage()
        oMessaggio.Subject = sOggetto
        Dim oCorpo As New MimeKit.BodyBuilder()
        ' The attachment name defaults to the file's own name. sNomeAllegato lets a test send a
        ' different name.
        oCorpo.Attachments.Add(If(sNomeAllegato, Path.GetFileName(sAllegato)), File.ReadAllBytes(sAllegato))
        oMessaggio.Body = oCorpo.ToMessageBody()
        Return oMessaggio
    End Function
End Module
