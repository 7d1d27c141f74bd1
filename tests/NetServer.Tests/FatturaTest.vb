''' <summary>
''' Tests the electronic invoice commands against a REST stub kept in a local folder. Esegui writes
''' a sample invoice XML, fills FileScambio with FatturaElettronica set to "1", writes the .cmd file
''' and runs it through InviaFileFTP. It returns the base path, and the test appends .OK or .NOK to
''' read the result. The stub saves sent documents under inviati and serves passive invoices from
''' ricevuti.
''' </summary>
Public Class FatturaTest
    Private ReadOnly sCartellaRest As String = STUBS & "/rest"

    Public Sub New()
        Ambiente.Prepara()
    End Sub

    ' il .cmd come lo scrive l'applicazione; InviaFileFTP lo esegue e lo cancella
    Private Function Esegui(ByVal sNome As String, ByVal sComando As String, Optional ByVal sFile As String = "fattura.xml") As String
        Directory.CreateDirectory("c:/bratator/fatture")
        File.WriteAllText("c:/bratator/fatture/fattura.xml", "<?xml version=""1.0""?><FatturaElettronica><Numero>7</Numero></FatturaElettronica>")
        FileScambio = New ClsFileScambio With {.Comando = sComando, .CreaZIP = "0", .LocalFileName = sFile,
            .LocalPath = "c:/bratator/fatture", .FatturaElettronica = "1"}
        Dim sCmd = "c:/bratator/netserver/ftp_server/" & sNome & ".cmd"
        ScriviFileComandi(sCmd)
        ' The Boolean result is ignored; each test reads the outcome from the .OK or .NOK file
        ' instead.
        InviaFileFTP(sCmd)
        Assert.False(File.Exists(sCmd))
        Return "c:/bratator/netserver/ftp_server/" & sNome
    End Function

    <Fact>
    Public Sub InvioFEScriveOKConIlNomeDelDocumentoSalvato()
        Dim sRisultato = Esegui("fe1", "InvioFE")
        Dim righe = File.ReadAllLines(sRisultato & ".OK")
        Assert.Equal("OK", righe(1))
        Assert.Equal(File.ReadAllText("c:/bratator/fatture/fattura.xml"), File.ReadAllText(sCartellaRest & "/inviati/" & righe(2)))
    End Sub

    <Fact>
    Public Sub InviaFileFatturaSenzaXmlScriveNOKColMessaggio()
        Dim sCmd = "c:/bratator/netserver/ftp_server/fe3.CMD"
        ' With a missing XML the call returns False, and the .NOK file written next to fe3.CMD
        ' names the missing file.
        Assert.False(InviaFileFattura("manca.xml", "c:/bratator/fatture", sCmd))
        Assert.Contains("manca.xml", File.ReadAllText("c:/bratator/netserver/ftp_server/fe3.NOK"))
    End Sub

    <Fact>
    Public Sub InvioFEConPasswordErrataScriveNOK()
        ' A wrong PASSWORD_MAIL makes the invoice service refuse the request, so the first .NOK
        ' line carries 401 and no .OK file is written.
        PASSWORD_MAIL = "sbagliata"
        Dim sRisultato = Esegui("fe2", "InvioFE")
        Assert.False(File.Exists(sRisultato & ".OK"))
        Assert.Contains("401", File.ReadAllLines(sRisultato & ".NOK")(0))
    End Sub

    <Fact>
    Public Sub RiceviFatturePassiveScriveOKConIlFileEPoiNOK()
        ' Emptying ricevuti first leaves only the two files written below.
        For Each f In Directory.GetFiles(sCartellaRest & "/ricevuti")
            File.Delete(f)
        Next
        File.WriteAllText(sCartellaRest & "/ricevuti/1000.xml", "<Fattura>altra</Fattura>")
        File.WriteAllText(sCartellaRest & "/ricevuti/2502.xml", "<Fattura>passiva</Fattura>")

        ' il servizio riceve l'id del file chiesto dal comando
        Dim righe = File.ReadAllLines(Esegui("rx1", "Rx_FE_Passive", "2502") & ".OK")
        Assert.Equal("2502.xml", righe(0))
        Assert.Equal("<Fattura>passiva</Fattura>", Text.Encoding.UTF8.GetString(Convert.FromBase64String(righe(2))))

        ' Asking a second time for id 2502 gets a 404, so the first request removed the file from
        ' the stub.
        Assert.Contains("404", File.ReadAllLines(Esegui("rx2", "Rx_FE_Passive", "2502") & ".NOK")(0))
    End Sub
End Class
