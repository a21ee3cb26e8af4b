' Adapts XlsIO worksheets to the Syncfusion calculation engine so that formulas in an Excel
' workbook can be evaluated. A factory opens or receives an IWorkbook and wraps each worksheet, in
' order, in an XlsIOCalcSheet. That sheet reads cells as formula-or-value text and writes results
' back as numeric or string formula results. CalculateAll resumes calculation on every sheet, then
' writes each formula cell back into its sheet, first converting decimal separators when the
' culture's group separator is not a comma. Failures on single cells are collected and raised
' together once the pass ends.
Imports Syncfusion.Calculate
Imports Syncfusion.XlsIO
Imports System.Threading


Namespace CalculateIssueCS
''' <summary>
''' Represents an Excel workbook
''' </summary>
Public Class XlsIOCalcWorkbook
    Inherits CalcWorkbook

    Public XlsIOWB As IWorkbook

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="calcSheets">The sheets collection</param>
    Public Sub New(ByVal calcSheets() As XlsIOCalcSheet)
        MyBase.New(calcSheets, Nothing)
    End Sub


    Public Overrides Sub CalculateAll()
        Dim sErrores As String = ""
        For Each _calc As CalcSheet In CalcSheetList
            ' SetValue only raises OnValueChanged while calculations are not suspended, so
            ' suspension is cleared on every sheet before any cell is rewritten.
            _calc.CalculationsSuspended = False
        Next
        ' True for cultures such as de-DE, where the group separator is "." and the decimal
        ' separator is ","; under en-US no formula is converted.
        Dim bChangeSeps As Boolean = Not Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator.Equals(",")
        For Each _calc As XlsIOCalcSheet In CalcSheetList
            ' Positions are 1-based and run from A1 to the last used row and column, so cells
            ' before the used range's start are visited too.
            For _r As Integer = 1 To _calc.RowCount
                For _c As Integer = 1 To _calc.ColCount
                    Dim o As Object = _calc(_r, _c)
                    If o IsNot Nothing Then
                        Dim s As String = o.ToString()
                        ' Only text longer than one character that starts with "=" counts as a
                        ' formula; a lone "=" and plain values are left untouched.
                        If s.Length > 1 AndAlso s(0) = "="c Then
                            Try
                                ' s is passed ByRef, so the converted formula is what gets written
                                ' back on the next line.
                                If bChangeSeps AndAlso s.Contains(",") Then ChangeArgumentSeparator(s)
                                _calc(_r, _c) = s
                            Catch ex As Exception
                                ' The header is added once, at the first failure, and each failing
                                ' cell appends its sheet, row, column and current content on a new
                                ' line.
                                If sErrores.Length = 0 Then sErrores = "ERROR: "
                                sErrores &= vbCrLf & "Error en hoja: " & _calc.Name & " Fila: " & _r & " Columna: " & _c & " Contenido: " & _calc(_r, _c).ToString()
                            End Try
                        End If
                    End If
                Next
            Next
        Next

        ' Raised only after every sheet has been processed, as error number 50200 carrying the
        ' whole list.
        If sErrores.Length > 0 Then Err.Raise(50200, , sErrores)
    End Sub

    ''' <summary>
    ''' Remplaza las partes de una formula que se componen de números con separador decimal distinto a numberDecimalSeparator por el separador adecuado
    ''' </summary>
    ''' <param name="formula">La formula a modificar</param>
    Public Sub ChangeArgumentSeparator(ByRef formula As String)
        Dim separators() As Char = {"+"c, "-"c, "/"c, "*"c}
        Dim sep As String = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim sepAllowed As String = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator
        ' Under de-DE, "=ROUND(A1,2)*3" splits into "=ROUND(A1,2)" and "3", then on parentheses
        ' into "=ROUND", "A1,2" and "". "A1,2" contains "," and fails Double.TryParse, so it
        ' becomes "A1.2", while a token such as "1,5" parses and is kept.
        Dim auxVals() As String = formula.Split(separators)
        For Each part As String In auxVals
            Dim parts2() As String = part.Split("("c, ")"c)
            For Each val As String In parts2
                Dim _d As Double
                If val.Contains(sep) AndAlso Double.TryParse(val, _d) = False Then
                    ' Only the first character of each separator is used, and formula.Replace
                    ' changes every occurrence of the token anywhere in the formula.
                    Dim cambio As String = val.Replace(sep(0), sepAllowed(0))
                    formula = formula.Replace(val, cambio)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates an workbook from a XLS file
    ''' </summary>
    ''' <param name="fileName">The file name</param>
    ''' <returns>The excel workbook</returns>
    Public Overloads Shared Function CreateFromXLS(ByVal fileName As String) As XlsIOCalcWorkbook
        Dim excel As New ExcelEngine
        Dim eapp As IApplication = excel.Excel
        excel.ThrowNotSavedOnDestroy = True
        Dim xlsIobook As IWorkbook = Nothing
        Try
            xlsIobook = eapp.Workbooks.Open(fileName)
        Catch
            Throw New Exception("XlsIO cannot load the file")
        End Try

        Dim calcSheets(xlsIobook.Worksheets.Count - 1) As XlsIOCalcSheet
        For i As Integer = 0 To xlsIobook.Worksheets.Count - 1
            calcSheets(i) = New XlsIOCalcSheet(xlsIobook.Worksheets(i))
            calcSheets(i).Name = xlsIobook.Worksheets(i).Name
        Next

        Return New XlsIOCalcWorkbook(calcSheets)
    End Function

    ''' <summary>
    ''' Wraps the sheets in the same way as CreateFromXLS, but for a workbook the caller has already
    ''' opened, with no file loading or error wrapping.
    ''' </summary>
    Public Overloads Shared Function CreateFromIWorkbook(ByVal wBook As IWorkbook) As XlsIOCalcWorkbook
        Dim xlsIobook As IWorkbook = wBook
        Dim calcSheets(xlsIobook.Worksheets.Count - 1) As XlsIOCalcSheet
        For i As Integer = 0 To xlsIobook.Worksheets.Count - 1
            calcSheets(i) = New XlsIOCalcSheet(xlsIobook.Worksheets(i))
            calcSheets(i).Name = xlsIobook.Worksheets(i).Name
        Next
        Return New XlsIOCalcWorkbook(calcSheets)
    End Function

