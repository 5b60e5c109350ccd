' Stand-in for Microsoft.Office.Interop.Excel: there is no Excel and no COM on this machine.
' It holds the types and members that 005's FWeighList calls (Application, Workbooks.Add,
' Worksheets, Cells, Font.Bold, Range(...).EntireColumn.NumberFormat, UsedRange, AutoFit,
' SaveAs, XlFileFormat) and keeps the cells in memory; Worksheet.SaveAs writes a real .xls (BIFF8) with NPOI.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Public Class Application
    Private mWorkbooks As New Workbooks

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return mWorkbooks
        End Get
    End Property

    Public Sub Quit()
        mWorkbooks.Items.Clear()
    End Sub
End Class

Public Class ApplicationClass
    Inherits Application
End Class

Public Class Workbooks
    Friend Items As New List(Of Workbook)

    ''' <summary>A new workbook with one empty sheet; the template is not used.</summary>
    Public Function Add(Optional Template As Object = Nothing) As Workbook
        Dim wb As New Workbook
        Items.Add(wb)
        Return wb
    End Function
End Class

Public Class Workbook
    Private mSheets As New Sheets(Me)

    Public Sub New()
        mSheets.Items.Add(New Worksheet(Me, "Sheet1"))
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return mSheets
        End Get
    End Property

    Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
        mSheets.Items.Clear()
    End Sub
End Class

Public Class Sheets
    Friend Items As New List(Of Worksheet)
    Private mBook As Workbook

    Friend Sub New(book As Workbook)
        mBook = book
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>1-based, as in Excel.</summary>
    Default Public ReadOnly Property Item(Index As Object) As Object
        Get
            Return Items(CInt(Index) - 1)
        End Get
    End Property
End Class

Public Class Font
    Public Bold As Object = False
End Class

Public Class Worksheet
    Friend Book As Workbook
    Friend Values As New Dictionary(Of Point, Object)
    Friend Fonts As New Dictionary(Of Point, Font)
    Friend ColumnFormats As New Dictionary(Of Integer, String)
    Friend AutoFitColumns As New List(Of Integer)
    Private mCells As Range

    Public Name As String

    Friend Sub New(book As Workbook, sheetName As String)
        Me.Book = book
        Name = sheetName
        mCells = New Range(Me, 0, 0)
    End Sub

    Public Sub Delete()
        Book.Worksheets.Items.Remove(Me)
    End Sub

    ''' <summary>The whole sheet; Cells(row, column) is one cell.</summary>
    Public ReadOnly Property Cells As Range
        Get
            Return mCells
        End Get
    End Property

    ''' <summary>An A1 reference of one cell, such as "D2".</summary>
    Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
        Get
            Dim ref As New NPOI.SS.Util.CellReference(CStr(Cell1))
            Return New Range(Me, ref.Row + 1, ref.Col + 1)
        End Get
    End Property

    ''' <summary>The cells from A1 to the last one that holds a value.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Return New Range(Me, 0, 0)
        End Get
    End Property

    ''' <summary>Writes the workbook that holds this sheet as an Excel 97-2003 (.xls) file, the one format written here.</summary>
    Public Sub SaveAs(Filename As String, Optional FileFormat As Object = Nothing)
        Dim wb As New HSSFWorkbook
        Dim styles As New Dictionary(Of String, ICellStyle)
        For Each ws As Worksheet In Book.Worksheets.Items
            Dim sh As ISheet = wb.CreateSheet(ws.Name)
            For Each kv In ws.Values
                Dim r As IRow = If(sh.GetRow(kv.Key.Y - 1), sh.CreateRow(kv.Key.Y - 1))
                Dim c As ICell = r.CreateCell(kv.Key.X - 1)
                Dim d As Double
                ' As Excel does with a value that is typed in: a number in this culture's
                ' notation becomes a number, anything else stays text.
                If TypeOf kv.Value Is String AndAlso Double.TryParse(CStr(kv.Value), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, d) Then
                    c.SetCellValue(d)
                ElseIf IsNumeric(kv.Value) AndAlso Not TypeOf kv.Value Is String Then
                    c.SetCellValue(CDbl(kv.Value))
                Else
                    c.SetCellValue(CStr(kv.Value))
                End If
                Dim bold As Boolean = ws.Fonts.ContainsKey(kv.Key) AndAlso CBool(ws.Fonts(kv.Key).Bold)
                Dim fmt As String = Nothing
                ws.ColumnFormats.TryGetValue(kv.Key.X, fmt)
                If bold OrElse fmt IsNot Nothing Then
                    Dim key As String = bold.ToString & "|" & fmt
                    If Not styles.ContainsKey(key) Then
                        Dim st As ICellStyle = wb.CreateCellStyle()
                        If bold Then
                            Dim f As IFont = wb.CreateFont()
                            f.IsBold = True
                            st.SetFont(f)
                        End If
                        If fmt IsNot Nothing Then st.DataFormat = wb.CreateDataFormat().GetFormat(fmt)
                        styles(key) = st
                    End If
                    c.CellStyle = styles(key)
                End If
            Next
            For Each col As Integer In ws.AutoFitColumns
                sh.AutoSizeColumn(col - 1)
            Next
        Next
        Using fs As New System.IO.FileStream(Filename, System.IO.FileMode.Create)
            wb.Write(fs)
        End Using
    End Sub
End Class

''' <summary>
''' A cell (Row and Column from 1), a whole column (Row 0) or the whole sheet (both 0).
''' </summary>
Public Class Range
    Private mSheet As Worksheet
    Private mRow As Integer
    Private mColumn As Integer

    Friend Sub New(sheet As Worksheet, row As Integer, column As Integer)
        mSheet = sheet
        mRow = row
        mColumn = column
    End Sub

    ''' <summary>Cells(row, column): the cell; setting it sets the cell's value.</summary>
    Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
        Get
            Return New Range(mSheet, CInt(RowIndex), CInt(ColumnIndex))
        End Get
        Set(value As Object)
            CType(Item(RowIndex, ColumnIndex), Range).Value = value
        End Set
    End Property

    Public Property Value As Object
        Get
            Dim v As Object = Nothing
            mSheet.Values.TryGetValue(New Point(mColumn, mRow), v)
            Return v
        End Get
        Set(v As Object)
            mSheet.Values(New Point(mColumn, mRow)) = v
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Dim key As New Point(mColumn, mRow)
            If Not mSheet.Fonts.ContainsKey(key) Then mSheet.Fonts(key) = New Font
            Return mSheet.Fonts(key)
        End Get
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(mSheet, 0, mColumn)
        End Get
    End Property

    ''' <summary>Kept per column and applied to its cells when the sheet is saved.</summary>
    Public Property NumberFormat As Object
        Get
            Dim f As String = Nothing
            mSheet.ColumnFormats.TryGetValue(mColumn, f)
            Return f
        End Get
        Set(value As Object)
            mSheet.ColumnFormats(mColumn) = CStr(value)
        End Set
    End Property

    ''' <summary>Fits the width of the columns of this range (every used column for the sheet).</summary>
    Public Function AutoFit() As Object
        Dim cols As IEnumerable(Of Integer)
        If mColumn > 0 Then
            cols = {mColumn}
        Else
            cols = mSheet.Values.Keys.Select(Function(p) p.X).Distinct()
        End If
        For Each c As Integer In cols
            If Not mSheet.AutoFitColumns.Contains(c) Then mSheet.AutoFitColumns.Add(c)
        Next
        Return True
    End Function
End Class

Public Enum XlFileFormat
    xlWorkbookNormal = -4143
End Enum
