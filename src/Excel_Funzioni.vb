' Converts a pipe-delimited text export into Excel sheets through late-bound COM automation, and
' dumps an Excel sheet back to a pipe-delimited text file. LeggiTxtScriviExcel parses tagged
' control lines and data rows into a large object buffer and hands each finished sheet to
' RegistraFoglioExcel. RegistraFoglioExcel formats columns from the layout string, writes the
' block in one Value2 assignment and saves. The Excel application, workbook, worksheet and range
' live in module fields, so one session can span several RegistraFoglioExcel calls: the call with
' bOpenExcel opens it, later calls reuse it, and the call with bCloseExcel releases it.
' LeggiFileExcel works the other way, reading a command file and writing cell values to a response
' file followed by an .ok or .Nok copy.
Option Explicit On
Option Strict Off

Imports System.IO
Imports System.IO.Directory
Imports System.Data.OleDb
Imports System.Data

Module Excel_Funzioni

    ''' <summary>
    ''' Split buffers shared by the reader and RegistraFoglioExcel; each use overwrites them, so
    ''' their content only matters until the next Split.
    ''' </summary>
    Dim VetSplit() As Object
    Dim VetSplit1() As Object

    ''' <summary>
    ''' COM objects of the current Excel session, kept at module level so a workbook opened by one
    ''' RegistraFoglioExcel call can be written by later calls until a call with bCloseExcel
    ''' releases them.
    ''' </summary>
    Dim excelApp As Object
    Dim excelWorkbook As Object
    Dim excelWorksheet As Object
    Dim excelRange As Object

    ''' <summary>
    ''' Row cap for one sheet buffer: the reader stops once k reaches it, and the buffer uses it as
    ''' its inclusive upper bound.
    ''' </summary>
    Public ReadOnly NUM_REC_EXCEL As Long = 400000

    ''' <summary>
    ''' Returns True only when every sheet was written; a failed RegistraFoglioExcel call turns it
    ''' False, but reading goes on.
    ''' </summary>
    Function LeggiTxtScriviExcel(ByVal sNomeFile As String) As Boolean

        Dim objStr As StreamReader

        Dim sRiga, sManageWorkBook, sNomeAccount, sAzione, sSheetNoTotali, sFileToWorkbook As String
        Dim sTestoApp As String
        Dim sPreContainer, sSuffix As String

        Dim bNoTotali, bManageWorkBook, bSheetOk, bInit, bNoData, bCorpoExcel As Boolean
        Dim sAzioneExcel, sIntestazione, sTracciato, sFileCaratteri, sValCarRiga As String
        Dim sfx, sCampoOrNote, sFormatCol As String
        Dim rLetto As String
        Dim i, j, k, iNumeroColonne As Integer
        Dim lLenTracciato, NumRecExcel, rInt As Long
        Dim rDate As Date
        Dim rDouble As Double

        Dim objExcelApp As Object
        Dim objExcelVBA As Object
        Dim objExcelWorkbook As Object
        Dim objExcelWorksheet As Object
        Dim bExcelAperto As Boolean

        ' VB bounds are inclusive, so this holds NUM_REC_EXCEL+1 rows by 181 columns and is
        ' allocated on every call. k is the next free row and is shared by header, total and data
        ' lines.
        Dim arrDati0(NUM_REC_EXCEL, 180) As Object
        Dim ArrDati As Object

        ' Attiva la gestione degli errori
        LeggiTxtScriviExcel = True

        bNoTotali = False
        bManageWorkBook = False

        Try

            ShowInfo("Sto leggendo il Testo excel", 0, 0)

            ' Fixed workbook, used only when the Note1 value names Append, OverWrite or OpenFile
            ' (bInit True).
            sFileToWorkbook = "c:/bratator/Matrice_AL56.xlsm"
            bNoData = False
            sAzione = ""
            sNomeAccount = ""
            sIntestazione = ""
            sTracciato = ""
            sSheetNoTotali = ""
            sManageWorkBook = ""
            iNumeroColonne = 0
            lLenTracciato = 0
            NumRecExcel = 0
            i = 0
            k = 0

            ' Apertura per lettura file 
            objStr = My.Computer.FileSystem.OpenTextFileReader(sNomeFile)

            ' Each pass handles one line. A tag branch sets bSheetOk True to keep reading, while
            ' the end marker or a full buffer ends the loop.
            Do

                'Leggo un record dal file
                sRiga = objStr.ReadLine

                Application.DoEvents()

                ' Tags are found anywhere in the line, but Mid assumes they start it: "Note1:" is
                ' 6 characters, so the value begins at position 7. The other tags below follow the
                ' same pattern.
                If InStr(sRiga, "Note1:") > 0 Then 'Gestione workbook
                    'Note1|OverWrite|NomeRichiedente
                    'Note1|Append|NomeRichiedente (no intestazione al top foglio, no colori, no formati,
                    '                              no visualizza file dopo l'esecuzione del servizio netserver)
                    sManageWorkBook = Mid(sRiga, 7)
                    'CompleteFile/NomeFile|OpenFile  --> stesso foglio di lavoro
                    'CompleteFile/NomeFile   --> creato nuovo foglio

                    If InStr(1, sManageWorkBook, "Append") = 0 And InStr(1, sManageWorkBook, "OverWrite") = 0 And
                        InStr(1, sManageWorkBook, "OpenFile") = 0 Then
                        'Memorizzo nome file excel letto in prima riga
                        arrDati0(k, 0) = sManageWorkBook
                        ' A plain value becomes the first cell of the sheet and bInit stays False,
                        ' so each sheet gets its own new workbook.
                        k = k + 1
                        bInit = False
                    Else
                        ' Any of Append, OverWrite or OpenFile switches to the fixed workbook:
                        ' OverWrite alone sets bManageWorkBook, and bInit makes the sheet writes
                        ' share one Excel session.
                        bNoTotali = True
                        bManageWorkBook = InStr(1, sManageWorkBook, "OverWrite") > 0
                        bInit = True
                    End If

                    bSheetOk = True
                ElseIf InStr(sRiga, "Note2:") > 0 Then 'Gestione foglio: Ricezione
                    'Note2|No Totali < --- nuovo foglio senza totali
                    'Note2|NomeFoglio       -----> Verifico se bManageworkbook = OverWrite allora foglio esistente altrimenti nuovo foglio 
                    sNomeAccount = Mid(sRiga, 7)

                    ' In normal mode the account name is a visible row and the sheet is named
                    ' "Sheet 1", which RegistraFoglioExcel treats as a new workbook. In
                    ' fixed-workbook mode the value instead names the existing worksheet to
                    ' overwrite.
                    If sNomeAccount <> "No Totali" And bNoTotali = False Then
                        arrDati0(k, 0) = sNomeAccount ' ----> Solo se bManageworkbook = OverWrite
                        k = k + 1
                        sSheetNoTotali = "Sheet 1"
                    Else
                        If bNoTotali = True Then
                            sSheetNoTotali = sNomeAccount  'nome foglio letto dal file di testo
                        End If
                    End If

                    bSheetOk = True

                ElseIf InStr(sRiga, "Righe:") > 0 Then
                    j = InStr(sRiga, "Righe:")
                    rLetto = Mid(sRiga, j + 6)
                    If IsNumeric(rLetto) = True Then
                        ' A non-numeric row count falls back to 0.
                        lLenTracciato = CLng(rLetto)
                    Else
                        lLenTracciato = 0
                    End If
                    bSheetOk = True
                ElseIf InStr(sRiga, "Colonne:") > 0 Then 'Entro in gestione esportazione foglio excel

                    ' "Colonne:" is 8 characters; a non-numeric value makes CInt throw, and the
                    ' Catch reports the failure.
                    iNumeroColonne = CInt(Mid(sRiga, 9))

                    bSheetOk = True
                ElseIf InStr(sRiga, "Tracciato:") > 0 Then

                    sTracciato = Mid(sRiga, 11)

                    bSheetOk = True

                ElseIf InStr(sRiga, "Intestazione:") > 0 Then

                    sIntestazione = Mid(sRiga, 14)
                    ' Fields end with "|", so the last split element is the empty tail and the
                    ' loop stops before it: "A|B|" gives three elements and writes only A and B.
                    ' Data rows below follow the same rule.
                    VetSplit = Split(sIntestazione, "|")
                    For j = 0 To UBound(VetSplit) - 1
                        arrDati0(k, j) = VetSplit(j)
                    Next

                    k = k + 1

                    bSheetOk = True
                ElseIf sRiga = "***" Then

                    ' "***" yields an empty separator row.
                    arrDati0(k, 0) = ""
                    k = k + 1

                    bSheetOk = True
                ElseIf InStr(sRiga, "Totali:") > 0 Then

                    ' "Totali:" is 7 characters; the rest becomes one text cell in column A.
                    arrDati0(k, 0) = Mid(sRiga, 8)
                    k = k + 1

                    bSheetOk = True
                ElseIf InStr(sRiga, "InizioSecondoFoglio:") > 0 Then

                    ' In fixed-workbook mode this opens Excel and keeps it open (bCloseExcel is
                    ' Not bInit); otherwise the sheet opens and closes its own session.
                    ShowInfo("Scrivo primo foglio excel", 0, 0)

                    'Scrivo primo foglio excel; fuori dal workbook gestito ogni foglio ha il suo Excel
                    If Not RegistraFoglioExcel(arrDati0, sSheetNoTotali, bManageWorkBook, k, iNumeroColonne, NumRecExcel, sTracciato,
                             True, Not bInit, True, sFileToWorkbook) Then LeggiTxtScriviExcel = False
                    ' Records whether Excel is still open, so the final write does not start a
                    ' second session.
                    bExcelAperto = bInit
                    ' Clearing the buffer and counters starts the next sheet at row 0 with no
                    ' leftover cells.
                    AzzeraMatrice(arrDati0)
                    k = 0
                    NumRecExcel = 0

                    bSheetOk = True
                ElseIf InStr(sRiga, "InizioTerzoFoglio:") > 0 Then

                    ShowInfo("Scrivo secondo foglio excel", 0, 0)

                    ' With bInit True the open session is reused and kept open; otherwise this
                    ' sheet opens and closes its own Excel.
                    If Not RegistraFoglioExcel(arrDati0, sSheetNoTotali, bManageWorkBook, k, iNumeroColonne, NumRecExcel, sTracciato,
                             Not bInit, Not bInit, True, sFileToWorkbook) Then LeggiTxtScriviExcel = False

                    AzzeraMatrice(arrDati0)
                    k = 0
                    NumRecExcel = 0
                    bSheetOk = True

                ElseIf InStr(sRiga, "***Fine***") > 0 Then

                    ' End marker; the last sheet is written after the loop.
                    bSheetOk = False
                Else

                    ' This is computed before storing, so the row read when k equals the cap is
                    ' still stored, at the buffer's last index, and reading then stops.
                    bSheetOk = k < NUM_REC_EXCEL

                    VetSplit = Split(sRiga, "|")
                    VetSplit1 = Split(sTracciato, "|")

                    For j = 0 To UBound(VetSplit) - 1
                        sValCarRiga = VetSplit(j)

                        ' A layout field shorter than 5 characters counts as text; otherwise its
                        ' first 3 characters pick the type, so "Data" matches as "Dat". Example:
                        ' layout "Val*R-2000|" with value "12" stores the Double 12, while "n/a"
                        ' stays a string.
                        sFormatCol = If(Len(VetSplit1(j)) >= 5, Left(VetSplit1(j), 3), "Str")

                        If (sFormatCol = "Val" Or sFormatCol = "Num") And (IsNumeric(sValCarRiga) = True) Then
                            rDouble = CDbl(sValCarRiga)
                            arrDati0(k, j) = rDouble
                        ElseIf (sFormatCol = "Data" Or sFormatCol = "Dat") And IsDate(sValCarRiga) = True Then
                            rDate = CDate(sValCarRiga)
                            arrDati0(k, j) = rDate
                        Else
                            arrDati0(k, j) = sValCarRiga
                        End If

                    Next

                    k = k + 1
                    ' NumRecExcel counts body rows only; RegistraFoglioExcel uses it to find where
                    ' formatting ends and the total rows start.
                    NumRecExcel = NumRecExcel + 1
                End If

            Loop While bSheetOk = True

            objStr.Close()

            'Scrivo excel se l utente non richiede apertura file
            ShowInfo("Scrivo foglio excel", 0, 0)
            If bInit = True Then
                ' This closes the session started at InizioSecondoFoglio, or opens one when the file
                ' has a single sheet, and writes into the fixed workbook.
                If Not RegistraFoglioExcel(arrDati0, sSheetNoTotali, bManageWorkBook, k, iNumeroColonne, NumRecExcel, sTracciato,
                                 Not bExcelAperto, True, True, sFileToWorkbook) Then LeggiTxtScriviExcel = False
            Else
                ' In normal mode the last sheet goes to a new workbook named "Sheet 1" with its
                ' own Excel session.
                If Not RegistraFoglioExcel(arrDati0, "Sheet 1", True, k, iNumeroColonne, NumRecExcel, sTracciato,
                                True, True, False, "") Then LeggiTxtScriviExcel = False
            End If

        Catch ex As Exception

            'UNLOCK PER ALTRI UTENTI
            If objStr Is Nothing = False Then
                ' Closing releases the file lock on the source text.
                objStr.Close()
                objStr.Dispose()
            End If

            ShowInfo("Errore. File excel non generato", 0, 0)
            Pausa(3000)

            VisualizzaErrori("Leggi file testo --> excel", ex.Message)

            LeggiTxtScriviExcel = False
        End Try

        ' Runs after both success and failure.
        frmInfo.Close()
        ' Drops the large buffer reference so its memory can be collected.
        arrDati0 = Nothing

        Return LeggiTxtScriviExcel
    End Function

    ''' <summary>
    ''' Forces the runtime wrapper's reference count to zero and clears the caller's variable.
    ''' Errors are swallowed so cleanup can continue with the next object.
    ''' </summary>
    Private Sub RilasciaCom(ByRef oggettoCom As Object)
        If oggettoCom Is Nothing Then Return

        Try
            If Runtime.InteropServices.Marshal.IsComObject(oggettoCom) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(oggettoCom)
            End If
        Catch
        Finally
            oggettoCom = Nothing ' Garantisce che sia impostato su Nothing anche se FinalReleaseComObject fallisce
        End Try
    End Sub

    ''' <summary>
    ''' Writes rows 0 to lNumRighe-1 of MatExcel onto one sheet. bOpenExcel starts a session in the
    ''' module fields, and bCloseExcel ends it. bModificaFile chooses between editing the named
    ''' sheet of sFileExcelToRead and filling a new workbook saved under the work area. Returns
    ''' False after any error.
    ''' </summary>
    Function RegistraFoglioExcel(ByVal MatExcel As Object, ByVal sNomeFoglio As String, ByVal bOverWrite As Boolean,
                             ByVal lNumRighe As Long, ByVal iNumColonne As Integer, ByVal lNumCorpo As Long,
                             ByVal sTracciato As String, ByVal bOpenExcel As Boolean, ByVal bCloseExcel As Boolean,
                             ByVal bModificaFile As Boolean, ByVal sFileExcelToRead As String) As Boolean

        Dim sFileExcelTest, sTesto As String
        Dim lIDOperazione As Long
        Dim sNomeCol, sAllineamento, sFormatCampo As String
        Dim iValoreSplit As Integer

        Dim Dyn_Campo As String
        Dim k As Long

        Dim InizioZone, FineZone As Long
        Dim c As Integer
        Dim iRiga, fRiga As Long

        Dim lLetto, iLargCol As Long
        Dim iTrovato, iPrecStar, iPrecDash As Long

        Dim rc As Integer
        Dim Range As Object = Nothing

        'Apertura file excel
        Try
            ' "Sheet 1" always means a new workbook, whatever the caller passed.
            If sNomeFoglio = "Sheet 1" Then bModificaFile = False

            lIDOperazione = MainForm.GeneraCodiceProgressivo()
            ' Gives each call a unique output name from the progressive code; it is used only when
            ' a new workbook is saved.
            sFileExcelTest = AREA_LAVORO_PROGRAMMA & "/Excel/FileExcel" & lIDOperazione & ".xlsx"

            ' Without bOpenExcel, the call relies on the module fields still holding the session
            ' from an earlier call.
            If bOpenExcel = True Then

                excelApp = CreateObject("Excel.Application")

                If bModificaFile = True Then
                    excelWorkbook = excelApp.Workbooks.Open(sFileExcelToRead)
                Else
                    excelWorkbook = excelApp.Workbooks.add
                End If
            End If

            If bModificaFile = True Then
                excelWorksheet = excelWorkbook.Worksheets(sNomeFoglio)

                ' Clears from A2 to column Z at ten rows past the data, so shorter data leaves no
                ' old rows; row 1 and columns after Z are kept. Example: 40 rows clears A2:Z50.
                excelRange = excelWorksheet.Range("A2", "Z" & lNumRighe + 10) 'Seleziono il range dove cancellare
                excelRange.Clear() 'Cancello il contenuto di range 

                ' Shifts all writes one row down when editing, so the kept row 1 is not
                ' overwritten.
                iValoreSplit = 1
            Else
                excelWorksheet = excelWorkbook.activesheet
                iValoreSplit = 0
            End If

            ' With no rows nothing is written or saved, but the logging and closing below still
            ' run.
            If (lNumRighe = 0) Then
            Else
                Application.DoEvents()

                'Scrivo titolo
                sNomeCol = NumeroColonnaToLettera(iNumColonne)

                InizioZone = iValoreSplit + 1
                ' Example: editing with 50 rows and 28 columns gives A2:AB51; a new workbook gives
                ' A1:AB50.
                FineZone = InizioZone + lNumRighe - 1

                Range = excelWorksheet.Range("A" & InizioZone, sNomeCol & FineZone)

                VetSplit = Split(sTracciato, "|")

                k = 0

                ' Each layout field has the form Type*Align-Width. Fields lacking a star or a
                ' dash, or with width 0, are skipped and do not advance k, so formatted columns
                ' stay contiguous from column A.
                For c = 0 To UBound(VetSplit) - 1
                    iTrovato = InStr(1, VetSplit(c), "*")
                    iPrecDash = InStr(1, VetSplit(c), "-")

                    If iTrovato > 0 And iPrecDash > 0 Then
                        sTesto = Left(VetSplit(c), iTrovato - 1) 'Tipo del campo
                        sAllineamento = Mid(VetSplit(c), iTrovato + 1, 1) 'Giustificazione del campo
                        sFormatCampo = Mid(VetSplit(c), iPrecDash + 1)   'Larghezza del campo
                    Else
                        sFormatCampo = "0"
                        sTesto = ""
                        sAllineamento = ""
                    End If

                    If sFormatCampo <> "0" Then
                        sNomeCol = NumeroColonnaToLettera(k + 1)

                        ' Covers rows from the first written row through lNumCorpo+3-iValoreSplit;
                        ' for a new workbook that is the three leading rows plus the body.
                        excelRange = excelWorksheet.Range(sNomeCol & iValoreSplit + 1, sNomeCol & lNumCorpo + 3 - iValoreSplit)

                        ' Tipo formato Colonna --> Vedere nella stringa tracciato, le colonne val: - Allineamento nel corpo, a sx 

                        If sTesto = "Val" Then
                            excelRange.NumberFormat = "#,##0.00"
                        ElseIf sTesto = "Num" Then
                            excelRange.NumberFormat = "#,##0"
                        ElseIf sTesto = "Data" Then
                            excelRange.NumberFormat = "dd/mm/yy"
                        Else
                            excelRange.NumberFormat = "@"
                        End If

                        ' "L" and "C" each get their own alignment code; any other letter, or
                        ' none, gets the third.
                        If sAllineamento = "L" Then
                            excelRange.HorizontalAlignment = -4131
                        ElseIf sAllineamento = "C" Then
                            excelRange.HorizontalAlignment = -4108
                        Else
                            excelRange.HorizontalAlignment = -4152
                        End If

                        'larghezza colonna
                        iLargCol = CLng(sFormatCampo) * 255 / 20000 'Calcola larghezza sulla stringa tracciato

                        iLargCol = IIf(iLargCol > 255, 255, iLargCol)

                        excelRange.EntireColumn.ColumnWidth = iLargCol 'sistema di coordinate: colonna, riga

                        k = k + 1

                    End If
                Next

                ' Sistemo la grafica

                'Grafica

                If bModificaFile = False Then

                    'Titolo
                    excelWorksheet.Cells(1, 1).Font.Bold = True
                    ' New workbooks assume three leading rows: column A of rows 1 and 2 is bold,
                    ' and the heading row 3 is bold with a yellow fill for each layout field.
                    excelWorksheet.Cells(2, 1).Font.Bold = True
                    For rc = 0 To UBound(VetSplit) - 1
                        excelWorksheet.Cells(3, rc + 1).Font.Bold = True
                        excelWorksheet.Cells(3, rc + 1).Interior.Color = RGB(255, 255, 0)
                    Next

                    ' Rows after the body hold totals. Example: 55 rows with 50 body rows bolds
                    ' column A of rows 54 and 55.
                    For i As Long = 1 To lNumRighe - lNumCorpo - 3                'I field sul corpo sono in grassetto
                        excelWorksheet.Cells(lNumCorpo + 3 + i, 1).Font.Bold = True
                    Next

                    sNomeCol = NumeroColonnaToLettera(iNumColonne)
                    excelRange = excelWorksheet.Range("A1", sNomeCol & lNumCorpo + 3)
                    ' Autofit runs after the widths set above, so for new workbooks the final
                    ' widths follow the content of the header and body rows.
                    excelRange.columns("A:" & sNomeCol).autofit
                Else
                End If

                'Inserisce i dati

                Dim righe As System.Array = MatExcel

                ' Copies just the used block, because Value2 needs an array matching the target
                ' range; one assignment then writes everything in a single COM call rather than
                ' cell by cell.
                Dim data(lNumRighe - 1, iNumColonne - 1) As Object
                For i As Integer = 0 To lNumRighe - 1
                    For j As Integer = 0 To iNumColonne - 1
                        data(i, j) = righe.GetValue(i, j)
                    Next j
                Next i

                Range.Value2 = data

                data = Nothing
                Application.DoEvents()

                ' Removes any file of the same name before SaveAs.
                If System.IO.File.Exists(sFileExcelTest) = True And bModificaFile = False Then
                    System.IO.File.Delete(sFileExcelTest)
                End If

                Pausa(2)

                ' Editing saves the opened workbook in place; a new workbook goes to the work-area
                ' file.
                If bModificaFile = True Then
                    excelWorkbook.save()
                Else
                    excelWorkbook.saveas(sFileExcelTest)
                End If
            End If

            DisplayList("Nome Foglio: " & sNomeFoglio, "Righe: " & lNumRighe & "    Col: " & iNumColonne)

            Application.DoEvents()

            ' Closing leaves Excel visible, with the workbook open for the user, rather than
            ' quitting it. It also releases every COM reference held here, so a later call must
            ' open a new session.
            If bCloseExcel = True Then

                'Visibilita' EXCEL
                excelApp.Visible = True

                ' Release object references.
                If Not Range Is Nothing Then
                    RilasciaCom(Range)
                    Range = Nothing
                End If

                If excelRange Is Nothing = False Then
                    RilasciaCom(excelRange)
                    excelRange = Nothing
                End If

                RilasciaCom(excelWorksheet)
                RilasciaCom(excelWorkbook)
                RilasciaCom(excelApp)

                excelRange = Nothing
                excelWorksheet = Nothing
                excelWorkbook = Nothing
                excelApp = Nothing

                'Scrivo Log
                DisplayList("Excel:", "Quit Excel")
            End If

            RegistraFoglioExcel = True

        Catch ex As Exception

            RegistraFoglioExcel = False

            ShowInfo("Errore. File excel non generato", 0, 0)
            Pausa(3000)

            VisualizzaErrori("RegistraFoglioExcel", ex.Message)

            'killa excel
            Dim proc As Process

            ' Matches by name only, so it ends the first process named EXCEL in the system list,
            ' which may be an instance other than the one created here.
            For Each proc In Process.GetProcesses
                If UCase(proc.ProcessName) = "EXCEL" Then
                    proc.Kill()
                    Exit For
                End If

            Next

        End Try

        Return RegistraFoglioExcel

    End Function

    ''' <summary>
    ''' Calls ReleaseComObject until the wrapper's count reaches zero; errors are reported, not
    ''' thrown.
    ''' </summary>
    Private Sub NAR(ByVal o As Object)
        Try
            While Runtime.InteropServices.Marshal.ReleaseComObject(o) > 0
            End While
        Catch ex As Exception
            VisualizzaErrori("Excel NAR", ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Exports a rectangular block of the first sheet to a pipe-delimited response file. The .ok or
    ''' .Nok copy made at the end signals success or failure to whatever waits for the response.
    ''' </summary>
    Function LeggiFileExcel(ByVal sCmdFileExcel As String) As Boolean

        Dim sNomeFile As String
        Dim sPosIniz As String
        Dim iNumRigheLette, iPosIniz As Integer
        Dim objFileInput As StreamReader
        Dim objExcelApp As Object = Nothing
        Dim objExcelWorkBook As Object = Nothing
        Dim objExcelWorkSheet As Object = Nothing
        Dim objExcelRange As Object = Nothing
        Dim arrValCelle As Object(,) = Nothing
        Dim riga, colonna, nr, nc As Integer

        Try
            LeggiFileExcel = False
            ' nessun dato di un'esecuzione precedente nella risposta
            My.Computer.FileSystem.WriteAllText("c:/bratator/netserver/FileRipExcel.xxx", "", False)

            objFileInput = My.Computer.FileSystem.OpenTextFileReader(sCmdFileExcel)

            sNomeFile = objFileInput.ReadLine

            sPosIniz = objFileInput.ReadLine
            If IsNumeric(sPosIniz) = True Then
                iPosIniz = CInt(sPosIniz)
            End If

            objFileInput.Close()

            objExcelApp = CreateObject("Excel.Application")

            ' The instance stays hidden and is quit in Finally.
            objExcelApp.Visible = False

            objExcelWorkBook = objExcelApp.Workbooks.Open(sNomeFile)

            'Conta le righe da leggere
            objExcelWorkSheet = objExcelWorkBook.Sheets(1)

            riga = iPosIniz
            ' Counts rows down column A from the start row until the first empty cell, then counts
            ' columns along the start row. Blanks inside the block are kept, but a blank in column
            ' A or in the start row ends the count.
            Do While objExcelWorkSheet.Cells(riga, 1).Value2 IsNot Nothing
                nr = nr + 1
                riga = riga + 1
            Loop

            'Conta le colonne da leggere
            colonna = 1
            Do While objExcelWorkSheet.Cells(iPosIniz, colonna).Value2 IsNot Nothing
                nc = nc + 1
                colonna = colonna + 1
            Loop

            ' Value2 of a multi-cell range returns a 1-based 2-D array, hence the loops from 1
            ' below.
            objExcelRange = objExcelWorkSheet.Range(objExcelWorkSheet.Cells(iPosIniz, 1), objExcelWorkSheet.Cells(iPosIniz + nr - 1, nc))

            arrValCelle = objExcelRange.Value2

            'Registro file testo da restituire all'utente
            Using objFileOutput As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter("c:/bratator/netserver/FileRipExcel.xxx", False)

                For i As Integer = 1 To nr
                    Dim sRigaFile As String = ""

                    For j As Integer = 1 To nc
                        Dim valCella As Object = arrValCelle(i, j)
                        ' Every cell is followed by "|", including the last: 5, "abc" and an empty
                        ' cell give "5|abc||".
                        sRigaFile = sRigaFile & If(valCella IsNot Nothing, valCella.ToString, "") & "|"
                    Next

                    objFileOutput.WriteLine(sRigaFile)
                Next

                objFileOutput.Close()
            End Using

            LeggiFileExcel = True

        Catch ex As Exception
            LeggiFileExcel = False
            VisualizzaErrori("Excel LeggiFileExcel", ex.Message)
        Finally
            ' Runs even after a failure, so the caller always gets one of the two copies; .Nok
            ' then holds whatever was written so far.
            If LeggiFileExcel = True Then
                My.Computer.FileSystem.CopyFile("c:/bratator/netserver/FileRipExcel.xxx", "c:/bratator/netserver/FileRipExcel.ok", True)
            Else
                My.Computer.FileSystem.CopyFile("c:/bratator/netserver/FileRipExcel.xxx", "c:/bratator/netserver/FileRipExcel.Nok", True)
            End If

            If objExcelRange Is Nothing = False Then
                RilasciaCom(objExcelRange)
            End If

            If objExcelWorkSheet Is Nothing = False Then
                RilasciaCom(objExcelWorkSheet)
            End If

            If objExcelWorkBook Is Nothing = False Then
                RilasciaCom(objExcelWorkBook)
            End If

            If objExcelApp Is Nothing = False Then
                ' Quit closes the hidden instance; the release then drops the runtime's reference
                ' to it.
                objExcelApp.Quit()
                RilasciaCom(objExcelApp)
            End If

            ' Collects and waits for finalizers so any remaining runtime wrappers release their
            ' Excel references now.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function
    'Questa routine dovrebbe liberare Excel e le risorse associate.
    ' Rilascia le risorse COM senza causare ulteriori errori
    Private Sub ReleaseComObject(ByRef obj As Object)
        ' Decrements the wrapper's count once, unlike RilasciaCom, and always clears the caller's
        ' variable.
        If obj Is Nothing Then Exit Sub
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch ex As Exception
            Console.WriteLine("Errore nel rilascio: " & ex.Message)
        Finally
            obj = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Length counts every element of the 2-D buffer, so Array.Clear sets all cells to Nothing. The
    ''' return value is always 0.
    ''' </summary>
    Private Function AzzeraMatrice(ByVal MatExcel As Object)
        Try
            System.Array.Clear(MatExcel, 0, MatExcel.Length)
        Catch ex As Exception
            VisualizzaErrori("Excel Azzera matrice", ex.Message)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Returns the id of the first EXCEL process listed, or 0 when none is running; the result is
    ''' not tied to the instance created here.
    ''' </summary>
    Private Function GetExcelProcessID() As Integer
        Dim excelProcesses() As Process
        excelProcesses = System.Diagnostics.Process.GetProcessesByName("EXCEL")

        If excelProcesses.Length > 0 Then
            Return excelProcesses(0).Id
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26. Example: 28 becomes 27,
    ''' giving "B" and then 1; 1 becomes 0, giving "A"; the result is "AB". Zero or a negative
    ''' number returns an empty string.
    ''' </summary>
    Private Function NumeroColonnaToLettera(ByVal col As Integer) As String
        Dim ret As String = ""
        While col > 0
            col -= 1
            ret = Chr(&H41 + (col Mod 26)) & ret
            col \= 26
        End While
        Return ret
    End Function

End Module
