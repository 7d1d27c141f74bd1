''' <summary>
''' Tests the group commands that arrive by mail: creating a group, removing a user from it, storing
''' parts of a split attachment, and reading the mailbox. MessaggioGruppo puts the group name
''' "Gruppo_" plus sDitta in CC and the centre in BC, zips the command file and wraps it in a MIME
''' message. Each test instance uses a random sDitta, so database rows and mail subjects do not
''' collide with earlier runs.
''' </summary>
Public Class GruppiTest
    ''' <summary>
    ''' "D" plus the first 8 hex digits of a new GUID, for example D3f9a0c12.
    ''' </summary>
    Private ReadOnly sDitta As String = "D" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' The ? placeholders are positional: group name first, then centre.
    ''' </summary>
    Private Const CONTA_GRUPPO As String = "SELECT COUNT(*) AS N FROM Gruppi WHERE NomeGruppo=? AND NomeCentroRemoto=?"

    Public Sub New()
        Ambiente.Prepara()
    End Sub

    Private Function MessaggioGruppo(ByVal sOggetto As String, ByVal sCentro As String) As MimeKit.MimeMessage
        FileScambio = New ClsFileScambio With {.Comando = sOggetto, .CC = "Gruppo_" & sDitta, .BC = sCentro,
            .RagioneSociale = sDitta, .NomePC = "PC9", .NumeroHarDisk = "HD9", .LocalPath = "1"}
        Return Messaggio(sOggetto, CreaZipComandi("c:/bratator/gruppo.zip"), "FileComandi.zip")
    End Function

    <Fact>
    Public Sub CreaGruppoAggiungeUnaVoltaEMandaLaListaAlCentro()
        Assert.True(CREA_GRUPPO(MessaggioGruppo("CREA GRUPPO", "Centro1")))
        ' Sending the same group and centre a second time must not add a second row.
        Assert.True(CREA_GRUPPO(MessaggioGruppo("CREA GRUPPO", "Centro1")))

        Assert.Equal(1, ContaRighe(CONTA_GRUPPO, "Gruppo_" & sDitta, "Centro1"))
        ' Gruppo.txt holds, one per line: group, centre, company, PC, disk, and "True".
        Assert.Equal({"Gruppo_" & sDitta, "Centro1", sDitta, "PC9", "HD9", "True"}, File.ReadAllLines("c:/bratator/Gruppo.txt"))
        ' The list is mailed to a subject built as company_PC_disk.
        Dim oMail = MailRicevute(sDitta & "_PC9_HD9").First()
        Assert.Equal("CREA GRUPPO", oMail.TextBody.TrimEnd())
        Assert.Equal("FileComandi.zip", Assert.Single(oMail.Attachments).ContentDisposition.FileName)

        Assert.True(ELIMINA_UTENTE_GRUPPO(MessaggioGruppo("ELIMINA UTENTE GRUPPO", "Centro1")))
        ' Removing the user deletes the single row, so the count goes back to zero.
        Assert.Equal(0, ContaRighe(CONTA_GRUPPO, "Gruppo_" & sDitta, "Centro1"))
    End Sub

    <Fact>
    Public Sub ScaricaAllegatiRegistraLaParteInFilePart()
        File.WriteAllBytes("c:/bratator/dati.zip.Part1", {1, 2, 3})
        ' The subject "company:Part1\2" marks part 1 of 2; the part is copied under netserver with
        ' the same file name and recorded in FilePart.
        ScaricaAllegati(Messaggio(sDitta & ":Part1\2", "c:/bratator/dati.zip.Part1"))
        Assert.Equal(1, ContaRighe("SELECT COUNT(*) AS N FROM FilePart WHERE FilePathPart=? AND NumeroParte=1 AND NumeroTotaleParti=2",
                                   "c:/bratator/netserver/dati.zip.Part1"))
        Assert.Equal({1, 2, 3}, File.ReadAllBytes("c:/bratator/netserver/dati.zip.Part1"))
    End Sub

    <Fact>
    Public Sub RiceviPostaEsegueCreaGruppoDallaCasella()
        ' The message is discarded; the call is made only to set FileScambio and write
        ' c:/bratator/gruppo.zip for SendMail.
        MessaggioGruppo("CREA GRUPPO", "Centro2")
        Assert.True(SendMail("Centro2", "", "CREA GRUPPO", "", "c:/bratator/gruppo.zip", "", "", True))
        Assert.True(SendMail("Altro", "", "Altro " & sDitta, "", "", "", "", True))

        NetServer.My.MyProject.Forms.MainForm.RiceviPosta()

        Assert.Equal(1, ContaRighe(CONTA_GRUPPO, "Gruppo_" & sDitta, "Centro2"))
        Assert.NotEmpty(MailRicevute(sDitta & "_PC9_HD9"))
        ' A processed message is removed from the mailbox.
        Assert.Empty(MailRicevute("CREA GRUPPO"))
        ' un oggetto che non riguarda NetServer resta nella casella
        Assert.Single(MailRicevute("Altro " & sDitta))
    End Sub
End Class
