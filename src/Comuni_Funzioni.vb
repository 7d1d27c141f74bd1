Imports System.IO

' variabili e funzioni comuni a tutti i moduli
Module Comuni_Funzioni

    ' i 24 campi del file comandi, nell'ordine di LeggiFileComandi
    Public Class ClsFileScambio
        ''' <summary>
        ''' ComuniTest counts 24 public fields here by reflection and checks that each value
        ''' survives writing and reading the command file.
        ''' </summary>
        Public Comando As String
        Public ProgressivoInvio As String
        Public Mittente As String
        Public Destinatario As String
        Public Oggetto As String
        Public Testo As String
        Public Allegato1 As String
        Public Allegato2 As String
        Public Allegato3 As String
        Public CC As String
        Public BC As String
        Public CreaZIP As String
        Public AreaZipToCompress As String
        Public LocalFileName As String
        Public LocalPath As String
        Public NomeFileZIP As String
        Public CentroRemoto As String
        Public RagioneSociale As String
        Public NomePC As String
        Public NumeroHarDisk As String
        Public DataInvio As String
        Public OraInvio As String
        Public FTP As String
        Public FatturaElettronica As String
    End Class

    ''' <summary>
    ''' The one current command for all modules. ComuniTest replaces this object between writing and
    ''' reading, so read the fields through this variable each time.
    ''' </summary>
    Public FileScambio As New ClsFileScambio

    ''' <summary>
    ''' These stay empty until MainForm_Load copies My.Settings into them, or Ambiente.Prepara does
    ''' in tests. CreaAreaDiLavoro needs sAreaAppoggio and AREA_LAVORO_PROGRAMMA set first.
    ''' </summary>
    Public sAreaAppoggio As String
    Public AREA_LAVORO_PROGRAMMA As String
    Public bRisposta As Boolean
    Public iRisposta As Integer
    Public sRisposta As String
    Public RISPOSTA_FUNZ_REST As String
    Public TIME_OUT_TRASMISSIONE As Integer
    Public USER_FTP As String
    Public PASSWORD_FTP As String
    Public USER_MAIL As String
    Public PASSWORD_MAIL As String
    Public UPLOAD_IN_CORSO As Boolean
    Public DOWNLOAD_IN_CORSO As Boolean
    Public INFO_RAGIONE_SOCIALE As String
    Public INFO_NOME_PC As String
    Public INFO_NUMERO_HARD_DISK As String
    Public SERVER_FTP As String
    Public SERVER_REST As String
    Public SERVER_SMTP As String
    Public SERVER_POP3 As String
    Public PORTA_POP3 As Integer

    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(MainForm)
    End Sub

    ' cartelle di lavoro e database, se mancano
    Public Sub CreaAreaDiLavoro()
        Try
            ' Existing folders are left as they are. If sAreaAppoggio is Nothing, CreateDirectory
            ' throws, so the later folders and the database are skipped. If AREA_LAVORO_PROGRAMMA
            ' is Nothing, the folder "/Excel" is created instead.
            For Each sCartella As String In {"c:/bratator/netserver/ftp_server", "c:/bratator/netserver/MailServer",
                                             "c:/bratator/netserver/MailServerRisp", sAreaAppoggio, AREA_LAVORO_PROGRAMMA & "/Excel"}
                Directory.CreateDirectory(sCartella)
            Next
            CreaDatabase("c:/bratator/netserver/NetServerDb.mdb")
        Catch ex As Exception
            VisualizzaErrori("CreaAreaDiLavoro", ex.Message)
        End Try
    End Sub

    ' crea il database dallo schema NetServerDb.sql se manca
    Public Sub CreaDatabase(ByVal sFileDb As String)
        Try
            ' An existing file returns at once, so later changes to the schema never reach it.
            If File.Exists(sFileDb) Then Return
            ' The schema file is looked up beside the assembly that holds MainForm, not in the
            ' current folder.
            Dim sSchema = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(MainForm).Assembly.Location), "NetServerDb.sql"))
            Using conn As New System.Data.OleDb.OleDbConnection(connectionString)
                conn.Open()
                ' The schema is cut at every ";", so a semicolon inside a literal would split a
                ' statement. Blank pieces are skipped, and the first failing statement aborts the
                ' rest.
                For Each sSql As String In Split(sSchema, ";")
                    If sSql.Trim() <> "" Then
                        Using cmd As New System.Data.OleDb.OleDbCommand(sSql, conn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            VisualizzaErrori("CreaDatabase", ex.Message)
        End Try
    End Sub

    ' una riga con l'ora nella lista della finestra
    Public Sub DisplayList(ByVal s1 As String, ByVal s2 As String)
        ' This works on a form control, so call it on the window's thread. Setting TopIndex keeps
        ' the newest line in view.
        MainForm.LstMessaggi.Items.Add(Format(Now, "dd/MM/yyyy HH:mm:ss") & "  " & s1 & "  " & s2)
        MainForm.LstMessaggi.TopIndex = MainForm.LstMessaggi.Items.Count - 1
    End Sub

    ' il programma gira senza operatore: l'errore va nella lista e si prosegue
    Public Sub VisualizzaErrori(ByVal sDove As String, ByVal sMessaggio As String)
        DisplayList("ERRORE " & sDove, sMessaggio)
    End Sub

    ' attende n millisecondi lasciando viva la finestra
    Public Sub Pausa(ByVal iMillisecondi As Integer)
        ' DoEvents lets timers and clicks run during the wait, so other handlers can execute in
        ' the middle of the caller. Pausa(500) lasts at least 500 ms.
        Dim dFine As Date = Now.AddMilliseconds(iMillisecondi)
        Do While Now < dFine
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    Public Sub ShowInfo(ByVal sMessaggio As String, ByVal x As Integer, ByVal y As Integer)
        Try
            frmInfo.LblMessaggio.Text = sMessaggio
            ' The form is shown without blocking, and one DoEvents paints the label before the
            ' caller's work goes on.
            frmInfo.Show()
            Application.DoEvents()
        Catch ex As Exception
            VisualizzaErrori("ShowInfo", ex.Message)
        End Try
    End Sub

    ' divide il file in sFile.Part1 .. sFile.PartN di al massimo iDimensione byte, restituisce N
    Public Function SplitFile(ByVal sFile As String, ByVal iDimensione As Integer) As Integer
        ' For example, 1025 bytes with iDimensione 1024 give a Part1 of 1024 bytes and a Part2 of
        ' 1 byte, and 2 is returned. An empty file returns 0 and writes no parts.
        Dim iNumParti As Integer = 0
        Try
            Dim bBuffer(iDimensione - 1) As Byte
            Dim iLetti As Integer
            Using fsIn As FileStream = File.OpenRead(sFile)
                Do
                    iLetti = fsIn.Read(bBuffer, 0, iDimensione)
                    If iLetti = 0 Then Exit Do
                    iNumParti = iNumParti + 1
                    ' File.Create overwrites a part of the same name, but higher-numbered parts
                    ' left by an earlier, longer split stay on disk.
                    Using fsOut As FileStream = File.Create(sFile & ".Part" & iNumParti)
                        fsOut.Write(bBuffer, 0, iLetti)
                    End Using
                Loop
            End Using
        Catch ex As Exception
            VisualizzaErrori("SplitFile", ex.Message)
        End Try
        ' After an error, the number of parts already written is returned.
        Return iNumParti
    End Function

End Module
