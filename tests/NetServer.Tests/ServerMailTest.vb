''' <summary>
''' Tests a full round trip of the command file: a message is built from one FileScambio, the global
''' is reset, ScaricaAllegati unpacks the attachment into sAreaAppoggio, and LeggiFileComandi
''' reloads the fields from it.
''' </summary>
Public Class ServerMailTest
    Public Sub New()
        Ambiente.Prepara()
    End Sub

    <Fact>
    Public Sub ScaricaAllegatiLasciaIlFileComandiNellAreaDiAppoggio()
        FileScambio = New ClsFileScambio With {.Comando = "CREA GRUPPO", .CC = "Gruppo1", .BC = "Centro1"}
        Dim oMessaggio = Messaggio("CREA GRUPPO", CreaZipComandi("c:/bratator/comandi.zip"), "FileComandi.zip")
        ' After the reset, the assertions can pass only if the values are read back from the
        ' unpacked file.
        FileScambio = New ClsFileScambio

        ScaricaAllegati(oMessaggio)

        Assert.True(LeggiFileComandi(sAreaAppoggio & "/FileComandi.txt"))
        Assert.Equal("CREA GRUPPO", FileScambio.Comando)
        Assert.Equal("Gruppo1", FileScambio.CC)
        Assert.Equal("Centro1", FileScambio.BC)
    End Sub
End Class
