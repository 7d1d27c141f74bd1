Imports System.IO

''' <summary>
''' This is the default-instance form that Main runs. Load copies the settings into the
''' Comuni_Funzioni globals and starts TimerControllo, whose ticks poll the work folders and the
''' mailbox.
''' </summary>
Public Class MainForm

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' impostazioni nelle variabili globali
            USER_FTP = My.Settings.USER_FTP
            PASSWORD_FTP = My.Settings.PASSWORD_FTP
            USER_MAIL = My.Settings.USER_MAIL
            PASSWORD_MAIL = My.Settings.PASSWORD_MAIL
            INFO_RAGIONE_SOCIALE = My.Settings.RAGIONE_SOCIALE
            INFO_NOME_PC = My.Settings.NOME_PC
            INFO_NUMERO_HARD_DISK = My.Settings.NUMERO_HARD_DISK
            sAreaAppoggio = My.Settings.AREA_APPOGGIO
            AREA_LAVORO_PROGRAMMA = My.Settings.AREA_LAVORO_PROGRAMMA
            SERVER_FTP = My.Settings.SERVER_FTP
            SERVER_REST = My.Settings.SERVER_REST
            SERVER_SMTP = My.Settings.SERVER_SMTP
            SERVER_POP3 = My.Settings.SERVER_POP3
            PORTA_POP3 = My.Settings.PORTA_POP3

            ' This needs the two folder settings assigned just above.
            CreaAreaDiLavoro()

            DisplayList("NetServer", "avviato")
            ' This is reached only if every step above succeeded. An exception there leaves the
            ' timer off, so nothing is ever polled.
            TimerControllo.Start()
        Catch ex As Exception
            VisualizzaErrori("MainForm Load", ex.Message)
        End Try
    End Sub

    ' i job trovati nelle cartelle, a timer fermo: i job chiamano DoEvents
    Private Sub TimerControllo_Tick(sender As Object, e As EventArgs) Handles TimerControllo.Tick
        TimerControllo.Stop()
        Try
            ' Exit Try still runs Finally, so the timer restarts and the skipped work is tried
            ' again on the next tick.
            If UPLOAD_IN_CORSO Or DOWNLOAD_IN_CORSO Then Exit Try

            ' comandi FTP e fatture elettroniche
            For Each sFile As String In Directory.GetFiles("c:/bratator/netserver/ftp_server", "*.cmd")
                InviaFileFTP(sFile)
                ' The command file is removed once InviaFileFTP returns, so each file is attempted
                ' on one tick only. An upload left running stops the loop, and the remaining files
                ' wait.
                If File.Exists(sFile) Then File.Delete(sFile)
                If UPLOAD_IN_CORSO Then Exit Try
            Next

            ' mail chieste dai file .inv
            For Each sFile As String In Directory.GetFiles("c:/bratator/netserver/MailServer", "*.inv")
                LeggiComandiMailServer(sFile)
                If File.Exists(sFile) Then File.Delete(sFile)
            Next

            ' testo in Excel e Excel in testo
            If File.Exists("c:/bratator/netserver/FileTxtExcel.txt") Then
                LeggiTxtScriviExcel("c:/bratator/netserver/FileTxtExcel.txt")
                ' Both request files are deleted whatever the result, so a failed conversion is
                ' not retried.
                File.Delete("c:/bratator/netserver/FileTxtExcel.txt")
            End If
            If File.Exists("c:/bratator/netserver/FileCmdExcel.txt") Then
                LeggiFileExcel("c:/bratator/netserver/FileCmdExcel.txt")
                File.Delete("c:/bratator/netserver/FileCmdExcel.txt")
            End If

            ' file di questo cliente nella cartella FTP
            Dim sFileCliente As String = CheckRemoteFolder(SERVER_FTP, "")
            If sFileCliente <> "" Then
                ' SERVER_FTP may end with a slash, as the test value does, so the slash is trimmed
                ' before the call.
                DownLoadFileFTP(SERVER_FTP.TrimEnd("/"c), "c:/bratator/netserver/ftp_server", sFileCliente, True, "")
            End If

            RiceviPosta()

        Catch ex As Exception
            VisualizzaErrori("MainForm Timer", ex.Message)
        Finally
            ' This runs on every path, including after an exception, so polling resumes after a
            ' failed tick.
            TimerControllo.Start()
        End Try
    End Sub

    ' la posta di USER_MAIL per oggetto; i messaggi trattati si cancellano
    Public Sub RiceviPosta()
        Try
            ' With the test values Ditta, PC01 and HD123 this is "Ditta_PC01_HD123". A subject
            ' "Ditta_PC01_HD123:Part2" splits on ":Part" to that name and matches.
            Dim sCliente As String = INFO_RAGIONE_SOCIALE & "_" & INFO_NOME_PC & "_" & INFO_NUMERO_HARD_DISK
            Using oPop As New MailKit.Net.Pop3.Pop3Client()
                oPop.Connect(SERVER_POP3, PORTA_POP3, MailKit.Security.SecureSocketOptions.Auto)
                oPop.Authenticate(USER_MAIL, PASSWORD_MAIL)
                ' POP3 only marks messages as deleted until QUIT, which Disconnect(True) sends. So
                ' indexes stay valid through the loop, and an exception before that point commits
                ' no deletion.
                For i As Integer = 0 To oPop.Count - 1
                    ' solo le intestazioni: il messaggio intero si scarica se è da trattare
                    Dim sOggetto As String = oPop.GetMessageHeaders(i)(MimeKit.HeaderId.Subject)
                    If sOggetto = "CREA GRUPPO" Then
                        CREA_GRUPPO(oPop.GetMessage(i))
                    ElseIf sOggetto = "ELIMINA UTENTE GRUPPO" Then
                        ELIMINA_UTENTE_GRUPPO(oPop.GetMessage(i))
                    ElseIf Split(sOggetto, ":Part")(0) = sCliente Then
                        DisplayList("Posta per", sCliente)
                        ScaricaAllegati(oPop.GetMessage(i))
                    Else
                        ' Unrelated mail stays on the server, and its headers are fetched again on
                        ' every tick.
                        Continue For
                    End If
                    oPop.DeleteMessage(i)
                Next
                oPop.Disconnect(True)
            End Using
        Catch ex As Exception
            VisualizzaErrori("MainForm RiceviPosta", ex.Message)
        End Try
    End Sub

    ' numero progressivo che resta tra un avvio e l'altro
    Public Function GeneraCodiceProgressivo() As Long
        ' The new value is saved before it is returned, so 41 becomes 42 and that survives a
        ' restart even if the caller fails right after.
        My.Settings.CODICE_PROGRESSIVO = My.Settings.CODICE_PROGRESSIVO + 1
        My.Settings.Save()
        Return My.Settings.CODICE_PROGRESSIVO
    End Function

End Class
