' Stand-in for the Syncfusion.XlsIO library, which needs a paid key and cannot be had here. It holds
' only the members that the program calls (005 WebForm1.aspx.vb, 001 H_varios*.vb) and does their
' work through NPOI: workbooks (.xls or .xlsx) are opened, read, changed and saved by NPOI, and
' formula results come from NPOI's formula evaluator.
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Enum ExcelOpenType
    ''' <summary>The file's format (.xls or .xlsx) is read from its content.</summary>
    Automatic
End Enum

Public Enum ExcelSaveType
    ''' <summary>The workbook is written in the format it was opened in.</summary>
    SaveAsXLS
End Enum

Public Enum ExcelCalculationMode
    Automatic
End Enum

Public Interface IApplication
    ReadOnly Property Workbooks As IWorkbooks
End Interface

Public Interface IWorkbooks
    Function Open(path As String, Optional openType As ExcelOpenType = ExcelOpenType.Automatic) As IWorkbook
End Interface

Public Interface IWorkbook
    ReadOnly Property Worksheets As IWorksheets
    ReadOnly Property CalculationOptions As ICalculationOptions
    Sub SaveAs(path As String, Optional saveType As ExcelSaveType = ExcelSaveType.SaveAsXLS)
    Sub Close()
End Interface

Public Interface ICalculationOptions
    Property CalculationMode As ExcelCalculationMode
    Property RecalcOnSave As Boolean
End Interface

Public Interface IWorksheets
    ReadOnly Property Count As Integer
    ''' <summary>Sheets are counted from 0.</summary>
    Default ReadOnly Property Item(index As Integer) As IWorksheet
    ''' <summary>Nothing when the workbook has no sheet of that name.</summary>
    Default ReadOnly Property Item(name As String) As IWorksheet
End Interface

Public Interface IWorksheet
    ReadOnly Property Name As String
    ReadOnly Property UsedRange As IRange
    ''' <summary>A cell by its address, such as "B3" or "$B$3".</summary>
    ReadOnly Property Range(address As String) As IRange
    ''' <summary>A cell by row and column, both counted from 1.</summary>
    ReadOnly Property Range(row As Integer, column As Integer) As IRange
    Sub EnableSheetCalculations()
End Interface

