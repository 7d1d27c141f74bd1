Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports MimeKit
Imports System.Data.OleDb

''' <summary>
''' Moves command and data packages between this machine and an FTP server, and keeps a group table
''' in an OLE DB database. InviaFileFTP reads a command file and can zip it with a data file into
''' c:/bratator/netserver/FileComandi.zip. It then uploads that zip under a .bak name through
''' UpLoadFileFTP, and the asynchronous completion FineUpLoad renames it to .zip on the server and
''' writes an .OK or Problemi.nok marker. Downloads run through DownLoadFileFTP, which hands off to
''' FineDownLoad. Both directions pass remote path, local path, file name and delete flag to their
''' completion step through MainForm text boxes, so each transfer must finish before the next one
''' starts. The group functions read a mailed command file and update the Gruppi table.
''' </summary>
Module FTP_Funzioni

    ' registra 
    Public Function InviaFileFTP(ByVal sFileCmd As String) As Boolean
        Try

            ' Fills the shared FileScambio from the command file; everything below depends on its
            ' fields (CreaZIP, Comando, FatturaElettronica, file names), so this must run first.
            LeggiFileComandi(sFileCmd)   ' legge il file in comando per reclamare il file dati per nomeazienda, id_computer
            '--------------------------------------------------------------------                
            'costruisce il file zip da uploadare per ftp
            Dim sRemoteFile As String
            sRemoteFile = SERVER_FTP
            ' costruisce un nome bak invece di zip
            sRemoteFile = sRemoteFile & Replace(UCase(FileScambio.NomeFileZIP), ".ZIP", ".bak")
            If FileScambio.CreaZIP = "1" Then
                ' An empty AreaZipToCompress falls back to the shared sAreaAppoggio folder.
                If FileScambio.AreaZipToCompress = "" Then
                    FileScambio.AreaZipToCompress = sAreaAppoggio
                End If

                '--------------------------------------
                If UCase(FileScambio.Comando) <> UCase("ReceiveDB") And UCase(FileScambio.Comando) <> UCase("UpDateDB") Then
                    ' For every command except ReceiveDB and UpDateDB the staging folder is
                    ' emptied and recreated, so the zip holds only this command; for those two,
                    ' files already in the folder are zipped along. The folder must already exist,
                    ' since Directory.Delete throws when it is missing and the Catch then returns
                    ' False.
                    Directory.Delete(FileScambio.AreaZipToCompress, True)
                    MkDir(FileScambio.AreaZipToCompress)
                End If

                ' The command file always travels in the zip under the fixed name FileComandi.txt,
                ' replacing any earlier copy.
                My.Computer.FileSystem.CopyFile(sFileCmd, FileScambio.AreaZipToCompress & "/" & "FileComandi.txt",
                                                        True)
                ' The data file is optional and is added only when the command names one.
                If FileScambio.LocalFileName <> "" Then

                    My.Computer.FileSystem.CopyFile(
                        FileScambio.LocalPath & "/" & FileScambio.LocalFileName,
                        FileScambio.AreaZipToCompress & "/" & FileScambio.LocalFileName,
                        True)
                End If
                ' ZipFile.CreateFromDirectory throws if the destination already exists, so the
                ' previous zip is removed first.
                If File.Exists("c:/bratator/netserver/FileComandi.zip") Then
                    Kill("c:/bratator/netserver/FileComandi.zip")
                End If
                ZipFile.CreateFromDirectory(FileScambio.AreaZipToCompress, "c:/bratator/netserver/FileComandi.zip")
                DisplayList("ZIP create folder", "c:/bratator/netserver/FileComandi.zip")

            End If
            '''''''''''''''''''''''''''''''''''''''''
            If FileScambio.FatturaElettronica = "1" Then
                '''''''''''''''''''''''''''''
                If FileScambio.Comando = "InvioFE" Then
                    ' file nell'area di invio
                    DisplayList("Send Invoice",
                        FileScambio.LocalPath & "/" & FileScambio.LocalFileName)
                    ' Electronic invoices take their own path and never reach the FTP upload in
                    ' the Else branch, even when a zip was built above.
                    InviaFileFattura(FileScambio.LocalFileName, FileScambio.LocalPath, sFileCmd)

                ElseIf FileScambio.Comando = "Rx_FE_Passive" Then
                    ' file nell'area di invio
                    DisplayList("Receive passive Invoice",
                        FileScambio.LocalPath & "/" & FileScambio.LocalFileName)
                    ' Any other Comando with FatturaElettronica set does nothing here, but its
                    ' command file is still deleted below.
                    RiceviFatturePassive(sFileCmd)
                End If
                '''''''''''''''''''''''''''''
                ' cancella il file in comando e sarà ricreato con i file ricevuti
                Kill(sFileCmd)
            Else

                ' sul server io lo rinomino NomeAzienda_Id_Computer.zip   
                ' essendo la seconda parte fissa potrà tenere: azienda e actecor                                            
                DisplayList("CMD UpLoad file", FileScambio.NomeFileZIP)
                ' bRisposta only records that the asynchronous upload was started; the True
                ' returned below means only that no exception occurred.
                bRisposta = UpLoadFileFTP(sRemoteFile, "c:/bratator/netserver/" & "FileComandi.zip")
            End If

            Return True
        Catch ex As Exception
            VisualizzaErrori("FTPFunz  InviaFileFTP", ex.Message)
            ' Errors are reported through VisualizzaErrori and turned into False, so the caller
            ' never sees an exception.
            Return False
        End Try
    End Function


    ' upLoad file ftp
    '--------------------------
    Public Function UpLoadFileFTP(ByVal sRemoteFile As String, ByVal sLocalFile As String) As Boolean
        ' The completion handler FineUpLoad reads the file details back from MainForm rather than
        ' from this method's variables.
        Dim wClient As New WebClient()
        ' -----------------
        AddHandler wClient.UploadFileCompleted, AddressOf FineUpLoad
        ' The Uri is built outside the Try, so a malformed sRemoteFile throws to the caller
        ' instead of returning False.
        Dim SrvUri As Uri = New Uri(sRemoteFile)

        Try
            Dim i As Integer
            Dim sNomeFileSoloNome As String = ""
            Dim sPathSenzaNome As String = ""
            For i = Len(sRemoteFile) To 1 Step -1
                If Mid(sRemoteFile, i, 1) = "/" Then
                    sNomeFileSoloNome = Mid(sRemoteFile, i + 1)
                    sPathSenzaNome = Left(sRemoteFile, i - 1)

                    Exit For
                End If
            Next
            Call DisplayList("UpLoad ftp", sNomeFileSoloNome)
            ' These text boxes are the hand-off to FineUpLoad. Here TxtLocalPath holds the full
            ' local file path, which FineUpLoad deletes after a successful rename.
            MainForm.TxtRemotePath.Text = sPathSenzaNome
            MainForm.TxtLocalPath.Text = sLocalFile
            MainForm.TxtNomeFile.Text = sNomeFileSoloNome
            ' "Vero" makes FineUpLoad also delete the matching copy under
            ' c:/bratator/netserver/ftp_server.
            MainForm.TxtDeleteFile.Text = "Vero"

            MainForm.TxtTipoOperazione.Text = ""  ' variabile utile per il controllo di upload risposta
            wClient.Credentials = New NetworkCredential(USER_FTP, PASSWORD_FTP)
            ' UploadFileAsync returns at once; success or failure is known only in FineUpLoad,
            ' which clears UPLOAD_IN_CORSO on each path it handles.
            wClient.UploadFileAsync(SrvUri, sLocalFile)

            UPLOAD_IN_CORSO = True
            ' True here means the upload was started, not that it finished.
            Return True
        Catch ex As WebException
            VisualizzaErrori("Web  ex upload", ex.Message)
            UPLOAD_IN_CORSO = False
            Return False
        Catch ex As Exception
            VisualizzaErrori("FTP_Funz uploadFileFtp", ex.Message)
            UPLOAD_IN_CORSO = False
            Return False
        End Try

    End Function
    ' end up

    Public Sub FineUpLoad(sender As Object, e As UploadFileCompletedEventArgs)
        Try
            ' Cancelled and failed uploads only clear the in-progress flag: the .bak stays on the
            ' server, the local zip is kept and no marker file is written.
            If e.Cancelled Then
                Console.WriteLine("L'upload è stato annullato.")
                UPLOAD_IN_CORSO = False
                Exit Sub
            End If
            If e.Error IsNot Nothing Then
                VisualizzaErrori("Errore durante l'upload: ", e.Error.Message)
                UPLOAD_IN_CORSO = False
                Exit Sub
            End If
            If e.Result IsNot Nothing Then
                Console.WriteLine("Risposta dal server: ")
            Else
                Console.WriteLine("Nessun risultato ricevuto dal server.")
            End If
            ' The server reply is decoded as ASCII only to be shown in the end-of-upload log line.
            Dim Response As String = System.Text.Encoding.ASCII.GetString(e.Result)

            Dim sNomeFileBak As String
            Dim sNomeFileZip As String
            Dim sCheckRemoteFile As String
            ' The name arrives as the .bak form set by UpLoadFileFTP; the case-sensitive Replace
            ' below needs the lower-case ".bak", so "ACME_PC1.bak" becomes "ACME_PC1.zip".
            sNomeFileBak = MainForm.TxtNomeFile.Text
            ' cambia il punt ozip nel server in  .bak cos' non e utilizzabile finchè non torna a tutti file uploadati come zip 
            sNomeFileZip = Replace(sNomeFileBak, ".bak", ".zip")

            ' If any listed name contains the .zip name, ignoring case, the exact .zip name is
            ' deleted, so the rename below does not collide with an earlier upload.
            sCheckRemoteFile = CheckRemoteFolder(MainForm.TxtRemotePath.Text, sNomeFileZip)
            If sCheckRemoteFile <> "" Then
                DeleteRemoteFile(MainForm.TxtRemotePath.Text, sNomeFileZip)
            End If
            ' rename per farlo diventare attivo  
            If RenameRemoteFile(MainForm.TxtRemotePath.Text, sNomeFileBak, sNomeFileZip) = False Then
                ' A failed rename leaves the upload as .bak on the server and keeps the local zip,
                ' with neither an .OK nor a .nok marker.
                UPLOAD_IN_CORSO = False
                Exit Sub
            End If

            Call DisplayList("End UpLoad:" & MainForm.TxtRemotePath.Text & "/" & MainForm.TxtNomeFile.Text, Response)
            ' Deletes the uploaded local file, whose full path UpLoadFileFTP stored in
            ' TxtLocalPath.
            Kill(MainForm.TxtLocalPath.Text)
            If MainForm.TxtDeleteFile.Text = "Vero" Then
                If File.Exists("c:/bratator/netserver/ftp_server/" & sNomeFileZip) Then
                    Kill("c:/bratator/netserver/ftp_server/" & sNomeFileZip)
                End If
                Call DisplayList("Delete:", "c:/bratator/netserver/ftp_server/" & sNomeFileZip)
            End If

            ' crea file OK
            Dim fileWriter As System.IO.StreamWriter
            ' The marker name is the .zip name upper-cased with ".ZIP" turned into ".OK", so
            ' "ACME_PC1.zip" gives "ACME_PC1.OK". The writer appends, so repeated uploads add more
            ' OK lines to the same file.
            fileWriter = My.Computer.FileSystem.OpenTextFileWriter(
                    "c:/bratator/netserver/ftp_server/" & Replace(UCase(sNomeFileZip), ".ZIP", ".OK"), True)
            fileWriter.WriteLine("OK")
            fileWriter.Close()

            UPLOAD_IN_CORSO = False

        Catch ex As WebException
            ' Any failure after a completed transfer appends NOK to the shared Problemi.nok, which
            ' does not record which file failed.
            Dim fileWriter As System.IO.StreamWriter
            fileWriter = My.Computer.FileSystem.OpenTextFileWriter(
                "c:/bratator/netserver/ftp_server/Problemi.nok", True)
            fileWriter.WriteLine("NOK")
            fileWriter.Close()
            VisualizzaErrori("Web ex fine upload", ex.Message)
            UPLOAD_IN_CORSO = False
        Catch ex As Exception
            Dim fileWriter As System.IO.StreamWriter
            fileWriter = My.Computer.FileSystem.OpenTextFileWriter(
                "c:/bratator/netserver/ftp_server/Problemi.nok", True)
            fileWriter.WriteLine("NOK")
            fileWriter.Close()
            VisualizzaErrori("FTP_Funz fineuploadFileFtp", ex.Message)
            UPLOAD_IN_CORSO = False
        End Try
    End Sub

    ''' <summary>
    ''' Downloads synchronously, unlike the upload. The remote file first lands in
    ''' c:/bratator/netserver/TempFile.txt, then FineDownLoad copies it into the local folder,
    ''' unpacks zips and deletes the remote copy when bDelete is set. Here TxtLocalPath holds a
    ''' folder, not a file path.
    ''' </summary>
    Public Function DownLoadFileFTP(ByVal sRemotePath As String, ByVal sLocalPath As String, ByVal sNomeFile As String, bDelete As Boolean, sTipoOperazione As String) As Boolean
        Dim wclient As New WebClient
        Dim sLocalFile As String

        DownLoadFileFTP = True
        Try
            '=====================================
            Call DisplayList("Download ftp", sNomeFile)
            MainForm.TxtRemotePath.Text = sRemotePath
            MainForm.TxtLocalPath.Text = sLocalPath
            MainForm.TxtNomeFile.Text = sNomeFile
            MainForm.TxtDeleteFile.Text = IIf(bDelete, "Vero", "Falso")
            MainForm.TxtTipoOperazione.Text = sTipoOperazione
            ' The fixed temp file is shared by every download, so it is cleared first.
            Dim sFileTemp = "c:/bratator/netserver/" & "TempFile.txt"
            If File.Exists(sFileTemp) Then
                Kill(sFileTemp)
            End If
            Pausa(2)

            wclient.Credentials = New NetworkCredential(USER_FTP, PASSWORD_FTP)
            wclient.DownloadFile(sRemotePath & "/" & sNomeFile, sFileTemp)
            Pausa(2)

            Dim riga As String
            Dim fileReader As System.IO.StreamReader

            fileReader = My.Computer.FileSystem.OpenTextFileReader(sFileTemp)
            ' Only the first line is read, to check that the file is not empty; the content itself
            ' is moved by FineDownLoad. For an empty file ReadLine returns Nothing, which VB
            ' compares equal to "", so that case goes to the Else branch.
            riga = fileReader.ReadLine()
            fileReader.Close()
            Pausa(1)
            If riga <> "" Then
                Call DisplayList("Fine download", "file ok")
                DownLoadFileFTP = FineDownLoad(riga)
            Else
                Call DisplayList("Err. download", "file vuoto")
                DownLoadFileFTP = False
            End If
            ' DOWNLOAD_IN_CORSO is cleared only when no exception occurs; the Catch branches leave
            ' it unchanged.
            DOWNLOAD_IN_CORSO = False
        Catch ex As WebException
            VisualizzaErrori("Err. web download", ex.Message)
            DownLoadFileFTP = False
        Catch ex As Exception
            VisualizzaErrori("Err. FTP_Funz DownloadFileFtp", ex.Message)
            DownLoadFileFTP = False
        End Try

        Return DownLoadFileFTP
    End Function


    '+++++++ fine del download del file ++++++++++
    Public Function FineDownLoad(sRigaFile As String)
        ' Declared without As, so it returns an Object holding the Boolean. It reads the target
        ' folder, file name and delete flag that DownLoadFileFTP left in MainForm, so it must run
        ' right after that call.
        Dim sLocalFile As String

        Dim sFileTemp As String
        Dim sTempFile As String
        sFileTemp = "c:/bratator/netserver/" & "TempFile.txt"
        sLocalFile = MainForm.TxtLocalPath.Text & "/" & MainForm.TxtNomeFile.Text
        ' The data is copied to FileTemp.txt in the target folder and then renamed, so the final
        ' name appears only once the copy is complete; File.Move throws if the target exists,
        ' hence the deletes before it.
        sTempFile = MainForm.TxtLocalPath.Text & "/" & "FileTemp.txt"
        Try
            If sRigaFile <> "" Then
                If File.Exists(sTempFile) Then
                    Kill(sTempFile)
                End If

                If File.Exists(sLocalFile) Then
                    Kill(sLocalFile)
                End If

                Pausa(2)
                ' il file system del disco ha bisogno di tempo per assestarsi, altrimenti exception io file in uso
                File.Copy(sFileTemp, sTempFile)
                Pausa(2)
                ' rename
                File.Move(sTempFile, sLocalFile)

                ' Any local name containing ".ZIP", ignoring case, is treated as an archive: the
                ' shared sAreaAppoggio is wiped and refilled with its contents, replacing whatever
                ' was staged there.
                If InStr(1, UCase(sLocalFile), ".ZIP") > 0 Then
                    Directory.Delete(sAreaAppoggio, True)
                    MkDir(sAreaAppoggio)
                    ZipFile.ExtractToDirectory(sLocalFile, sAreaAppoggio)
                End If

                FineDownLoad = True
            Else
                FineDownLoad = False
            End If

            ' The remote delete also runs when sRigaFile is empty, so with bDelete set an empty
            ' remote file is removed as well.
            If MainForm.TxtDeleteFile.Text = "Vero" Then
                DeleteRemoteFile(MainForm.TxtRemotePath.Text, MainForm.TxtNomeFile.Text)
            End If
            ' TempFile.txt is removed only when no exception occurs; otherwise it stays until the
            ' next download clears it.
            Kill(sFileTemp)

        Catch ex As WebException
            VisualizzaErrori("Err. web ex fine download", ex.Message)
            FineDownLoad = False
        Catch ex As Exception
            VisualizzaErrori("Err. FTP_Fine_down FileFtp", ex.Message)
            FineDownLoad = False
        End Try

        Return FineDownLoad
    End Function
    ' check per nome file ovvero se il nome comprende azienda, numdisk e idpc
    Public Function CheckRemoteFolder(ByVal sRemotePath As String, ByVal sCheckRemoteFile As String) As String
        ' Lists the remote folder with NLST in active mode (UsePassive False) and returns the
        ' first line that contains the wanted name, ignoring case; it returns "" when nothing
        ' matches or any error occurs.
        CheckRemoteFolder = ""
        Try
            Dim ftpCredentials As New NetworkCredential(USER_FTP, PASSWORD_FTP)

            Dim ftpRequest As FtpWebRequest = FtpWebRequest.Create(New Uri(sRemotePath))
            ftpRequest.UsePassive = False
            ftpRequest.Method = "NLST"
            ftpRequest.Credentials = ftpCredentials

            Dim sNomeCartellaCliente As String
            Dim Rifer As Integer
            Using response As FtpWebResponse = ftpRequest.GetResponse
                Using responseStream As Stream = response.GetResponseStream()
                    Using streamReader As StreamReader = New StreamReader(responseStream)
                        If sCheckRemoteFile = "" Then
                            ' With no name given, the key is INFO_RAGIONE_SOCIALE, INFO_NOME_PC
                            ' and INFO_NUMERO_HARD_DISK joined by underscores, e.g.
                            ' "ACME_PC1_123", which matches "ACME_PC1_123.zip". Matching is by
                            ' substring, so any listed name that contains the key counts.
                            sNomeCartellaCliente = INFO_RAGIONE_SOCIALE & "_" & INFO_NOME_PC & "_" & INFO_NUMERO_HARD_DISK
                            Rifer = 0
                            ' Rifer stays 0 until a match, so the loop stops at the first matching
                            ' line.
                            While (Not streamReader.EndOfStream) And (Rifer = 0)
                                Dim ftpFileName As String = streamReader.ReadLine()
                                Rifer = InStr(1, UCase(ftpFileName), UCase(sNomeCartellaCliente))
                                If Rifer > 0 Then
                                    CheckRemoteFolder = ftpFileName
                                End If
                            End While
                        Else
                            Rifer = 0
                            While (Not streamReader.EndOfStream) And (Rifer = 0)
                                Dim ftpFileName As String = streamReader.ReadLine()
                                Rifer = InStr(1, UCase(ftpFileName), UCase(sCheckRemoteFile))
                                If Rifer > 0 Then
                                    CheckRemoteFolder = ftpFileName
                                End If
                            End While
                        End If
                    End Using
                End Using
            End Using
        Catch ex As WebException
            VisualizzaErrori("web err check folder", ex.Message)
        Catch ex As Exception
            VisualizzaErrori("FTP_Funz checkremotefolder", ex.Message)
        End Try
        Return CheckRemoteFolder
    End Function


    ''' <summary>
    ''' Sends FTP DELE for the file. Errors are only reported, and the untyped function returns 0 in
    ''' every case, so callers cannot tell whether the delete worked.
    ''' </summary>
    Public Function DeleteRemoteFile(ByVal sRemotePath As String, ByVal sSoloNomeFileRemote As String)
        Try
            Dim ftpCredentials As New NetworkCredential(USER_FTP, PASSWORD_FTP)

            ' con questa poso eliminare un file
            Dim ftpRequest As FtpWebRequest = FtpWebRequest.Create(sRemotePath & "/" & sSoloNomeFileRemote)
            ftpRequest.Method = "DELE"
            ftpRequest.Credentials = ftpCredentials
            ftpRequest.GetResponse().Close()
        Catch ex As WebException
            VisualizzaErrori("web ex delete", ex.Message)
        Catch ex As Exception
            VisualizzaErrori("Err. delete remote file", ex.Message)
        End Try
        Return 0
    End Function

    Public Function RenameRemoteFile(ByVal sRemotePath As String, ByVal sRemoteFileToRename As String,
                                     ByVal sRemoteFileNew As String)

        Try
            ' RenameTo takes only the new name, so the file stays in the same remote folder. True
            ' is returned only when the server answers without error.
            Dim ftpReq As FtpWebRequest = FtpWebRequest.Create(sRemotePath & "/" & sRemoteFileToRename)
            ftpReq.Credentials = New NetworkCredential(USER_FTP, PASSWORD_FTP)
            ftpReq.Method = WebRequestMethods.Ftp.Rename
            ftpReq.RenameTo = sRemoteFileNew
            Dim response As FtpWebResponse = ftpReq.GetResponse()
            response.Close()
        Catch ex As WebException
            VisualizzaErrori("web ex rename", ex.Message)
            Return False
        Catch ex As Exception
            VisualizzaErrori("FTP_Funz rename remote file", ex.Message)
            Return False
        End Try


        Return True
    End Function

    ' crea o aggiorna un gruppo e invia a ogni centro l'elenco del gruppo
    Public Function CREA_GRUPPO(ByVal omessage As MimeMessage) As Boolean
        Try
            Dim sNomeGruppo As String
            Dim sNomeCentroRemoto As String
            Dim sRagioneSociale As String
            Dim sNomePC As String
            Dim sNumHD As String
            Dim sMaster As String
            ' ScaricaAllegati is expected to place the mailed FileComandi.txt in sAreaAppoggio,
            ' which LeggiFileComandi then loads into FileScambio; CC is bound to the group name
            ' and BC to the remote centre.
            Call ScaricaAllegati(omessage)

            'allega il file dei dati al file comandi
            '-------------------------------------------------------------------------
            bRisposta = LeggiFileComandi(sAreaAppoggio & "/FileComandi.txt")    ' copia le info dai file comandi nella class


            ' prendi il file tracking e aggiorna  dati

            Using conn As New OleDbConnection(connectionString)
                conn.Open()

                ' OleDb parameters are positional, so the order of the AddWithValue calls, not
                ' their names, binds them to the ? marks.
                Dim selectGruppo As String = "SELECT * FROM Gruppi WHERE NomeGruppo=? AND NomeCentroRemoto=?"

                Dim cmd As New OleDbCommand(selectGruppo, conn)
                cmd.Parameters.AddWithValue("@NomeGruppo", FileScambio.CC)
                cmd.Parameters.AddWithValue("@NomeCentroRemoto", FileScambio.BC)
                Dim reader As OleDbDataReader = cmd.ExecuteReader()
                ' A member is inserted only when the group and centre pair is not there yet, so
                ' resending CREA GRUPPO for a known centre adds no duplicate and leaves its other
                ' columns unchanged.
                If Not reader.HasRows Then

                    Dim insertGruppo As String = ("INSERT INTO Gruppi (NomeGruppo, NomeCentroRemoto,RagioneSociale,NomePC,NumHD,Master) VALUES (?, ?,?,?,?,?)")

                    Dim cmdInsert As New OleDbCommand(insertGruppo, conn)
                    cmdInsert.Parameters.AddWithValue("@NomeGruppo", Trim(FileScambio.CC))
                    cmdInsert.Parameters.AddWithValue("@NomeCentroRemoto", Trim(FileScambio.BC))
                    cmdInsert.Parameters.AddWithValue("@RagioneSociale", Trim(FileScambio.RagioneSociale))
                    cmdInsert.Parameters.AddWithValue("@NomePC", Trim(FileScambio.NomePC))
                    cmdInsert.Parameters.AddWithValue("@NumHD", Trim(FileScambio.NumeroHarDisk))
                    ' Master is stored as a Boolean: true for any LocalPath other than "0".
                    cmdInsert.Parameters.AddWithValue("@Master", FileScambio.LocalPath <> "0")
                    cmdInsert.ExecuteNonQuery()

                End If

                ' creazione file da ciclare per centro
                Dim fileWriter As System.IO.StreamWriter
                ''in sovrascrittura true 
                fileWriter = New System.IO.StreamWriter(
                            "c:/bratator/Gruppo.txt", False, System.Text.Encoding.Default)

                ' Gruppo.txt is rewritten from scratch (append False) with six lines per member,
                ' in this order: group, centre, company name, PC name, disk number, Master.
                ' Members are selected by group name only.
                selectGruppo = "SELECT * FROM Gruppi WHERE NomeGruppo = ? "

                Dim cmdSelectPassiveCentri As New OleDbCommand(selectGruppo, conn)
                cmdSelectPassiveCentri.Parameters.AddWithValue("@NomeGruppo", FileScambio.CC)
                Dim readerG As OleDbDataReader = cmdSelectPassiveCentri.ExecuteReader()
                While readerG.Read()

                    sNomeGruppo = Trim(readerG("NomeGruppo").ToString())
                    sNomeCentroRemoto = Trim(readerG("NomeCentroRemoto").ToString())
                    sRagioneSociale = Trim(readerG("RagioneSociale").ToString())
                    sNomePC = Trim(readerG("NomePC").ToString())
                    sNumHD = Trim(readerG("NumHD").ToString())
                    sMaster = readerG("Master").ToString()

                    fileWriter.WriteLine(sNomeGruppo)
                    fileWriter.WriteLine(sNomeCentroRemoto)
                    fileWriter.WriteLine(sRagioneSociale)
                    fileWriter.WriteLine(sNomePC)
                    fileWriter.WriteLine(sNumHD)
                    fileWriter.WriteLine(sMaster)
                    Call DisplayList("Gruppo:" & sNomeGruppo, "  Centro:" & sNomeCentroRemoto)
                End While
                fileWriter.Close()
                selectGruppo = "SELECT * FROM Gruppi WHERE NomeGruppo = ? "
                Dim cmdSelect As New OleDbCommand(selectGruppo, conn)
                cmdSelect.Parameters.AddWithValue("@NomeGruppo", FileScambio.CC)
                ' A second read of the same rows sends the finished list to each member, including
                ' the centre that made the request, so all members receive the same Gruppo.txt.
                Dim readerGT As OleDbDataReader = cmdSelect.ExecuteReader()
                While readerGT.Read()

                    sNomeGruppo = Trim(readerGT("NomeGruppo").ToString())
                    sNomeCentroRemoto = Trim(readerGT("NomeCentroRemoto").ToString())
                    sRagioneSociale = Trim(readerGT("RagioneSociale").ToString())
                    sNomePC = Trim(readerGT("NomePC").ToString())
                    sNumHD = Trim(readerGT("NumHD").ToString())
                    sMaster = readerGT("Master").ToString()
                    ' reset  e carica file.comandi x per ogni computer
                    Directory.Delete(sAreaAppoggio, True)
                    MkDir(sAreaAppoggio)

                    File.Copy("c:/bratator/Gruppo.txt", sAreaAppoggio & "/Gruppo.txt")
                    ' For each member the staging folder is rebuilt with Gruppo.txt and a command
                    ' file that ScriviFileComandi writes from the current FileScambio. It is then
                    ' zipped to the fixed FileComandi.zip, which the next member's pass replaces.
                    ScriviFileComandi(sAreaAppoggio & "/FileComandi.txt")
                    If File.Exists("c:/bratator/netserver/FileComandi.zip") Then
                        Kill("c:/bratator/netserver/FileComandi.zip")
                    End If
                    ZipFile.CreateFromDirectory(sAreaAppoggio, "c:/bratator/netserver/FileComandi.zip")

                    ' The member is identified by its company_PC_disk key, the same form
                    ' CheckRemoteFolder builds for this machine.
                    bRisposta = SendMail("", "", sRagioneSociale & "_" & sNomePC & "_" & sNumHD, "CREA GRUPPO", "c:/bratator/netserver/FileComandi.zip", "", "", True)

                End While

                conn.Close()
                ' Returns True after the loop, whatever each SendMail call returned.
                Return True
            End Using
        Catch ex As Exception
            VisualizzaErrori("Err. FTP_ crea gruppo", ex.Message)
            Return False
        End Try

    End Function


    ' elimina un gruppo per un utente
    Public Function ELIMINA_UTENTE_GRUPPO(ByVal oMessage As MimeMessage) As Boolean
        Try


            ' Reads the mailed command file as CREA_GRUPPO does, then removes only the row for the
            ' CC group and BC centre. It still returns True when no row matches, and no updated
            ' list is sent to the other members here.
            Call ScaricaAllegati(oMessage)

            'allega il file dei dati al file comandi
            '-------------------------------------------------------------------------
            bRisposta = LeggiFileComandi(sAreaAppoggio & "/FileComandi.txt")    ' copia le info dai file comandi nella class


            Using conn As New OleDbConnection(connectionString)

                conn.Open()

                Dim query As String = "DELETE FROM Gruppi WHERE NomeGruppo=? AND NomeCentroRemoto=?"

                Using cmd As New OleDbCommand(query, conn)
                    cmd.Parameters.AddWithValue("@NomeGruppo", FileScambio.CC)
                    cmd.Parameters.AddWithValue("@NomeCentroRemoto", FileScambio.BC)
                    cmd.ExecuteNonQuery()
                End Using
                conn.Close()
            End Using
            Return True
        Catch ex As Exception
            VisualizzaErrori("Err. FTP_ elimina utente gruppo", ex.Message)
            Return False
        End Try

    End Function


End Module
