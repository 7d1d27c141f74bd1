' Stand-in of Microsoft Excel for Mono, where there is no COM: CreateObject("Excel.Application") finds
' the class below by its ProgId. Only the members that NetServer calls, handing on to ClosedXML, so the
' workbooks are real .xlsx files. Value2 reads a block as a 1-based 2-D array, dates as serial numbers.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    ''' <summary>
    ''' The value is only stored and nothing is ever shown, unlike Excel, whose window appears when
    ''' this is True.
    ''' </summary>
    Public Property Visible As Boolean
    Public ReadOnly Property Workbooks As New Workbooks

    Public Sub Quit()
        For Each oCartella In Workbooks.Aperte
            oCartella.Libro.Dispose()
        Next
        Workbooks.Aperte.Clear()
    End Sub
End Class

Public Class Workbooks
    Friend ReadOnly Aperte As New List(Of Workbook)

    Public Function Add() As Workbook
        Dim oLibro As New XLWorkbook()
        oLibro.AddWorksheet("Sheet1")
        Return Apri(oLibro)
    End Function

    Public Function Open(ByVal Filename As String) As Workbook
        Return Apri(New XLWorkbook(Filename))
    End Function

    Private Function Apri(ByVal oLibro As XLWorkbook) As Workbook
        Dim oCartella As New Workbook(oLibro)
        Aperte.Add(oCartella)
        Return oCartella
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Libro As XLWorkbook

    Friend Sub New(ByVal oLibro As XLWorkbook)
        Libro = oLibro
    End Sub

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return New Worksheet(If(Libro.Worksheets.FirstOrDefault(Function(f) f.TabActive), Libro.Worksheet(1)))
        End Get
    End Property

    Public ReadOnly Property Worksheets(ByVal Index As Object) As Worksheet
        Get
            Return Sheets(Index)
        End Get
    End Property

    Public ReadOnly Property Sheets(ByVal Index As Object) As Worksheet
        Get
            If TypeOf Index Is String Then Return New Worksheet(Libro.Worksheet(CStr(Index)))
            Return New Worksheet(Libro.Worksheet(CInt(Index)))
        End Get
    End Property

    Public Sub Save()
        Libro.Save()
    End Sub

    Public Sub SaveAs(ByVal Filename As String)
        Libro.SaveAs(Filename)
    End Sub
End Class

Public Class Worksheet
    Private ReadOnly oFoglio As IXLWorksheet

    Friend Sub New(ByVal foglio As IXLWorksheet)
        oFoglio = foglio
    End Sub

    ' Range("A1", "C5"), Range("A1:C5") o Range(Cells(1, 1), Cells(5, 3))
    Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
        Get
            Dim sDa = If(TypeOf Cell1 Is Range, CType(Cell1, Range).Intervallo.RangeAddress.FirstAddress.ToStringRelative(), CStr(Cell1))
            If Cell2 Is Nothing Then Return New Range(oFoglio.Range(sDa))
            Dim sA = If(TypeOf Cell2 Is Range, CType(Cell2, Range).Intervallo.RangeAddress.LastAddress.ToStringRelative(), CStr(Cell2))
            Return New Range(oFoglio.Range(sDa & ":" & sA))
        End Get
    End Property

    Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
        Get
            Return New Range(oFoglio.Cell(RowIndex, ColumnIndex).AsRange())
        End Get
    End Property
End Class

Public Class Range
    Friend ReadOnly Intervallo As IXLRange

    Friend Sub New(ByVal oIntervallo As IXLRange)
        Intervallo = oIntervallo
    End Sub

    Public Property Value2 As Object
        Get
            If Intervallo.RowCount() = 1 AndAlso Intervallo.ColumnCount() = 1 Then Return Valore(Intervallo.FirstCell())
            Dim dati = Array.CreateInstance(GetType(Object), {Intervallo.RowCount(), Intervallo.ColumnCount()}, {1, 1})
            For r = 1 To Intervallo.RowCount()
                For c = 1 To Intervallo.ColumnCount()
                    dati.SetValue(Valore(Intervallo.Cell(r, c)), r, c)
                Next
            Next
            Return dati
        End Get
        Set(ByVal value As Object)
            If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
                Dim dati As Array = value
                For r = 0 To dati.GetLength(0) - 1
                    For c = 0 To dati.GetLength(1) - 1
                        Intervallo.Cell(r + 1, c + 1).Value = XLCellValue.FromObject(dati.GetValue(r + dati.GetLowerBound(0), c + dati.GetLowerBound(1)))
                    Next
                Next
            Else
                Intervallo.Value = XLCellValue.FromObject(value)
            End If
        End Set
    End Property

    Private Shared Function Valore(ByVal oCella As IXLCell) As Object
        Dim v = oCella.Value
        If v.IsBlank Then Return Nothing
        If v.IsNumber Then Return v.GetNumber()
        If v.IsDateTime Then Return v.GetDateTime().ToOADate()
        If v.IsBoolean Then Return v.GetBoolean()
        If v.IsTimeSpan Then Return v.GetTimeSpan().TotalDays
        Return v.ToString()
    End Function

    Public Sub Clear()
        Intervallo.Clear()
    End Sub

    Public WriteOnly Property NumberFormat As String
        Set(ByVal value As String)
            Intervallo.Style.NumberFormat.Format = value
        End Set
    End Property

    ' costanti di Excel: -4131 sinistra, -4108 centro, -4152 destra
    Public WriteOnly Property HorizontalAlignment As Integer
        Set(ByVal value As Integer)
            ' Any other constant, such as xlGeneral or xlJustify, becomes right-aligned here,
            ' while Excel applies that alignment.
            Intervallo.Style.Alignment.Horizontal = If(value = -4131, XLAlignmentHorizontalValues.Left,
                If(value = -4108, XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.Right))
        End Set
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            ' This returns the same cells, unlike Excel, which returns the whole columns. Only
            ' ColumnWidth and AutoFit act on whole columns here.
            Return Me
        End Get
    End Property

    ' le colonne intere dell'intervallo
    Private Function Colonne() As IXLColumns
        Return Intervallo.Worksheet.Columns(Intervallo.FirstColumn().ColumnNumber(), Intervallo.LastColumn().ColumnNumber())
    End Function

    Public WriteOnly Property ColumnWidth As Double
        Set(ByVal value As Double)
            Colonne().Width = value
        End Set
    End Property

    Public ReadOnly Property Font As Range
        Get
            ' Font and Interior return the range itself, not separate objects as in Excel, so only
            ' Bold and Color are available through them.
            Return Me
        End Get
    End Property

    Public WriteOnly Property Bold As Boolean
        Set(ByVal value As Boolean)
            Intervallo.Style.Font.Bold = value
        End Set
    End Property

    Public ReadOnly Property Interior As Range
        Get
            Return Me
        End Get
    End Property

    ' colore di RGB(): rosso + verde * 256 + blu * 65536
    Public WriteOnly Property Color As Integer
        Set(ByVal value As Integer)
            Intervallo.Style.Fill.BackgroundColor = XLColor.FromArgb(value And 255, (value >> 8) And 255, (value >> 16) And 255)
        End Set
    End Property

    Public ReadOnly Property Columns(ByVal Index As String) As Range
        Get
            ' The letters are read against the sheet and only row 1 is kept, so "B:C" becomes
            ' B1:C1. Excel instead takes them relative to the range and spans its rows.
            Return New Range(Intervallo.Worksheet.Range(Replace(Index, ":", "1:") & "1"))
        End Get
    End Property

    Public Sub AutoFit()
        Colonne().AdjustToContents()
    End Sub
End Class
