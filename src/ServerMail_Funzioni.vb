Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Threading
Imports System.Data.OleDb
Imports MimeKit

''' <summary>
''' Handles mail-server requests and incoming mail for a file-transfer service.
''' LeggiComandiMailServer reads a request file and zips the outgoing area, splitting archives over
''' 14 MB. It mails each part with a subject marked ":PartN\Total" and a body ending in ":" plus the
''' send progressive, then writes an .OK or .NOK reply file. ScaricaAllegati reads those same
''' subject and body markers back from received mail, records split parts in the FilePart table, and
''' extracts whole zips into the staging area. A directory-copy helper and a reversible
''' character-shift encoder complete the module.
''' </summary>
Module ServerMail_Funzioni

    ''' <summary>
    ''' Used only by ScaricaAllegati to reach the database holding the FilePart table.
    ''' </summary>
    Public connectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & "c:/bratator/netserver/NetServerDb.mdb;"

    ''' <summary>
    ''' Returns True when the request was read and every mail part was sent; any exception turns the
    ''' result to False and is reported.
    ''' </summary>
    Public Function LeggiComandiMailServer(ByVal sFileCmd As String) As Boolean
        Dim sNomeFileStat As String
        Dim sFileStat As String
        Dim myStreamWriter1 As System.IO.StreamWriter
        Dim bConfermaRicezione As Boolean
        Dim i As Integer
        Dim sEstensione As String
        Dim sFileZip As String = "c:/bratator/netserver/FileComandi.zip"
        Dim iFileToSplitSizeInByte As Integer = 1024 * 1024 * 14    ' la mail può contenere al massimo 14MB di allegato
        Dim iNumTotParti As Integer
        Dim sFileZipPart As String
        Dim sOggetto As String

        ' Stays True unless a later step reports failure, so an early exit keeps it.
        LeggiComandiMailServer = True    'assunzione che non succeda nulla di male

        Try
            ' Legge comandi da svolgere da File di testo (.inv)
            LeggiComandiMailServer = LeggiFileComandi(sFileCmd)
            ' Without a readable request there is nothing to send and no reply file is written.
            If LeggiComandiMailServer = False Then
                Exit Function
            End If

            ' Commands containing SENDMAIL, in any case, are sent without asking for a receipt
            ' confirmation; all others ask for one.
            bConfermaRicezione = InStr(1, UCase(FileScambio.Comando), "SENDMAIL") = 0
            sFileStat = sFileCmd
            ' Scans backwards for the last slash or backslash to keep only the file name, e.g.
            ' "in\req.inv" gives "req.inv"; with no separator the whole string is kept.
            For i = Len(sFileCmd) To 1 Step -1
                If Mid(sFileCmd, i, 1) = "\" Or Mid(sFileCmd, i, 1) = "/" Then
                    sFileStat = Mid(sFileCmd, i + 1)
                    Exit For
                End If
            Next i

            ' Legge tutto ed esegue lo Split se necessario
            iNumTotParti = 1
            DisplayList("Software request Msg:" & FileScambio.Comando, "  A:" & FileScambio.Destinatario)
            ' The install command only shows message boxes and leaves without sending mail or
            ' writing a reply file.
            If FileScambio.Comando = "InstallaRuskDesk" Then
                If FileScambio.Oggetto = "64bit" Then
                    MsgBox("64bit")
                Else
                    MsgBox("32bit")
                End If
                MsgBox("Premere INSTALLA")
                Exit Function
            End If

            ' Zipping happens only when a staging area is named and exists; otherwise one mail
            ' goes out with the request's own attachments.
            If Dir(FileScambio.AreaZipToCompress, vbDirectory) <> "" And FileScambio.AreaZipToCompress <> "" Then
                ' ReceiveDB and UpDateDB keep what is already in the area; every other command
                ' starts from an emptied area.
                If UCase(FileScambio.Comando) <> UCase("ReceiveDB") And UCase(FileScambio.Comando) <> UCase("UpDateDB") Then
                    Directory.Delete(FileScambio.AreaZipToCompress, True)
                    MkDir(FileScambio.AreaZipToCompress)
                End If
                If FileScambio.Comando = "Ricevi file .ini" Then
                    ' Riempie l'Area da Comprimre con i file Ini aggiornati
                    File.Copy(FileScambio.CC + "/SetUp.ini", FileScambio.AreaZipToCompress + "/SetUp.ini")
                    File.Copy(FileScambio.CC + "/StFisc.ini", FileScambio.AreaZipToCompress + "/StFisc.ini")
                    File.Copy(FileScambio.CC + "/Liste.ini", FileScambio.AreaZipToCompress + "/Liste.ini")
                End If
                ' The command file is written into the area so it travels inside the zip.
                ScriviFileComandi(FileScambio.AreaZipToCompress + "/FileComandi.txt")
                ' An old archive must be removed first, because CreateFromDirectory throws when
                ' the target file already exists.
                If File.Exists(sFileZip) Then
                    Kill(sFileZip)
                End If
                ZipFile.CreateFromDirectory(FileScambio.AreaZipToCompress, sFileZip)    'comprime tutto il contenuto dell'area di invio in un file zip
                ' Richiamo eventuale funzione di spezzamento file Zip max di 14MB (MAX di Mail è 15MB)
                Dim INFO As New FileInfo(sFileZip)
                Dim DimBytes As Long = INFO.Length
                ' The limit is 14 * 1024 * 1024 = 14,680,064 bytes; SplitFile's return value
                ' becomes the number of mails sent.
                If DimBytes > iFileToSplitSizeInByte Then    ' Controllo dim allegato
                    ' Parte di comando Split con Dimensione max dello split
                    iNumTotParti = SplitFile(sFileZip, iFileToSplitSizeInByte)
                End If
            End If

            ' Invio mail
            For i = 1 To iNumTotParti
                ' With several parts each mail carries the zip with suffix ".PartN"; a single part
                ' sends the request's first attachment as given.
                sFileZipPart = IIf(iNumTotParti > 1, sFileZip & ".Part" & i, FileScambio.Allegato1)
                ' E.g. subject "Backup" split in three gives "Backup:Part2\3" for the second mail,
                ' the form ScaricaAllegati parses.
                sOggetto = FileScambio.Oggetto & IIf(iNumTotParti > 1, ":Part" & i & "\" & iNumTotParti, "")
                LeggiComandiMailServer = SendMail(FileScambio.Mittente, FileScambio.Destinatario, sOggetto, FileScambio.Testo & ":" & FileScambio.ProgressivoInvio, sFileZipPart, FileScambio.Allegato2, FileScambio.Allegato3, bConfermaRicezione)
                ' The first failed part stops the loop, so later parts are not sent and the reply
                ' becomes .NOK.
                If LeggiComandiMailServer = False Then Exit For
            Next

            ' Risponde alla richiesta ricevuta con esito positivo o negativo 
            sEstensione = IIf(LeggiComandiMailServer = True, ".OK", ".NOK")
            ' The name is upper-cased before the extension swap, so "req.inv" becomes "REQ.OK" or
            ' "REQ.NOK".
            sNomeFileStat = "c:/bratator/netserver/MailServerRisp/" & Replace(UCase(sFileStat), UCase(".inv"), sEstensione)
            myStreamWriter1 = My.Computer.FileSystem.OpenTextFileWriter(sNomeFileStat, False)
            myStreamWriter1.WriteLine(FileScambio.Comando)
            myStreamWriter1.WriteLine(FileScambio.ProgressivoInvio)
            myStreamWriter1.Close()

        Catch ex As Exception
            LeggiComandiMailServer = False
            VisualizzaErrori("LeggiComandiMailServer", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the outcome of the last attachment handled: True if it was a recorded part, False if
    ''' it was extracted, or False on error or when there was no file attachment.
    ''' </summary>
    Public Function ScaricaAllegati(ByVal oMessage As MimeMessage) As Boolean
        Dim sFilePath As String
        Dim iNumeroParte As Integer
        Dim iNumeroTotaleParti As Integer
        Dim lProgressivoInvio As Long
        Try
            ' The staging area is emptied first so extraction does not collide with files from an
            ' earlier message.
            Directory.Delete(sAreaAppoggio, True)
            MkDir(sAreaAppoggio)
            If File.Exists("c:/bratator/netserver/FileComandi.zip") Then
                Kill("c:/bratator/netserver/FileComandi.zip")
            End If

            ' Only MimePart attachments are saved; other attachment types are skipped.
            For Each attachment In oMessage.Attachments
                If TypeOf attachment Is MimePart Then
                    Dim part = CType(attachment, MimePart)
                    ' Path.GetFileName keeps just the name part of the sender-supplied file name.
                    Dim filename As String = Path.GetFileName(part.FileName)

                    Using stream As FileStream = System.IO.File.Create(Path.Combine("c:/bratator/netserver", filename))
                        part.Content.DecodeTo(stream, CancellationToken.None)
                        sFilePath = "c:/bratator/netserver" & "/" & filename
                    End Using

                    ' Names containing ".PART" in any case are stored for later reassembly instead
                    ' of being unzipped.
                    If InStr(1, UCase(sFilePath), ".PART") > 0 Then
                        iNumeroParte = 0
                        iNumeroTotaleParti = 0
                        ' il testo della mail finisce con ":" e il progressivo dell'invio
                        lProgressivoInvio = Val(Mid(oMessage.TextBody, InStrRev(oMessage.TextBody, ":") + 1))
                        Using cn As New System.Data.OleDb.OleDbConnection(connectionString)
                            ' For subject "Backup:Part2\3" the text after ":PART" is "2\3", giving
                            ' part 2 of 3; without the backslash both numbers stay 0.
                            iRisposta = InStr(1, UCase(oMessage.Subject), ":PART")
                            If iRisposta > 0 Then
                                sRisposta = Mid(oMessage.Subject, iRisposta + 5)
                                iRisposta = InStr(1, UCase(sRisposta), "\")
                                If iRisposta > 0 Then
                                    iNumeroParte = Left(sRisposta, iRisposta - 1)
                                    iNumeroTotaleParti = Mid(sRisposta, iRisposta + 1)
                                End If
                            End If
                            cn.Open()
                            ' OleDb matches "?" placeholders by position, so the parameters must
                            ' be added in column order; their names are not used for matching.
                            Dim sSql As String = "INSERT INTO FilePart (FilePathPart, NumeroParte,NumeroTotaleParti,ProgressivoInvio) VALUES (?, ?,?,?)"
                            Dim cmd As New OleDbCommand(sSql, cn)
                            cmd.Parameters.AddWithValue("@FilePathPart", sFilePath)
                            cmd.Parameters.AddWithValue("@NumeroParte", iNumeroParte)
                            cmd.Parameters.AddWithValue("@NumeroTotaleParti", iNumeroTotaleParti)
                            cmd.Parameters.AddWithValue("@ProgressivoInvio", lProgressivoInvio)

                            cmd.ExecuteNonQuery()
                            cn.Close()
                        End Using
                        ScaricaAllegati = True
                    Else
                        ' A whole archive is extracted straight into the freshly emptied staging
                        ' area.
                        ZipFile.ExtractToDirectory(sFilePath, sAreaAppoggio)
                        ScaricaAllegati = False    'Sbzip
                    End If
                End If
            Next

        Catch ex As Exception
            VisualizzaErrori("ScaricaAllegati", ex.Message)
            ScaricaAllegati = False
        End Try
        Return ScaricaAllegati
    End Function
    ''' <summary>
    ''' Copies only the top-level files of src, not subfolders, overwriting existing copies and
    ''' clearing attributes such as read-only.
    ''' </summary>
    Public Sub CopiaDirectorySicura(ByVal src As String, ByVal dest As String)
        If Not Directory.Exists(dest) Then Directory.CreateDirectory(dest)

        ' Copia file fisicamente
        For Each sourceFile As String In Directory.GetFiles(src)
            Try
                Dim fileName As String = Path.GetFileName(sourceFile)

                ' FILTRO Salta file temporanei o di sistema comuni
                If fileName.ToLower() = "thumbs.db" Then Continue For
                If fileName.ToLower() = "desktop.ini" Then Continue For
                ' Any name containing "~" is skipped as well as the two system files.
                If InStr(1, fileName, "~") > 0 Then Continue For

                Dim destFile As String = Path.Combine(dest, fileName)
                File.Copy(sourceFile, destFile, True)
                File.SetAttributes(destFile, FileAttributes.Normal)

            Catch ex As UnauthorizedAccessException
                ' Spesso capita su cartelle di sistema o file occupati da Windows stesso
                Continue For

            Catch ex As IOException
                ' Skip file occupati da altre applicazioni
                Continue For

            Catch ex As Exception
                ' Other errors are reported, and the loop goes on with the next file.
                VisualizzaErrori("CopiaDirectorySicura", ex.Message)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Shifts each character code up by 6, e.g. "A" (65) becomes "G" (71); DecodificaStringa
    ''' reverses it.
    ''' </summary>
    Public Function CodificaStringa(ByVal sStringaChiara As String) As String
        Dim n As Integer
        Dim sKey As String
        Dim sCarCrip As Integer
        Dim i As Integer

        CodificaStringa = ""
        Try
            n = Len(sStringaChiara)
            For i = 1 To n
                sKey = Mid(sStringaChiara, i, 1)
                sCarCrip = Asc(sKey)
                sKey = Chr(sCarCrip + 6)
                CodificaStringa = CodificaStringa & sKey
            Next i

        Catch ex As Exception
            ' On error the characters encoded so far are still returned.
            VisualizzaErrori("CodificaStringa", ex.Message)
        End Try
        Return CodificaStringa
    End Function
    ''' <summary>
    ''' Shifts each character code down by 6, so it undoes CodificaStringa; on error the text
    ''' decoded so far is returned.
    ''' </summary>
    Public Function DecodificaStringa(ByVal sStringaScura As String) As String
        Dim n As Integer
        Dim sKey As String
        Dim sCarCrip As Integer
        Dim i As Integer

        DecodificaStringa = ""
        Try
            n = Len(sStringaScura)
            For i = 1 To n
                sKey = Mid(sStringaScura, i, 1)
                sCarCrip = Asc(sKey)
                sKey = Chr(sCarCrip - 6)
                DecodificaStringa = DecodificaStringa & sKey
            Next i

        Catch ex As Exception
            VisualizzaErrori("DecodificaStringa", ex.Message)
        End Try
        Return DecodificaStringa
    End Function

End Module
