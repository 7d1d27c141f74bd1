''' <summary>
''' Tests the FTP command path: a local data file is zipped and uploaded, and a zip on the server is
''' downloaded and unpacked. FileComando writes the data file, fills the global FileScambio and
''' writes it as a .cmd file in the ftp_server folder; its path is then passed to InviaFileFTP. The
''' tests share global state: FileScambio, PASSWORD_FTP, UPLOAD_IN_CORSO and the server folder
''' CARTELLA_FTP.
''' </summary>
Public Class FTPTest
    Public Sub New()
        Ambiente.Prepara()
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    Private Function FileComando(ByVal sNome As String) As String
        Directory.CreateDirectory("c:/bratator/locale")
        File.WriteAllText("c:/bratator/locale/dati.txt", "dati del cliente")
        ' With CreaZIP set to "1", the upload test below expects the zip on the server to hold
        ' both dati.txt and FileComandi.txt.
        FileScambio = New ClsFileScambio With {.Comando = "Invio", .CreaZIP = "1", .AreaZipToCompress = "",
            .LocalFileName = "dati.txt", .LocalPath = "c:/bratator/locale", .NomeFileZIP = sNome & ".zip", .FatturaElettronica = "0"}
        Dim sCmd = "c:/bratator/netserver/ftp_server/" & sNome & ".cmd"
        ScriviFileComandi(sCmd)
        Return sCmd
    End Function

    <Fact>
    Public Sub InviaFileFTPCaricaLoZipEScriveOK()
        Dim sCmd = FileComando("job1")
        Assert.True(InviaFileFTP(sCmd))
        ' The checks run only after UPLOAD_IN_CORSO turns false, because the upload may still be
        ' running when InviaFileFTP returns.
        AttendiFinoA(Function() Not UPLOAD_IN_CORSO)

        ' Result names are upper-cased from the command name, so "job1" produces JOB1.OK and
        ' JOB1.zip.
        Assert.True(File.Exists("c:/bratator/netserver/ftp_server/JOB1.OK"))
        Assert.False(File.Exists(CARTELLA_FTP & "/JOB1.bak"))
        Using zip = Compression.ZipFile.OpenRead(CARTELLA_FTP & "/JOB1.zip")
            Assert.Equal(2, zip.Entries.Count)
            Assert.NotNull(zip.GetEntry("FileComandi.txt"))
            Assert.NotNull(zip.GetEntry("dati.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub DownLoadFileFTPScompattaIlFileDelCliente()
        Dim sNome = "Ditta_PC01_HD123.zip"
        CreaZipComandi(CARTELLA_FTP & "/" & sNome)
        Dim sCartella = SERVER_FTP.TrimEnd("/"c)
        ' CheckRemoteFolder must report the zip just written, so the download below has a file to
        ' fetch.
        Assert.Equal(sNome, CheckRemoteFolder(sCartella, ""))

        Assert.True(DownLoadFileFTP(sCartella, "c:/bratator/netserver/ftp_server", sNome, True, ""))

        Assert.True(File.Exists(sAreaAppoggio & "/FileComandi.txt"))
        ' After a successful download and unpack, the zip no longer exists in the server folder.
        Assert.False(File.Exists(CARTELLA_FTP & "/" & sNome))
    End Sub

    <Fact>
    Public Sub DownLoadFileFTPNonRiuscitoRestituisceFalse()
        ' uno zip rovinato non si scompatta: False, e resta sul server
        File.WriteAllText(CARTELLA_FTP & "/Ditta_PC01_HD123.zip", "x")
        Assert.False(DownLoadFileFTP(SERVER_FTP.TrimEnd("/"c), "c:/bratator/netserver/ftp_server", "Ditta_PC01_HD123.zip", True, ""))
        Assert.True(File.Exists(CARTELLA_FTP & "/Ditta_PC01_HD123.zip"))

        ' A wrong password also gives False. The corrupt zip is then deleted by hand so that later
        ' tests do not find it.
        PASSWORD_FTP = "sbagliata"
        Assert.False(DownLoadFileFTP(SERVER_FTP.TrimEnd("/"c), "c:/bratator/netserver/ftp_server", "Ditta_PC01_HD123.zip", True, ""))
        File.Delete(CARTELLA_FTP & "/Ditta_PC01_HD123.zip")
    End Sub
End Class
