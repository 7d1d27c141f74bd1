Public Class MainFormTest
    Public Sub New()
        Ambiente.Prepara()
    End Sub

    <Fact>
    Public Sub IlTimerEsegueIlFileInvELoCancella()
        ' un .cmd lasciato da altri test avvierebbe un upload, e il timer non andrebbe oltre
        For Each sCmd In Directory.GetFiles("c:/bratator/netserver/ftp_server", "*.cmd")
            File.Delete(sCmd)
        Next
        ' il timer riscrive FileScambio con altri comandi: l'oggetto si tiene a parte
        Dim sOggetto = "Timer " & Guid.NewGuid().ToString("N")
        FileScambio = New ClsFileScambio With {.Comando = "Invio", .ProgressivoInvio = "9", .Oggetto = sOggetto,
            .Testo = "Testo", .Allegato1 = "", .Allegato2 = "", .Allegato3 = "", .AreaZipToCompress = ""}
        ScriviFileComandi("c:/bratator/netserver/MailServer/tick.inv")
        Dim oForm = NetServer.My.MyProject.Forms.MainForm

        GetType(MainForm).GetMethod("TimerControllo_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oForm, {Nothing, EventArgs.Empty})
        oForm.TimerControllo.Stop()

        Assert.False(File.Exists("c:/bratator/netserver/MailServer/tick.inv"))
        Assert.Equal({"Invio", "9"}, File.ReadAllLines("c:/bratator/netserver/MailServerRisp/TICK.OK"))
        Assert.Single(MailRicevute(sOggetto))
    End Sub
End Class