End Class


''' <summary>
''' Represents an Excel worksheet in the calculation hierarchy
''' </summary>
Public Class XlsIOCalcSheet
    Inherits Syncfusion.Calculate.CalcSheet
    Private excelSheet As IWorksheet


    ''' <summary>
    ''' Writes nothing to the worksheet itself; it only raises OnValueChanged with the new text, and
    ''' does nothing while calculations are suspended.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal rowPos As Integer, ByVal colPos As Integer, ByVal val As String)
        If CalculationsSuspended = False Then

            Dim args As New ValueChangedEventArgs(rowPos, colPos, val)
            'The event OnValueChanged must be thrown
            OnValueChanged(args)
        End If
    End Sub

    Public ReadOnly Property RowCount() As Integer
        Get
            ' End is the bottom-right cell of the used range, so these give the last used row and
            ' column numbers rather than counts from the range's start.
            Return excelSheet.UsedRange.End.Row
        End Get
    End Property

    Public ReadOnly Property ColCount() As Integer
        Get
            Return excelSheet.UsedRange.End.Column
        End Get
    End Property

    ''' <summary>
    ''' Leaves no worksheet attached, so RowCount, ColCount and the cell accessors need the other
    ''' constructor.
    ''' </summary>
    Public Sub New()
        excelSheet = Nothing
    End Sub

    Public Sub New(ByVal sheet As IWorksheet)
        excelSheet = sheet
    End Sub

    Public Overrides Function GetValueRowCol(ByVal row As Integer, ByVal col As Integer) As Object
        ' The formula is preferred over the value, and only a leading apostrophe is removed from
        ' the text.
        Dim cellValue As Object = excelSheet(row, col).Formula
        If cellValue Is Nothing Then
            cellValue = excelSheet(row, col).Value
        End If
        ' Any non-Nothing result is returned as its string form, for example "'123" as "123";
        ' Nothing comes back only when both Formula and Value are Nothing.
        If cellValue IsNot Nothing Then
            Dim text As String = cellValue.ToString
            If text.StartsWith("'") Then Return text.Substring(1)
            Return text
        Else
            Return cellValue
        End If
    End Function

    Public Overrides Sub SetValueRowCol(ByVal value As Object, ByVal row As Integer, ByVal col As Integer)
        Try
            ' Double.Parse uses the current culture, so under de-DE "3,5" is stored as the number
            ' 3.5, while "abc" fails and is stored in the catch as a string result.
            excelSheet(row, col).FormulaNumberValue = Double.Parse(value.ToString)

        Catch ex As Exception
            excelSheet(row, col).FormulaStringValue = value.ToString
        End Try
    End Sub
End Class
End Namespace