''' <summary>A block of cells; the value members read and write its first cell.</summary>
Public Interface IRange
    ''' <summary>"=" and the formula for a formula cell, else the value as text; a number written as
    ''' text is stored as a number.</summary>
    Property Value As String
    Property Text As String
    ''' <summary>The value as shown, formulas computed.</summary>
    ReadOnly Property DisplayText As String
    ''' <summary>"=" and the formula, or "" where the cell holds none.</summary>
    Property Formula As String
    WriteOnly Property Number As Double
    ReadOnly Property Count As Integer
    ReadOnly Property Rows As IRange()
    ReadOnly Property Columns As IRange()
End Interface

Public Class ExcelEngine
    Implements IDisposable

    Private ReadOnly App As New Application
    ''' <summary>When True, Dispose throws while an open workbook holds changes that were not
    ''' saved.</summary>
    Public Property ThrowNotSavedOnDestroy As Boolean = True

    Public ReadOnly Property Excel As IApplication
        Get
            Return App
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If ThrowNotSavedOnDestroy AndAlso App.Books.Exists(Function(b) Not b.Saved) Then
            Throw New InvalidOperationException("A workbook was changed and not saved.")
        End If
        App.Books.Clear()
    End Sub
End Class

Friend Class Application
    Implements IApplication, IWorkbooks

    Friend ReadOnly Books As New List(Of Workbook)

    Public ReadOnly Property Workbooks As IWorkbooks Implements IApplication.Workbooks
        Get
            Return Me
        End Get
    End Property

    Public Function Open(path As String, Optional openType As ExcelOpenType = ExcelOpenType.Automatic) As IWorkbook Implements IWorkbooks.Open
        Dim book As New Workbook(Me, path)
        Books.Add(book)
        Return book
    End Function
End Class

Friend Class Workbook
    Implements IWorkbook, IWorksheets, ICalculationOptions

    Private ReadOnly Owner As Application
    Friend ReadOnly Book As NPOI.SS.UserModel.IWorkbook
    Friend Saved As Boolean = True

    Public Sub New(owner As Application, path As String)
        Me.Owner = owner
        Using stream = File.OpenRead(path)
            Book = WorkbookFactory.Create(stream)
        End Using
    End Sub

    ''' <summary>A new evaluator for each computation, so that it keeps no results from before a
    ''' cell was changed.</summary>
    Friend Function Evaluator() As IFormulaEvaluator
        Return Book.GetCreationHelper().CreateFormulaEvaluator()
    End Function

    Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property CalculationOptions As ICalculationOptions Implements IWorkbook.CalculationOptions
        Get
            Return Me
        End Get
    End Property

    Public Property CalculationMode As ExcelCalculationMode Implements ICalculationOptions.CalculationMode
    Public Property RecalcOnSave As Boolean Implements ICalculationOptions.RecalcOnSave

    Public ReadOnly Property Count As Integer Implements IWorksheets.Count
        Get
            Return Book.NumberOfSheets
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As IWorksheet Implements IWorksheets.Item
        Get
            Return New Worksheet(Me, Book.GetSheetAt(index))
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As IWorksheet Implements IWorksheets.Item
        Get
            Dim index As Integer = Book.GetSheetIndex(name)
            Return If(index < 0, Nothing, Item(index))
        End Get
    End Property

    ''' <summary>With RecalcOnSave, every formula that NPOI can compute gets its result stored
    ''' first; one it cannot (such as a function of the program's own) keeps the last one.</summary>
    Public Sub SaveAs(path As String, Optional saveType As ExcelSaveType = ExcelSaveType.SaveAsXLS) Implements IWorkbook.SaveAs
        For index = 0 To Book.NumberOfSheets - 1
            Dim sheet = Book.GetSheetAt(index)
            ' Excel computes every formula again when it opens the file.
            sheet.ForceFormulaRecalculation = (CalculationMode = ExcelCalculationMode.Automatic)
            If RecalcOnSave Then
                For Each row As IRow In sheet
                    For Each cell In row.Cells.Where(Function(c) c.CellType = CellType.Formula)
                        Try
                            Evaluator.EvaluateFormulaCell(cell)
                        Catch ex As Exception
                        End Try
                    Next
                Next
            End If
        Next
        Using stream = File.Create(path)
            Book.Write(stream)
        End Using
        Saved = True
    End Sub

    Public Sub Close() Implements IWorkbook.Close
        Owner.Books.Remove(Me)
    End Sub
End Class

Friend Class Worksheet
    Implements IWorksheet

    Friend ReadOnly Owner As Workbook
    Friend ReadOnly Sheet As ISheet

    Public Sub New(owner As Workbook, sheet As ISheet)
        Me.Owner = owner
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Name As String Implements IWorksheet.Name
        Get
            Return Sheet.SheetName
        End Get
    End Property

    ''' <summary>From the first to the last row and column that hold a cell; empty when none
    ''' does.</summary>
    Public ReadOnly Property UsedRange As IRange Implements IWorksheet.UsedRange
        Get
            Dim firstRow = Integer.MaxValue, firstColumn = Integer.MaxValue, lastRow = -1, lastColumn = -1
            For Each row As IRow In Sheet
                If row.LastCellNum > 0 Then
                    firstRow = Math.Min(firstRow, row.RowNum)
                    lastRow = Math.Max(lastRow, row.RowNum)
                    firstColumn = Math.Min(firstColumn, row.FirstCellNum)
                    lastColumn = Math.Max(lastColumn, row.LastCellNum - 1)
                End If
            Next
            If lastRow < 0 Then Return New Range(Me, 0, 0, -1, -1)
            Return New Range(Me, firstRow, firstColumn, lastRow, lastColumn)
        End Get
    End Property

    Public ReadOnly Property Range(address As String) As IRange Implements IWorksheet.Range
        Get
            Dim cell As New CellReference(address)
            Return New Range(Me, cell.Row, cell.Col, cell.Row, cell.Col)
        End Get
    End Property

    Public ReadOnly Property Range(row As Integer, column As Integer) As IRange Implements IWorksheet.Range
        Get
            Return New Range(Me, row - 1, column - 1, row - 1, column - 1)
        End Get
    End Property

    ''' <summary>Nothing to switch on: NPOI computes a formula whenever its result is read.</summary>
    Public Sub EnableSheetCalculations() Implements IWorksheet.EnableSheetCalculations
    End Sub
