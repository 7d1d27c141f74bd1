''' <summary>
''' Checks four helpers of the common module in the per-run folder that Ambiente.Prepara sets up in
''' the constructor, which xUnit runs before each test. The command-file test fills all 24
''' FileScambio fields by reflection with "v_" plus the field name, writes them, replaces
''' FileScambio with an empty object, reads back and compares every field. dati(1024) holds 1025
''' bytes, so SplitFile with 1024 must give a full first part and a one-byte second, whose joined
''' bytes equal the input. The last two tests round-trip a string through the encoding pair and
''' check that CopiaDirectorySicura copies only dati.txt.
''' </summary>
Public Class ComuniTest
    Public Sub New()
        Ambiente.Prepara()
    End Sub

    <Fact>
    Public Sub ScriviPoiLeggiFileComandiRestituisceOgniCampo()
        Dim campi = GetType(ClsFileScambio).GetFields()
        Assert.Equal(24, campi.Length)
        For Each f In campi
            f.SetValue(FileScambio, "v_" & f.Name)
        Next
        Assert.True(ScriviFileComandi("c:/bratator/netserver/Prova.txt"))
        FileScambio = New ClsFileScambio
        Assert.True(LeggiFileComandi("c:/bratator/netserver/Prova.txt"))
        For Each f In campi
            Assert.Equal("v_" & f.Name, f.GetValue(FileScambio))
        Next
    End Sub

    <Fact>
    Public Sub SplitFileOltreLaDimensioneDaDueParti()
        Dim dati(1024) As Byte
        Call New Random(1).NextBytes(dati)
        File.WriteAllBytes("c:/bratator/netserver/Grande.zip", dati)
        Assert.Equal(2, SplitFile("c:/bratator/netserver/Grande.zip", 1024))
        Dim parte1 = File.ReadAllBytes("c:/bratator/netserver/Grande.zip.Part1")
        Dim parte2 = File.ReadAllBytes("c:/bratator/netserver/Grande.zip.Part2")
        Assert.Equal(1024, parte1.Length)
        Assert.Equal(dati, parte1.Concat(parte2).ToArray())
    End Sub

    <Fact>
    Public Sub CodificaPoiDecodificaRestituisceLaStringa()
        Dim sCodificata = CodificaStringa("Password 123!")
        Assert.NotEqual("Password 123!", sCodificata)
        Assert.Equal("Password 123!", DecodificaStringa(sCodificata))
    End Sub

    <Fact>
    Public Sub CopiaDirectorySicuraSaltaIFileDiSistema()
        Dim sOrigine = "c:/bratator/netserver/Origine"
        Directory.CreateDirectory(sOrigine)
        For Each sNome In {"Thumbs.db", "desktop.ini", "~$temp.xlsx", "dati.txt"}
            File.WriteAllText(sOrigine & "/" & sNome, sNome)
        Next
        CopiaDirectorySicura(sOrigine, "c:/bratator/netserver/Copia")
        Assert.Equal({"dati.txt"}, Directory.GetFiles("c:/bratator/netserver/Copia").Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub
End Class
