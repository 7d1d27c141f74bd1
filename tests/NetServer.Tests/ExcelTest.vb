Imports ClosedXML.Excel

Public Class ExcelTest
    Public Sub New()
        Ambiente.Prepara()
    End Sub

    <Fact>
    Public Sub TestoInExcelPoiExcelInTesto()
        Dim sTesto = "c:/bratator/netserver/FileTxtExcel.txt"
        ' Per the assertions below, Note1 lands in A1, the Intestazione line in row 3, the data
        ' from row 4 and the Totali text in row 6. Val columns get "#,##0.00", Data columns get
        ' "dd/mm/yy" and L columns are aligned left.
        File.WriteAllLines(sTesto, {"Note1:Rapporto", "Note2:Conto 1", "Colonne:3", "Tracciato:Val*R-4000|Data*C-3000|Str*L-5000|",
            "Intestazione:Importo|Data|Descrizione|", "1250|2024-02-01|Primo|", "0|2024-03-15|Secondo|", "Totali:Totale 1325", "***Fine***"})
        ' Earlier tests of the run share this folder, so the new workbook is found as the single
        ' file missing from this snapshot.
        Dim sVecchi = Directory.GetFiles(AREA_LAVORO_PROGRAMMA & "/Excel")
        Assert.True(LeggiTxtScriviExcel(sTesto))

        Dim sFileExcel = Assert.Single(Directory.GetFiles(AREA_LAVORO_PROGRAMMA & "/Excel").Except(sVecchi))
        Using oLibro As New XLWorkbook(sFileExcel)
            Dim oFoglio = oLibro.Worksheet(1)
            Assert.Equal("Rapporto", oFoglio.Cell(1, 1).GetString())
            Assert.Equal("Descrizione", oFoglio.Cell(3, 3).GetString())
            ' A 0 stays a number rather than becoming a blank cell.
            Assert.Equal(0.0, oFoglio.Cell(5, 1).GetDouble())
            Assert.Equal(New Date(2024, 3, 15), oFoglio.Cell(5, 2).GetDateTime())
            Assert.Equal("Secondo", oFoglio.Cell(5, 3).GetString())
            Assert.Equal("Totale 1325", oFoglio.Cell(6, 1).GetString())
            For Each iRiga In {4, 5}
                Assert.Equal("#,##0.00", oFoglio.Cell(iRiga, 1).Style.NumberFormat.Format)
                Assert.Equal("dd/mm/yy", oFoglio.Cell(iRiga, 2).Style.NumberFormat.Format)
                Assert.Equal(XLAlignmentHorizontalValues.Left, oFoglio.Cell(iRiga, 3).Style.Alignment.Horizontal)
            Next
        End Using

        ' The second line is the column count. The export starts at the header row, not at the
        ' title in A1, and pads each row to three fields, as the totals line shows.
        File.WriteAllLines("c:/bratator/netserver/FileCmdExcel.txt", {sFileExcel, "3"})
        Assert.True(LeggiFileExcel("c:/bratator/netserver/FileCmdExcel.txt"))
        ' Dates come back as OLE serial numbers from ToOADate, the form in which the stub's Value2
        ' returns them.
        Assert.Equal({"Importo|Data|Descrizione|", "1250|" & New Date(2024, 2, 1).ToOADate() & "|Primo|",
                      "0|" & New Date(2024, 3, 15).ToOADate() & "|Secondo|", "Totale 1325|||"},
                     File.ReadAllLines("c:/bratator/netserver/FileRipExcel.ok"))

        ' un file che non esiste: risposta .Nok
        File.WriteAllLines("c:/bratator/netserver/FileCmdExcel.txt", {"c:/bratator/manca.xlsx", "1"})
        Assert.False(LeggiFileExcel("c:/bratator/netserver/FileCmdExcel.txt"))
        Assert.True(File.Exists("c:/bratator/netserver/FileRipExcel.Nok"))
    End Sub

    <Fact>
    Public Sub ColonneNonNumericoNonCreaIlFile()
        File.WriteAllLines("c:/bratator/netserver/FileTxtExcel.txt", {"Colonne:tre", "***Fine***"})
        Dim iFile = Directory.GetFiles(AREA_LAVORO_PROGRAMMA & "/Excel").Length
        ' A non-numeric column count fails before any workbook is written, which is checked by
        ' counting files.
        Assert.False(LeggiTxtScriviExcel("c:/bratator/netserver/FileTxtExcel.txt"))
        Assert.Equal(iFile, Directory.GetFiles(AREA_LAVORO_PROGRAMMA & "/Excel").Length)
    End Sub

    <Fact>
    Public Sub OverWriteScriveNelFoglioDellaMatriceSottoLaRiga1()
        ' Per the checks below, Note1 starting with OverWrite sends the rows into the existing
        ' Matrice_AL56.xlsm, and Note2 names its sheet.
        Dim sUnFoglio = {"Note1:OverWrite|Ufficio", "Note2:Sheet1", "Colonne:2", "Tracciato:Str*L-4000|Val*R-3000|", "Tre|30|", "***Fine***"}
        ' senza la matrice il foglio non si scrive: False
        File.WriteAllLines("c:/bratator/netserver/FileTxtExcel.txt", sUnFoglio)
        Assert.False(LeggiTxtScriviExcel("c:/bratator/netserver/FileTxtExcel.txt"))

        ' la matrice, fatta con Excel: foglio Sheet1
        Dim oExcel = CreateObject("Excel.Application")
        Dim oMatrice = oExcel.Workbooks.Add()
        oMatrice.Sheets(1).Cells(1, 1).Value2 = "Titolo della matrice"
        oMatrice.Sheets(1).Cells(5, 1).Value2 = "vecchio"
        oMatrice.SaveAs("c:/bratator/Matrice_AL56.xlsm")
        oExcel.Quit()
        File.WriteAllLines("c:/bratator/netserver/FileTxtExcel.txt", {"Note1:OverWrite|Ufficio", "Note2:Sheet1", "Colonne:2",
            "Tracciato:Str*L-4000|Val*R-3000|", "Intestazione:Nome|Importo|", "Uno|10|", "InizioSecondoFoglio:", "Due|20|", "***Fine***"})

        Assert.True(LeggiTxtScriviExcel("c:/bratator/netserver/FileTxtExcel.txt"))

        Using oLibro As New XLWorkbook("c:/bratator/Matrice_AL56.xlsm")
            Dim oFoglio = oLibro.Worksheet("Sheet1")
            ' Row 1 of the template survives and older content below it is cleared, since A5 is
            ' empty. The rows after InizioSecondoFoglio end up starting at row 2.
            Assert.Equal("Titolo della matrice", oFoglio.Cell(1, 1).GetString())
            Assert.Equal("Due", oFoglio.Cell(2, 1).GetString())
            Assert.Equal(20.0, oFoglio.Cell(2, 2).GetDouble())
            Assert.True(oFoglio.Cell(5, 1).IsEmpty())
        End Using

        ' un solo foglio, senza InizioSecondoFoglio: Excel si apre per l'ultima scrittura
        File.WriteAllLines("c:/bratator/netserver/FileTxtExcel.txt", sUnFoglio)
        Assert.True(LeggiTxtScriviExcel("c:/bratator/netserver/FileTxtExcel.txt"))
        Using oLibro As New XLWorkbook("c:/bratator/Matrice_AL56.xlsm")
            ' The second write replaces row 2 again, so the same template can be reused.
            Assert.Equal("Tre", oLibro.Worksheet("Sheet1").Cell(2, 1).GetString())
        End Using
    End Sub
End Class