End Class

Friend Class Range
    Implements IRange

    Private ReadOnly Sheet As Worksheet
    ' Counted from 0, last row and column included; an empty range has lastRow < firstRow.
    Private ReadOnly FirstRow, FirstColumn, LastRow, LastColumn As Integer

    Public Sub New(sheet As Worksheet, firstRow As Integer, firstColumn As Integer, lastRow As Integer, lastColumn As Integer)
        Me.Sheet = sheet
        Me.FirstRow = firstRow
        Me.FirstColumn = firstColumn
        Me.LastRow = lastRow
        Me.LastColumn = lastColumn
    End Sub

    Private Function ReadCell() As ICell
        Dim row = Sheet.Sheet.GetRow(FirstRow)
        Return If(row Is Nothing, Nothing, row.GetCell(FirstColumn))
    End Function

    ''' <summary>The first cell, made where missing, emptied of any formula unless keepFormula.</summary>
    Private Function WriteCell(Optional keepFormula As Boolean = False) As ICell
        Dim row = If(Sheet.Sheet.GetRow(FirstRow), Sheet.Sheet.CreateRow(FirstRow))
        Dim cell = If(row.GetCell(FirstColumn), row.CreateCell(FirstColumn))
        If Not keepFormula AndAlso cell.CellType = CellType.Formula Then cell.SetCellType(CellType.Blank)
        Sheet.Owner.Saved = False
        Return cell
    End Function

    Public Property Value As String Implements IRange.Value
        Get
            Dim cell = ReadCell()
            If cell Is Nothing Then Return ""
            If cell.CellType = CellType.Formula Then Return "=" & cell.CellFormula
            Return cell.ToString()
        End Get
        Set(value As String)
            Dim number As Double
            If Double.TryParse(value, number) Then WriteCell().SetCellValue(number) Else WriteCell().SetCellValue(value)
        End Set
    End Property

    Public Property Text As String Implements IRange.Text
        Get
            Return DisplayText
        End Get
        Set(value As String)
            WriteCell().SetCellValue(value)
        End Set
    End Property

    Public ReadOnly Property DisplayText As String Implements IRange.DisplayText
        Get
            Dim cell = ReadCell()
            If cell Is Nothing Then Return ""
            Try
                Return New DataFormatter().FormatCellValue(cell, Sheet.Owner.Evaluator)
            Catch ex As Exception
                ' A formula NPOI cannot compute, such as a function of the program's own.
                Return New DataFormatter().FormatCellValue(cell)
            End Try
        End Get
    End Property

    Public Property Formula As String Implements IRange.Formula
        Get
            Dim cell = ReadCell()
            Return If(cell IsNot Nothing AndAlso cell.CellType = CellType.Formula, "=" & cell.CellFormula, "")
        End Get
        Set(value As String)
            WriteCell(True).SetCellFormula(value.TrimStart("="c))
        End Set
    End Property

    Public WriteOnly Property Number As Double Implements IRange.Number
        Set(value As Double)
            WriteCell().SetCellValue(value)
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements IRange.Count
        Get
            Return (LastRow - FirstRow + 1) * (LastColumn - FirstColumn + 1)
        End Get
    End Property

    Public ReadOnly Property Rows As IRange() Implements IRange.Rows
        Get
            Return Enumerable.Range(FirstRow, LastRow - FirstRow + 1).Select(Function(r) New Range(Sheet, r, FirstColumn, r, LastColumn)).ToArray()
        End Get
    End Property

    Public ReadOnly Property Columns As IRange() Implements IRange.Columns
        Get
            Return Enumerable.Range(FirstColumn, LastColumn - FirstColumn + 1).Select(Function(c) New Range(Sheet, FirstRow, c, LastRow, c)).ToArray()
        End Get
    End Property
End Class
