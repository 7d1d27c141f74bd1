''' <summary>
''' Tests the mail command path: FileInv fills FileScambio with a random subject and writes it as an
''' .inv file in the MailServer folder, and LeggiComandiMailServer sends that command. Each result
''' is checked in the delivered mail and in the .OK or .NOK file under MailServerRisp. sProva keeps
''' each instance's subjects distinct, so MailRicevute finds only this test's mail.
''' </summary>
Public Class MailTest
    Private ReadOnly sProva As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        Ambiente.Prepara()
    End Sub

    Private Function FileInv(ByVal sNome As String, ByVal sArea As String, ByVal sAllegato As String, Optional ByVal sComando As String = "Invio") As String
        FileScambio = New ClsFileScambio With {.Comando = sComando, .ProgressivoInvio = "42", .Mittente = "Centro",
            .Destinatario = "centro@localhost", .Oggetto = "Prova " & sProva, .Testo = "Testo", .Allegato1 = sAllegato,
            .Allegato2 = "", .Allegato3 = "", .AreaZipToCompress = sArea}
        Dim sInv = "c:/bratator/netserver/MailServer/" & sNome & ".inv"
        ScriviFileComandi(sInv)
        Return sInv
    End Function

    <Fact>
    Public Sub LeggiComandiMailServerSpedisceEScriveOK()
        File.WriteAllText("c:/bratator/allegato.txt", "contenuto allegato")
        Directory.CreateDirectory("c:/bratator/area1")
        Assert.True(LeggiComandiMailServer(FileInv("mail1", "c:/bratator/area1", "c:/bratator/allegato.txt")))

        Dim oMail = Assert.Single(MailRicevute("Prova " & sProva))
        ' The body is Testo followed by ":" and ProgressivoInvio, giving "Testo:42".
        Assert.Equal("Testo:42", oMail.TextBody.TrimEnd())
        Assert.Equal("allegato.txt", Assert.Single(oMail.Attachments).ContentDisposition.FileName)
        ' The response file is upper-cased from the command name and holds the command and
        ' ProgressivoInvio.
        Assert.Equal({"Invio", "42"}, File.ReadAllLines("c:/bratator/netserver/MailServerRisp/MAIL1.OK"))
    End Sub

    <Fact>
    Public Sub LeggiComandiMailServerDivideLoZipOltre14MB()
        Dim sArea = "c:/bratator/area_grande"
        Directory.CreateDirectory(sArea)
        ' The VB upper bound gives 14*1024*1024+1001 bytes. Random data from a fixed seed barely
        ' compresses, so the zip stays above 14 MB and must split.
        Dim dati(14 * 1024 * 1024 + 1000) As Byte
        Call New Random(2).NextBytes(dati)
        File.WriteAllBytes(sArea & "/grande.bin", dati)
        ' UpDateDB comprime l'area senza svuotarla
        Assert.True(LeggiComandiMailServer(FileInv("mail2", sArea, "", "UpDateDB")))

        ' Exactly two parts are expected, each with the subject suffix ":PartN\2" and an
        ' attachment named FileComandi.zip.PartN.
        For i = 1 To 2
            Dim oMail = Assert.Single(MailRicevute("Prova " & sProva & ":Part" & i & "\2"))
            Assert.Equal("FileComandi.zip.Part" & i, Assert.Single(oMail.Attachments).ContentDisposition.FileName)
            ' chi la riceve registra la parte col progressivo dell'invio
            ScaricaAllegati(oMail)
            Assert.Equal(1, ContaRighe("SELECT COUNT(*) AS N FROM FilePart WHERE FilePathPart=? AND NumeroParte=? AND ProgressivoInvio=42",
                                       "c:/bratator/netserver/FileComandi.zip.Part" & i, i))
        Next
    End Sub

    <Fact>
    Public Sub LeggiComandiMailServerConPasswordErrataScriveNOK()
        PASSWORD_MAIL = "sbagliata"
        ' A failed login returns False, writes MAIL3.NOK and delivers nothing.
        Assert.False(LeggiComandiMailServer(FileInv("mail3", "", "")))
        Assert.True(File.Exists("c:/bratator/netserver/MailServerRisp/MAIL3.NOK"))
        Assert.Empty(MailRicevute("Prova " & sProva))
    End Sub

    <Fact>
    Public Sub ComandoSendMailVaAlDestinatarioNonAllaCasella()
        Assert.True(LeggiComandiMailServer(FileInv("mail4", "", "", "SENDMAIL")))
        Dim oMail = Assert.Single(MailRicevute("Prova " & sProva))
        ' SENDMAIL sends to Destinatario, and the message comes from netserver@localhost.
        Assert.Equal("centro@localhost", oMail.To.Mailboxes.Single().Address)
        Assert.Equal("netserver@localhost", oMail.From.Mailboxes.Single().Address)
    End Sub

    <Fact>
    Public Sub SendMailAsyncConsegnaLaMail()
        Dim tInvio = SendMailAsync("Centro", "", "Async " & sProva, "Testo", "", "", "", True)
        ' Reading Result only after IsCompleted keeps the test from blocking on an unfinished
        ' task.
        AttendiFinoA(Function() tInvio.IsCompleted)
        Assert.True(tInvio.Result)
        Assert.Single(MailRicevute("Async " & sProva))
    End Sub
End Class
