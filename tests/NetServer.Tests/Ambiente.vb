<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' cartella di lavoro nuova per ogni esecuzione e globali come li imposta MainForm
Module Ambiente
    Private bPronto As Boolean

    Public Sub Prepara()
        If Not bPronto Then
            Dim sCartella = Path.Combine(Path.GetTempPath(), "netserver-test-" & Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(sCartella)
            Environment.CurrentDirectory = sCartella
            bPronto = True
        End If
        sAreaAppoggio = "c:/bratator/netserver/Appoggio"
        AREA_LAVORO_PROGRAMMA = "c:/bratator/netserver"
        For Each sDir In {"c:/bratator/netserver/ftp_server", "c:/bratator/netserver/MailServer",
                          "c:/bratator/netserver/MailServerRisp", sAreaAppoggio, AREA_LAVORO_PROGRAMMA & "/Excel"}
            Directory.CreateDirectory(sDir)
        Next
    End Sub
End Module
