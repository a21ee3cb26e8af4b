' Stand-in for the Infragistics.Excel library, which is not served here. It holds only the members
' that the program calls (001 Excel.vb): a workbook is built in memory, sheet by sheet, row by row
' and cell by cell, and BIFF8Writer.WriteWorkbookToFile writes it as a real .xls file through NPOI.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Enum ExcelDefaultableBoolean
    [Default]
    [True]
End Enum

Public Enum HorizontalCellAlignment
    [Default]
    Center
    Right
End Enum

Public Enum FontUnderlineStyle
    [Default]
    DoubleAccounting
End Enum

Public Class Workbook
    Public ReadOnly Property Worksheets As New WorksheetCollection
End Class

Public Class WorksheetCollection
    Friend ReadOnly Items As New List(Of Worksheet)

    Public Function Add(name As String) As Worksheet
        Dim sheet As New Worksheet(name)
        Items.Add(sheet)
        Return sheet
    End Function
End Class

Public Class Worksheet
    Friend ReadOnly Name As String
    Friend ReadOnly RowItems As New SortedDictionary(Of Integer, WorksheetRow)
    Friend ReadOnly ColumnItems As New SortedDictionary(Of Integer, WorksheetColumn)
    Public ReadOnly Property MergedCellsRegions As WorksheetMergedCellsRegionCollection

    Friend Sub New(name As String)
        Me.Name = name
        MergedCellsRegions = New WorksheetMergedCellsRegionCollection(Me)
    End Sub

    ''' <summary>Rows and columns are counted from 0; one is made when first asked for.</summary>
    Public ReadOnly Property Rows(index As Integer) As WorksheetRow
        Get
            Return Item(RowItems, index)
        End Get
    End Property

    Public ReadOnly Property Columns(index As Integer) As WorksheetColumn
        Get
            Return Item(ColumnItems, index)
        End Get
    End Property

    Friend Shared Function Item(Of T As New)(items As IDictionary(Of Integer, T), index As Integer) As T
        If Not items.ContainsKey(index) Then items(index) = New T
        Return items(index)
    End Function
End Class

Public Class WorksheetRow
    Friend ReadOnly CellItems As New SortedDictionary(Of Integer, WorksheetCell)
    Public ReadOnly Property CellFormat As New WorksheetCellFormat
    ''' <summary>In twentieths of a point; 0 keeps the default height.</summary>
    Public Property Height As Integer
    ''' <summary>Rows are never grouped here, so every row shows expanded whatever this holds.</summary>
    Public Property Expanded As Boolean

    Public ReadOnly Property Cells(index As Integer) As WorksheetCell
        Get
            Return Worksheet.Item(CellItems, index)
        End Get
    End Property
End Class

Public Class WorksheetColumn
    Public ReadOnly Property CellFormat As New WorksheetCellFormat
    ''' <summary>In 256ths of a character; 0 keeps the default width.</summary>
    Public Property Width As Integer
End Class

Public Class WorksheetCell
    ''' <summary>A number is written as a number, anything else as its text.</summary>
    Public Property Value As Object
    Public ReadOnly Property CellFormat As New WorksheetCellFormat
End Class

Public Class WorksheetMergedCellsRegionCollection
    Private ReadOnly Sheet As Worksheet
    Friend ReadOnly Items As New List(Of WorksheetMergedCellsRegion)

    Friend Sub New(sheet As Worksheet)
        Me.Sheet = sheet
    End Sub

    Public Function Add(firstRow As Integer, firstColumn As Integer, lastRow As Integer, lastColumn As Integer) As WorksheetMergedCellsRegion
        Dim region As New WorksheetMergedCellsRegion(New CellRangeAddress(firstRow, lastRow, firstColumn, lastColumn), Sheet.Rows(firstRow).Cells(firstColumn))
        Items.Add(region)
        Return region
    End Function
End Class

''' <summary>Cells shown as one; its value and format are those of its first cell.</summary>
Public Class WorksheetMergedCellsRegion
    Friend ReadOnly Address As CellRangeAddress
    Private ReadOnly FirstCell As WorksheetCell

    Friend Sub New(address As CellRangeAddress, firstCell As WorksheetCell)
        Me.Address = address
        Me.FirstCell = firstCell
    End Sub

    Public Property Value As Object
        Get
            Return FirstCell.Value
        End Get
        Set(value As Object)
            FirstCell.Value = value
        End Set
    End Property

    Public ReadOnly Property CellFormat As WorksheetCellFormat
        Get
            Return FirstCell.CellFormat
        End Get
    End Property
