' Sends email over SMTP with up to three file attachments, either blocking or awaited, and saves
' or loads a line-per-field command file into the shared FileScambio record. Both send functions
' build the message the same way. The sender is the account USER_MAIL with a display name, the
' recipient can be redirected to that same account, and attachments are added only for non-empty
' paths. Any exception is passed to VisualizzaErrori and turned into a False result, so callers
' check the Boolean instead of catching. The two command-file routines must keep the same field
' order, because the file holds no field names.
Imports System.Net.Mail


Module Mail_Funzioni

    ''' <summary>
    ''' Returns True once Send completes without error. It returns False after any failure, such as
    ''' a missing attachment file, an invalid address or a server error.
    ''' </summary>
    Public Function SendMail(ByVal sMittente As String, ByVal sDestinatario As String, ByVal sOggetto As String, ByVal sTesto As String, ByVal sAttach1 As String, ByVal sAttach2 As String, ByVal sAttach3 As String, bMailServer As Boolean) As Boolean
        Dim Mail As New MailMessage
        Dim MailSMTP As New SmtpClient(SERVER_SMTP)

        Try

            '''''''''''''GMAIL

            With MailSMTP
                .UseDefaultCredentials = False
                .DeliveryMethod = SmtpDeliveryMethod.Network
                ' With port 587 and EnableSsl, SmtpClient starts on a plain connection and
                ' upgrades it with STARTTLS.
                .Port = 587
                .EnableSsl = True
            End With
            ' Reset on every call, so a long timeout set for an earlier large attachment does not
            ' carry over to the next message.
            TIME_OUT_TRASMISSIONE = 100000
            If sAttach1 <> "" Then
                ' FileInfo.Length throws if the path does not exist, so a bad first path fails
                ' here, before any connection is attempted.
                Dim infoAllegato As New IO.FileInfo(sAttach1)
                Dim lDimAllegato As Long = infoAllegato.Length
                ' Allows four milliseconds per byte of the first attachment only. For a
                ' 50,000-byte file, 50,000 / 0.25 = 200,000 ms replaces the default. A 10,000-byte
                ' file gives 40,000 ms, so the 100,000 ms default stays.
                If lDimAllegato / 0.25 > TIME_OUT_TRASMISSIONE Then TIME_OUT_TRASMISSIONE = lDimAllegato / 0.25
            End If
            MailSMTP.Timeout = TIME_OUT_TRASMISSIONE
            MailSMTP.Credentials = New System.Net.NetworkCredential(USER_MAIL, PASSWORD_MAIL)
            ' The From address is always the authenticated account; sMittente supplies only the
            ' display name.
            Mail.From = New System.Net.Mail.MailAddress(USER_MAIL, sMittente)
            ' With bMailServer set, the message goes to USER_MAIL itself and the passed recipient
            ' is ignored. IIf returns Object, which is converted back to String on assignment.
            sDestinatario = IIf(bMailServer, USER_MAIL, sDestinatario)
            ' An empty or malformed address makes Add throw, which reaches the Catch and yields
            ' False.
            Mail.To.Add(sDestinatario)
            Mail.Subject = sOggetto
            Mail.Body = sTesto
            ' Each Attachment opens its file when constructed; the Finally block releases them
            ' whether or not the send succeeds.
            If sAttach1 <> "" Then
                Dim data1 As New Attachment(sAttach1)
                Mail.Attachments.Add(data1)
            End If
            If sAttach2 <> "" Then
                Dim data2 As New Attachment(sAttach2)
                Mail.Attachments.Add(data2)
            End If
            If sAttach3 <> "" Then
                Dim data3 As New Attachment(sAttach3)
                Mail.Attachments.Add(data3)
            End If

            ' Blocks the calling thread until the server accepts the message or the timeout
            ' expires.
            MailSMTP.Send(Mail)

            Return True 'ok invio mail
        Catch ex As Exception
            VisualizzaErrori("MailFunz  " & "SendMail", ex.Message)
            Return False
        Finally
            ' Disposing the attachments releases their files; under Mono disposing the message
            ' alone leaves them open until the garbage collector runs.
            If Mail IsNot Nothing Then Mail.Attachments.Dispose()
            If Mail IsNot Nothing Then Mail.Dispose()
            MailSMTP.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fills FileScambio from the file, one field per line, in the exact order ScriviFileComandi
    ''' writes them. Returns True on success and False if opening or reading fails. If the file has
    ''' fewer than 24 lines, ReadLine yields Nothing for each remaining field.
    ''' </summary>
    Public Function LeggiFileComandi(ByVal sNomeFileComandi As String)
        Try
            Dim ioFeaderIn As IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(sNomeFileComandi)
            FileScambio.Comando = ioFeaderIn.ReadLine()
            FileScambio.ProgressivoInvio = ioFeaderIn.ReadLine()
            FileScambio.Mittente = ioFeaderIn.ReadLine()
            FileScambio.Destinatario = ioFeaderIn.ReadLine()
            FileScambio.Oggetto = ioFeaderIn.ReadLine()
            FileScambio.Testo = ioFeaderIn.ReadLine()
            FileScambio.Allegato1 = ioFeaderIn.ReadLine()
            FileScambio.Allegato2 = ioFeaderIn.ReadLine()
            FileScambio.Allegato3 = ioFeaderIn.ReadLine()
            FileScambio.CC = ioFeaderIn.ReadLine()
            FileScambio.BC = ioFeaderIn.ReadLine()
            FileScambio.CreaZIP = ioFeaderIn.ReadLine()
            FileScambio.AreaZipToCompress = ioFeaderIn.ReadLine()
            FileScambio.LocalFileName = ioFeaderIn.ReadLine()
            FileScambio.LocalPath = ioFeaderIn.ReadLine()
            FileScambio.NomeFileZIP = ioFeaderIn.ReadLine()
            FileScambio.CentroRemoto = ioFeaderIn.ReadLine()
            FileScambio.RagioneSociale = ioFeaderIn.ReadLine()
            FileScambio.NomePC = ioFeaderIn.ReadLine()
            FileScambio.NumeroHarDisk = ioFeaderIn.ReadLine()
            FileScambio.DataInvio = ioFeaderIn.ReadLine()
            FileScambio.OraInvio = ioFeaderIn.ReadLine()
            FileScambio.FTP = ioFeaderIn.ReadLine()
            FileScambio.FatturaElettronica = ioFeaderIn.ReadLine()

            ioFeaderIn.Close()
            Return True
        Catch Ex As Exception
            VisualizzaErrori("MailFunz  " & "LeggiFileComandi", Ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the file (append is False) with the 24 FileScambio fields, one per line, in the
    ''' order LeggiFileComandi reads them. A value must not contain a line break, or every following
    ''' field would be read back one line off.
    ''' </summary>
    Public Function ScriviFileComandi(ByVal sNomeFileComandi As String)
        Try
            Dim ioFeaderOut As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sNomeFileComandi, False)

            ioFeaderOut.WriteLine(FileScambio.Comando)
            ioFeaderOut.WriteLine(FileScambio.ProgressivoInvio)
            ioFeaderOut.WriteLine(FileScambio.Mittente)
            ioFeaderOut.WriteLine(FileScambio.Destinatario)
            ioFeaderOut.WriteLine(FileScambio.Oggetto)
            ioFeaderOut.WriteLine(FileScambio.Testo)
            ioFeaderOut.WriteLine(FileScambio.Allegato1)
            ioFeaderOut.WriteLine(FileScambio.Allegato2)
            ioFeaderOut.WriteLine(FileScambio.Allegato3)
            ioFeaderOut.WriteLine(FileScambio.CC)
            ioFeaderOut.WriteLine(FileScambio.BC)
            ioFeaderOut.WriteLine(FileScambio.CreaZIP)
            ioFeaderOut.WriteLine(FileScambio.AreaZipToCompress)
            ioFeaderOut.WriteLine(FileScambio.LocalFileName)
            ioFeaderOut.WriteLine(FileScambio.LocalPath)
            ioFeaderOut.WriteLine(FileScambio.NomeFileZIP)
            ioFeaderOut.WriteLine(FileScambio.CentroRemoto)
            ioFeaderOut.WriteLine(FileScambio.RagioneSociale)
            ioFeaderOut.WriteLine(FileScambio.NomePC)
            ioFeaderOut.WriteLine(FileScambio.NumeroHarDisk)
            ioFeaderOut.WriteLine(FileScambio.DataInvio)
            ioFeaderOut.WriteLine(FileScambio.OraInvio)
            ioFeaderOut.WriteLine(FileScambio.FTP)
            ioFeaderOut.WriteLine(FileScambio.FatturaElettronica)

            ' Close flushes the buffered text, so the file holds all fields only after this call.
            ioFeaderOut.Close()
            Return True
        Catch Ex As Exception
            VisualizzaErrori("MailFunz  " & "ScriviFileComandi", Ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the same message as SendMail but sends it with SendMailAsync, so the caller is not
    ''' blocked during the transfer. No attachment-based timeout is computed here. The Task result
    ''' is True on success and False after an error has been reported.
    ''' </summary>
    Public Async Function SendMailAsync(ByVal sMittente As String, ByVal sDestinatario As String, ByVal sOggetto As String, ByVal sTesto As String, ByVal sAttach1 As String, ByVal sAttach2 As String, ByVal sAttach3 As String, bMailServer As Boolean) As Task(Of Boolean)
        Dim Mail As New MailMessage
        Dim MailSMTP As New SmtpClient(SERVER_SMTP)

        Try

            ''''''''''''GMAIL

            With MailSMTP
                .UseDefaultCredentials = False
                .EnableSsl = True
                .DeliveryMethod = SmtpDeliveryMethod.Network
                .Port = 587
            End With
            MailSMTP.Credentials = New System.Net.NetworkCredential(USER_MAIL, PASSWORD_MAIL)
            Mail.From = New System.Net.Mail.MailAddress(USER_MAIL, sMittente)
            sDestinatario = IIf(bMailServer, USER_MAIL, sDestinatario)
            Mail.To.Add(sDestinatario)
            Mail.Subject = sOggetto
            Mail.Body = sTesto
            If sAttach1 <> "" Then
                Dim data1 As New Attachment(sAttach1)
                Mail.Attachments.Add(data1)
            End If
            If sAttach2 <> "" Then
                Dim data2 As New Attachment(sAttach2)
                Mail.Attachments.Add(data2)
            End If
            If sAttach3 <> "" Then
                Dim data3 As New Attachment(sAttach3)
                Mail.Attachments.Add(data3)
            End If

            ' A failed send surfaces as an exception at this Await and is handled by the Catch
            ' below, so the Task completes with False rather than faulting.
            Await MailSMTP.SendMailAsync(Mail)

            Return True 'ok invio mail
        Catch ex As Exception
            VisualizzaErrori("MailFunz  " & "SendMail", ex.Message)
            Return False
        Finally
            ' Runs only after the awaited send has finished or failed, so the attachment files
            ' stay open for the whole transfer.
            If Mail IsNot Nothing Then Mail.Attachments.Dispose()
            If Mail IsNot Nothing Then Mail.Dispose()
            MailSMTP.Dispose()
        End Try
    End Function


End Module