End Class

''' <summary>What a cell's own format leaves at its default comes from its row, then its
''' column.</summary>
Public Class WorksheetCellFormat
    Public ReadOnly Property Font As New WorksheetFont
    Public Property Alignment As HorizontalCellAlignment
    Public Property FormatString As String

    Friend Function Over(lower As WorksheetCellFormat) As WorksheetCellFormat
        Dim result As New WorksheetCellFormat With {
            .Alignment = If(Alignment <> HorizontalCellAlignment.Default, Alignment, lower.Alignment),
            .FormatString = If(FormatString, lower.FormatString)}
        result.Font.Bold = If(Font.Bold <> ExcelDefaultableBoolean.Default, Font.Bold, lower.Font.Bold)
        result.Font.Height = If(Font.Height <> 0, Font.Height, lower.Font.Height)
        result.Font.UnderlineStyle = If(Font.UnderlineStyle <> FontUnderlineStyle.Default, Font.UnderlineStyle, lower.Font.UnderlineStyle)
        Return result
    End Function
End Class

Public Class WorksheetFont
    Public Property Bold As ExcelDefaultableBoolean
    ''' <summary>In twentieths of a point; 0 keeps the default size.</summary>
    Public Property Height As Integer
    Public Property UnderlineStyle As FontUnderlineStyle
End Class

Public Class BIFF8Writer
    ''' <summary>Writes the workbook as an Excel 97-2003 (.xls) file.</summary>
    Public Shared Sub WriteWorkbookToFile(workbook As Workbook, fileName As String)
        Dim book As New HSSFWorkbook
        Dim styles As New Dictionary(Of String, ICellStyle)
        For Each ws In workbook.Worksheets.Items
            Dim sheet = book.CreateSheet(ws.Name)
            For Each column In ws.ColumnItems
                If column.Value.Width <> 0 Then sheet.SetColumnWidth(column.Key, column.Value.Width)
            Next
            For Each region In ws.MergedCellsRegions.Items
                sheet.AddMergedRegion(region.Address)
            Next
            For Each row In ws.RowItems
                Dim sheetRow = sheet.CreateRow(row.Key)
                If row.Value.Height <> 0 Then sheetRow.Height = CShort(row.Value.Height)
                For Each cell In row.Value.CellItems
                    Dim column = If(ws.ColumnItems.ContainsKey(cell.Key), ws.ColumnItems(cell.Key).CellFormat, New WorksheetCellFormat)
                    Dim sheetCell = sheetRow.CreateCell(cell.Key)
                    sheetCell.CellStyle = Style(book, styles, cell.Value.CellFormat.Over(row.Value.CellFormat).Over(column))
                    Dim value = cell.Value.Value
                    If TypeOf value Is String OrElse Not IsNumeric(value) Then
                        If value IsNot Nothing Then sheetCell.SetCellValue(CStr(value))
                    Else
                        sheetCell.SetCellValue(CDbl(value))
                    End If
                Next
            Next
        Next
        Using stream = File.Create(fileName)
            book.Write(stream)
        End Using
    End Sub

    ''' <summary>One style of the file for each format, as an .xls file holds only a few
    ''' thousand.</summary>
    Private Shared Function Style(book As HSSFWorkbook, styles As Dictionary(Of String, ICellStyle), format As WorksheetCellFormat) As ICellStyle
        Dim key = String.Join("|", format.Font.Bold, format.Font.Height, format.Font.UnderlineStyle, format.Alignment, format.FormatString)
        If Not styles.ContainsKey(key) Then
            Dim font = book.CreateFont()
            font.IsBold = (format.Font.Bold = ExcelDefaultableBoolean.True)
            If format.Font.Height <> 0 Then font.FontHeight = format.Font.Height
            If format.Font.UnderlineStyle = FontUnderlineStyle.DoubleAccounting Then font.Underline = FontUnderlineType.DoubleAccounting
            Dim cellStyle = book.CreateCellStyle()
            cellStyle.SetFont(font)
            Select Case format.Alignment
                Case HorizontalCellAlignment.Center : cellStyle.Alignment = HorizontalAlignment.Center
                Case HorizontalCellAlignment.Right : cellStyle.Alignment = HorizontalAlignment.Right
            End Select
            If format.FormatString IsNot Nothing Then cellStyle.DataFormat = book.CreateDataFormat().GetFormat(format.FormatString)
            styles(key) = cellStyle
        End If
        Return styles(key)
    End Function
End Class
