' Evaluates spreadsheet formula text by hand against Syncfusion XlsIO worksheets and returns
' results as strings. ResolveFormula is the core. It strips known prefixes, sends bracketed groups
' to ResolveParens and cell ranges to DoColon, then splits the rest on one operator at a time and
' recurses on each piece. ReEval and FixFor use it to put values into a formula. ReemplazaFormula
' and ResolveDatos instead replace sheet-qualified references with cell values, CNAño and CnMes
' read the argument of CN functions, and GetRowsAndCols sizes each sheet's used range. No state is
' kept between calls; everything comes from the workbook or sheet passed in.
Imports System.Runtime.CompilerServices
Imports System.Web
Imports Infragistics.Excel
Imports AlriRia.Main1
Imports Newtonsoft.Json
Imports NSFileControl4
Imports Syncfusion.XlsIO
Partial Friend Class H_varios

#Region "Evaluador"



    ''' <summary>
    ''' Builds row and column counts per sheet, indexed by sheet position, from each sheet's used
    ''' range. Any exception while reading the used range's rows or columns records 0 for both on
    ''' that sheet.
    ''' </summary>
    Private Function GetRowsAndCols(ByVal Libro As IWorkbook) As RowsCols
        Dim Result As New RowsCols
        Dim MaxSheets = Libro.Worksheets.Count - 1

        ReDim Result.Cols(MaxSheets)
        ReDim Result.Rows(MaxSheets)
        Dim ColsActuales As Integer = 0
        Dim RowsActuales As Integer = 0
        Dim Hay As Boolean = True
        For iSheet = 0 To MaxSheets
            Dim ws = Libro.Worksheets(iSheet)
            ws.EnableSheetCalculations()
            Dim Val As Double = ws.UsedRange.Count

            ' An empty A1 is overwritten with a single space, so the workbook itself is changed; a
            ' failure to write it is ignored.
            If ws.Range(1, 1).Value.ToString = "" Then
                Try
                    ws.Range(1, 1).Value = " "
                Catch exInner As Exception


                End Try
            End If
            Hay = True
            Try

                Dim Rows = ws.UsedRange.Rows.Length
                ' The empty loop only leaves the counter at Rows + 1 (1 when Rows is 0), and that
                ' is the value kept; the columns loop below works the same way.
                For RowsActuales = 1 To Rows
                Next

            Catch ex As Exception
                Hay = False
            End Try

            Try
                Dim Columns = ws.UsedRange.Columns.Length
                For ColsActuales = 1 To Columns
                Next
            Catch ex As Exception
                Hay = False
            End Try

            ' Example: 20 used rows and 5 used columns give 31 rows and 6 columns; rows are then
            ' capped at 65536 and columns at 245.
            RowsActuales += 10

            If RowsActuales > 65536 Then
                RowsActuales = 65536
            End If

            If ColsActuales > 245 Then
                ColsActuales = 245
            End If

            If Not Hay Then
                Result.Cols(iSheet) = 0
                Result.Rows(iSheet) = 0
            Else
                Result.Cols(iSheet) = ColsActuales
                Result.Rows(iSheet) = RowsActuales

            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Replaces each sheet-qualified reference such as Hoja1!A1 in the formula text with that
    ''' cell's value, so "=Hoja1!A1*2" with A1 holding 5 becomes "=5*2". Dollar signs are dropped
    ''' from the result. Any exception returns the original text unchanged.
    ''' </summary>
    Private Function ReemplazaFormula(ByRef formulaOriginal As String, ByVal Libro As IWorkbook) As String
        Dim Salida As String = ""
        Dim iPos As Integer
        Dim formula As String = formulaOriginal
        Dim formulanueva As String = ""
        Dim Operadores As String = ""
        Dim valor As String = ""

        formula = formula.Replace("$", "")

        ' Operator characters, '=' included, become tabs so that the split below yields operands
        ' only; the collected operators are not put back.
        For iPos = 1 To Len(formula)
            Select Case Mid(formula, iPos, 1)
                Case "+", "-", "/", "*", "(", ")", "="
                    Operadores = Operadores & Mid(formula, iPos, 1)
                    Mid(formula, iPos, 1) = "" & vbTab
                Case Else

            End Select
        Next
        Dim Partes() As String = Split(formula, vbTab)
        Dim idx As Integer

        Try
            For idx = 0 To UBound(Partes)
                If InStr(Partes(idx), "!") Then
                    Dim Ref() As String = Split(Partes(idx), "!")
                    valor = Libro.Worksheets(Replace(Ref(0), "'", "")).Range(Ref(1)).Value
                    ' A blank value is written into the text as 0.
                    If valor.Trim = "" Then
                        valor = "0"
                    End If
                    ' The output starts from the original text only when the first reference is
                    ' found, so when no operand contains '!' the result stays empty. Replace swaps
                    ' every occurrence of the operand text.
                    If formulanueva = "" Then formulanueva = formulaOriginal.Replace("$", "")
                    formulanueva = Replace(formulanueva, Partes(idx), valor)
                End If
            Next


        Catch ex As Exception
            Return formulaOriginal
        End Try
        Return formulanueva
    End Function

    ''' <summary>
    ''' Rewrites a formula with each non-numeric operand replaced by its resolved value while
    ''' keeping the operators, without computing the whole: "A1+B2*3" with A1 = 4 and B2 = 2 gives
    ''' "4+2*3". A formula starting with IF is handed whole to ResolveParens instead.
    ''' </summary>
    Private Function ReEval(ByVal formula As String, ByVal Hoja As IWorksheet) As String
        Dim Signos As String = ""
        If formula.StartsWith("IF") Then
            ReEval = ResolveParens(formula, Hoja)
        Else
            formula = formula.Replace("$", "")
            For iPos = 1 To Len(formula)
                Select Case Mid(formula, iPos, 1)
                    Case "+", "-", "/", "*", "(", ")"
                        Signos = Signos & Mid(formula, iPos, 1)
                        Mid(formula, iPos, 1) = "" & vbTab
                    Case Else

                End Select
            Next
            Dim Partes() As String = Split(formula, vbTab)
            Dim idx As Integer
            ' Empty pieces, left by adjacent operators or parentheses, pass through FixFor as
            ' empty text.
            For idx = 0 To UBound(Partes)
                If Not IsNumeric(Partes(idx)) Then Partes(idx) = FixFor(Partes(idx), Hoja)
            Next

            Dim Result As String = ""
            ' Piece n is followed by the n-th collected sign, which restores the original order
            ' because every sign produced exactly one split point.
            For idx = 0 To UBound(Partes)
                Result = Result & Partes(idx) & Mid(Signos, idx + 1, 1)
            Next
            ReEval = Result

        End If
    End Function

    ''' <summary>
    ''' Returns empty text for an empty piece and resolves anything else through ResolveFormula.
    ''' </summary>
    Private Function FixFor(formula As String, Hoja As IWorksheet) As String
        If formula = "" Then
            Return ""
        End If
        Return ResolveFormula(formula, Hoja)
    End Function

    ''' <summary>
    ''' Reads the argument of CNAÑO(...), matched in any case, up to the next ')'. A number is used
    ''' as it is; "B2+1" adds the integer after '+' to the value of B2, so B2 holding 7 gives 8;
    ''' anything else is read as a single cell of Hoja. Conversion errors are not caught here.
    ''' </summary>
    Function CNAño(ByVal Hoja As IWorksheet, ByVal formula As String) As Integer
        Dim PosIni As Integer = formula.ToUpper.IndexOf("CNAÑO(") + 6
        Dim PosFin As Integer = formula.IndexOf(")", PosIni)
        Dim Valor As String = formula.Substring(PosIni, PosFin - PosIni)
        Dim Valor2 As Integer = 0
        'tiene un simbolo más
        If IsNumeric(Valor) Then
            Valor2 = CType(Valor, Integer)
        Else
            If Valor.IndexOf("+") > 0 Then
                Valor2 = CType(Hoja.Range(Valor.Substring(0, Valor.IndexOf("+"))).Value, Integer) + CType(Valor.Substring(Valor.IndexOf("+") + 1), Integer)
            Else
                Valor2 = CType(Hoja.Range(Valor).Value, Integer)
            End If
        End If


        Return Valor2

    End Function


    ''' <summary>
    ''' Uses the same argument rules as CNAño but without the '+' form, and passes the integer to
    ''' MES. Any failure, including a missing ')', yields the text "Error en formula".
    ''' </summary>
    Function CnMes(ByVal Hoja As IWorksheet, ByVal Formula As String) As String
        Dim PosIni As Integer = Formula.ToUpper.IndexOf("CNMES(") + 6
        Dim PosFin As Integer = Formula.IndexOf(")", PosIni)
        Dim Valor As String = Formula.Substring(PosIni, PosFin - PosIni)
        Dim ValorI As Integer
        Try

            If IsNumeric(Valor) Then
                ValorI = CType(Valor, Integer)
            Else
                ValorI = Hoja.Range(Valor).Value
            End If
            Return MES(ValorI)

        Catch ex As Exception
            Return "Error en formula"
        End Try


    End Function


    ' Compares two operands as numbers when both are numeric, otherwise as text.
    Private Shared Function CompararOperandos(ByVal Op1 As String, ByVal Op2 As String) As Integer
        ' Example: "10" and "9" compare as 10 > 9, while "10" and "A" fall back to ordinal text
        ' comparison.
        If IsNumeric(Op1) AndAlso IsNumeric(Op2) Then Return CType(Op1, Double).CompareTo(CType(Op2, Double))
        Return StrComp(Op1, Op2, CompareMethod.Binary)
    End Function

    ''' <summary>
    ''' Evaluates one formula or operand text against Hoja and returns the result as text. Truth
    ''' values follow the Visual Basic convention, "-1" for true and "0" for false, and IF arguments
    ''' are separated by ';'. Empty text means no value: sums and products pass over it, and a
    ''' division returns empty text.
    ''' </summary>
    Function ResolveFormula(ByVal Formula As String, ByVal Hoja As IWorksheet) As String
        'Funcion que resuelve formula 
        If IsNumeric(Formula) Then
            Return Formula
        ElseIf Formula = """""" Then
            Return ""
        ElseIf Formula.StartsWith("""") Then
            Return Formula
        ElseIf Formula = "" Then
            Return ""
        ElseIf Formula.StartsWith("=ROUND(") Then
            Return Formula
        ElseIf Formula.StartsWith("=CONCATENATE(") Then
            Return Formula
        ElseIf Formula.StartsWith("=SUM(") Then
            ' Removing "=SUM" leaves "(A1:A3)" for ResolveParens, and its result is resolved once
            ' more.
            Return ResolveFormula(ResolveParens(Formula.Substring(4), Hoja), Hoja)
        ElseIf Formula.StartsWith("SUM(") Then
            Return ResolveFormula(ResolveParens(Formula.Substring(3), Hoja), Hoja)
        End If
        ' Any text containing IF takes this branch; when it does not start with one of the four IF
        ' prefixes, the result is "0".
        If Formula.Contains("IF") Then
            ' =(IF(...)) loses "=(IF(" and its two closing parentheses; =IF(...) loses "=IF(" and
            ' one.
            If Formula.StartsWith("=(IF") Then
                Formula = Formula.Substring(Formula.IndexOf("IF") + 3)
                Formula = Formula.Substring(0, Formula.Length - 2)

            ElseIf Formula.StartsWith("=IF(") Then
                Formula = Formula.Substring(Formula.IndexOf("IF") + 3)
                Formula = Formula.Substring(0, Formula.Length - 1)
            ElseIf Formula.StartsWith("=IF") Then
                Formula = Formula.Substring(3)
            ElseIf Formula.StartsWith("IF") Then
                Formula = Formula.Substring(2)
            Else
                Return "0"
            End If
            ' ResolveParens gives text containing ';' back unresolved, so the arguments survive to
            ' be split here.
            If Formula.Contains("(") Then
                Formula = ResolveParens(Formula, Hoja)
            End If
            ' Example: "=IF(A1>0;B1;C1)" becomes "A1>0;B1;C1". The condition resolves to "-1" when
            ' A1 is above 0, which chooses B1; any other result chooses C1.
            Dim Partes() As String = Split(Formula, ";")
            If ResolveFormula(Partes(0), Hoja) = "-1" Then
                Return ResolveFormula(Partes(1), Hoja)
            Else
                Return ResolveFormula(Partes(2), Hoja)
            End If
        End If



        Dim Result As Double


        Formula = CleanParens(Formula)
        ' Double signs are folded before splitting, so "5--2" becomes "5+2".
        Formula = Replace(Formula, "+-", "-")
        Formula = Replace(Formula, "--", "+")
        ' Formulas starting with a CN function, in any case, are not evaluated here and resolve to
        ' empty text.
        If Formula.ToUpper.StartsWith("=CN") Then
            Return ""
        End If
        If Formula.IndexOf("(") > -1 Then
            Formula = ResolveParens(Formula, Hoja)
        End If
        If Formula.StartsWith("=") Then
            Formula = Formula.Substring(1)
        End If

        ' The first operator found, in the order ":", ";", "+", "*", "/", "-", splits the whole
        ' text, and each piece is resolved again on its own.
        If InStr(Formula, ":") > 0 Then
            Result = DoColon(Formula, Hoja)
        ElseIf InStr(Formula, ";") > 0 Then
            ' Semicolon-separated arguments outside IF are added up the same way as '+'.
            Dim Ops() As String = Split(Formula, ";")
            Dim Res As String
            Res = ResolveFormula(Ops(0), Hoja)
            If Not IsNumeric(Res) Then
                Result = 0
            Else
                Result = CType(Res, Double)
            End If
            For i = 1 To UBound(Ops)
                Res = ResolveFormula(Ops(i), Hoja)
                If IsNumeric(Res) Then
                    Result += CType(Res, Double)
                End If
            Next
        ElseIf InStr(Formula, "+") > 0 Then
            ' Example: "2*3+4" splits on '+' into "2*3" and "4", giving 6 + 4 = 10. A first
            ' operand that is not numeric counts as 0, and later ones are skipped.
            Dim Ops() As String = Split(Formula, "+")
            Dim Res As String
            Res = ResolveFormula(Ops(0), Hoja)
            If Not IsNumeric(Res) Then
                Result = 0
            Else
                Result = CType(Res, Double)
            End If

            For i = 1 To UBound(Ops)
                Res = ResolveFormula(Ops(i), Hoja)
                If IsNumeric(Res) Then
                    Result += CType(Res, Double)
                End If
            Next
        ElseIf InStr(Formula, "*") > 0 Then
            ' Factors that are not numeric are skipped rather than multiplying by 0, except the
            ' first, which makes the product 0.
            Dim Ops() As String = Split(Formula, "*")
            Dim Res As String
            Res = ResolveFormula(Ops(0), Hoja)
            If Not IsNumeric(Res) Then
                Result = 0
            Else
                Result = CType(Res, Double)
            End If
            For i = 1 To UBound(Ops)
                Res = ResolveFormula(Ops(i), Hoja)
                If IsNumeric(Res) Then
                    Result *= CType(Res, Double)
                End If
            Next
        ElseIf InStr(Formula, "/") > 0 Then
            ' Any operand that is not numeric makes the quotient empty text, and a divisor whose
            ' text is exactly "0" returns "0" instead of dividing.
            Dim Ops() As String = Split(Formula, "/")
            Dim Res As String
            Res = ResolveFormula(Ops(0), Hoja)
            If Not IsNumeric(Res) Then Return ""
            Result = CType(Res, Double)
            For i = 1 To UBound(Ops)
                Res = ResolveFormula(Ops(i), Hoja)
                If Not IsNumeric(Res) Then Return ""
                If Res = "0" Then Return "0"
                Result /= CType(Res, Double)
            Next
        ElseIf InStr(Formula, "-") > 0 Then
            ' '-' is tried last, so a leading minus on a reference works: "-A1" splits into "" and
            ' "A1", and with A1 holding 3 gives 0 - 3 = -3.
            Dim Ops() As String = Split(Formula, "-")
            Dim Res As String
            Res = ResolveFormula(Ops(0), Hoja)

            If Not IsNumeric(Res) Then
                Result = 0
            Else
                Result = CType(Res, Double)
            End If
            For i = 1 To UBound(Ops)
                Res = ResolveFormula(Ops(i), Hoja)
                If IsNumeric(Res) Then
                    Result -= CType(Res, Double)
                End If
            Next
        Else

            Dim Operandos As String()
            ' '=' is tested before '>' and '<'. Equal numbers, identical text, and empty text
            ' against "0" in either order all count as equal.
            If InStr(Formula, "=") > 0 Then
                Operandos = Split(Formula, "=")
                Dim Op1 As String = ResolveFormula(Operandos(0), Hoja)

                Dim Op2 As String = ResolveFormula(Operandos(1), Hoja)
                If IsNumeric(Op1) And IsNumeric(Op2) AndAlso CType(Op1, Double) = CType(Op2, Double) Then
                    Return "-1"
                ElseIf Op1 = "" And Op2 = "0" Then
                    Return "-1"
                ElseIf Op1 = "0" And Op2 = "" Then
                    Return "-1"
                ElseIf Op1 = Op2 Then
                    Return "-1"
                Else
                    Return "0"
                End If
            ElseIf InStr(Formula, ">") > 0 Then
                Operandos = Split(Formula, ">")
                Dim Op1 As String = ResolveFormula(Operandos(0), Hoja)
                Dim Op2 As String = ResolveFormula(Operandos(1), Hoja)
                ' ">" and "<" compare as numbers when both sides are numeric, otherwise as text.
                If CompararOperandos(Op1, Op2) > 0 Then
                    Return "-1"
                Else
                    Return "0"
                End If

            ElseIf InStr(Formula, "<") > 0 Then
                Operandos = Split(Formula, "<")
                Dim Op1 As String = ResolveFormula(Operandos(0), Hoja)
                Dim Op2 As String = ResolveFormula(Operandos(1), Hoja)

                If CompararOperandos(Op1, Op2) < 0 Then
                    Return "-1"
                Else
                    Return "0"
                End If
            Else
                ' A trailing '%' scales a number or a cell's value by 0.01, so "15%" gives 0.15; a
                ' blank cell gives empty text.
                If Formula.EndsWith("%") Then
                    Dim FormulaOp As String = Formula.Substring(0, Formula.Length - 1)

                    Dim valor As String = ""
                    If IsNumeric(FormulaOp) Then
                        valor = FormulaOp
                    Else

                        valor = Hoja.Range(Formula.Substring(0, Formula.Length - 1)).Value
                    End If

                    If Not IsNumeric(valor) Then
                        If Trim(valor) = "" Then Return ""
                        Result = CType(ResolveFormula(valor, Hoja), Double) * 0.01
                    Else
                        Result = CType(valor, Double) * 0.01
                    End If
                Else
                    If IsNumeric(Formula) Then
                        Result = CType(Formula, Double)
                    Else
                        If Formula = "" Then
                            Return ""
                        End If
                        ' A reference into the Datos sheet is given back with '=' in front instead
                        ' of being read from Hoja.
                        If Formula.ToUpper.StartsWith("'DATOS'") Then
                            Return "=" + Formula
                        End If
                        Dim Val As String
                        Try
                            ' Cell values are upper-cased first, so an error text in any case is
                            ' passed back, and SUM or CN formula text is recognised.
                            Val = Hoja.Range(Formula).Value.ToUpper
                            If Val = "" Then Return ""
                            If IsNothing(Val) Then Return ""
                            If Val.StartsWith("ERROR") Then
                                Return Val
                            End If
                            If Val.StartsWith("=SUM") Then
                                Val = ResolveFormula(Val.Substring(4), Hoja)
                            End If
                            If Val.StartsWith("=CN") Then Return ""
                            If Val = "" Then Return Val
                            If Not IsNumeric(Val) Then
                                ' A nested result that is not numeric fails the implicit
                                ' conversion to Double, and the catch turns it into empty text.
                                Result = ResolveFormula(Val, Hoja)
                            Else
                                Result = CType(Val, Double)
                            End If
                        Catch ex As Exception
                            Return ""
                        End Try
                    End If


                End If
            End If
        End If
        ' The result is passed with 2 to RoundD and converted to text, so it follows the current
        ' culture's number format.
        Return CType(RoundD(Result, 2), String)


    End Function
    ''' <summary>
    ''' Replaces each bracketed group with its resolved value, innermost first through recursion,
    ''' then resolves the text left over. Example: "(2+3)*A1" with A1 holding 7 becomes "5*A1", the
    ''' tail "A1" becomes "7", and "5*7" resolves to 35. Text that still holds ';' is returned
    ''' without the final resolve.
    ''' </summary>
    Function ResolveParens(ByVal Formula As String, ByVal hoja As IWorksheet) As String
        ' This function resolves formulas with parentheses
        'pasamos la parte del = .....
        ' =((K28-N28*1000)*0,2)+K28-N28
        If Formula.StartsWith("IF") Then
            Formula = ResolveFormula(Formula, hoja)
        End If


        Dim start As Integer = 0
        Dim finish As Integer = 0
        Dim formSize As Integer = Formula.Length
        Dim dif As Integer
        Do While Formula.IndexOf("(") > -1
            start = Formula.IndexOf("(")
            ' The slices below take finish as the index just past the matching ')', and 0 as no
            ' match.
            finish = ClosingParens(Formula, 1)

            If finish = 0 Then
                Throw New SyntaxErrorException()
            End If
            Dim subform As String = Formula.Substring(start, finish - start)
            formSize = Formula.Length
            ' String.Replace swaps every copy of the group, not only the first.
            Formula = Formula.Replace(subform, ResolveParens(Formula.Substring(start + 1, finish - (start + 2)), hoja))
            ' Stopping when the first '(' is still at the same index keeps a result that puts a
            ' bracket back on that spot from looping forever.
            If start = Formula.IndexOf("(") Then
                Exit Do
            End If
        Loop
        ' finish is shifted by the length lost in the last replacement so it points just past the
        ' inserted value; one more character, the operator, is skipped to get the tail.
        dif = formSize - Formula.Length
        If finish > 0 Then
            finish -= dif
        End If
        If finish > 0 And finish < Formula.Length Then
            Dim after As String = Formula.Substring(finish + 1)
            If after.Length > 0 Then
                Dim aftval As String = ResolveParens(after, hoja)
                ' A tail that resolves to "0" is removed from the text rather than written as 0.
                If aftval = "0" Then aftval = ""
                Formula = Formula.Replace(after, aftval)
            End If
        End If
        If Formula.Contains(";") Then
            Return Formula
        End If

        Return ResolveFormula(Formula, hoja)
    End Function
    ''' <summary>
    ''' Sums a range written as "B2:B4" or "A5:C5" by resolving each cell through ResolveFormula and
    ''' adding the numeric results; blank or text cells add nothing.
    ''' </summary>
    Function DoColon(ByVal Formula As String, ByVal hoja As IWorksheet) As Double
        Dim Result As Double = 0
        Dim idx As Integer = 0
        Dim Val As String = ""
        Try
            Dim Ops() As String = Split(Formula, ":")
            Dim pos As Integer

            Dim Letra1 As String
            Dim Letra2 As String
            ' pos is the index of the first digit in the first reference, and both references are
            ' cut at that same length for their letters.
            For idx = 0 To Ops(0).Length
                If IsNumeric(Ops(0).Substring(idx, 1)) Then
                    pos = idx
                    Exit For
                End If
            Next
            Letra1 = Ops(0).Substring(0, pos)
            Letra2 = Ops(1).Substring(0, pos)

            ' Same column: rows run from the first number to the second, so "B2:B4" adds B2, B3
            ' and B4, and a reversed range such as "B4:B2" sums to 0.
            If Letra1 = Letra2 Then
                Dim LastNum As Integer = CType(Ops(0).Substring(pos), Integer)
                Dim FirstNum As Integer = CType(Ops(1).Substring(pos), Integer)
                Dim iActual As Integer
                For iActual = LastNum To FirstNum

                    Val = ResolveFormula(Letra1 & iActual, hoja)
                    If IsNumeric(Val) Then
                        Result += CType(Val, Double)
                    End If

                Next
            Else
                ' For the same row, letters are read as column numbers, and may come in either
                ' order: "C5:A5" sums A5, B5 and C5. Any other shape raises
                ' error 888.
                If CType(Ops(0).Substring(pos), Integer) = CType(Ops(1).Substring(pos), Integer) Then
                    Dim LastNum As Integer = CType(Ops(0).Substring(pos), Integer)
                    Dim FirstLetter As Integer
                    Dim LastLetter As Integer = ColNum(Letra2)
                    If ColNum(Letra1) > (ColNum(Letra2)) Then
                        FirstLetter = ColNum(Letra2)
                        LastLetter = ColNum(Letra1)
                    Else
                        FirstLetter = ColNum(Letra1)
                        LastLetter = ColNum(Letra2)
                    End If
                    Dim iActual As Integer
                    For iActual = FirstLetter To LastLetter


                        Val = ResolveFormula(ColLetras(iActual) & LastNum, hoja)
                        If IsNumeric(Val) Then
                            Result += CType(Val, Double)
                        End If

                    Next
                Else
                    Err.Raise(888, , "Formula " & Formula & " no habilitado")
                End If

            End If
        Catch ex As Exception
            ' Any error, including 888, is raised again through Err.Raise under the current
            ' Err.Number.
            Err.Raise(Err.Number, ex.Message)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reads column letters as a base-26 number with A = 1, so "AB" is 1 * 26 + 2 = 28.
    ''' </summary>
    Private Function ColNum(ByVal Letras As String) As Integer
        Dim n As Integer = 0
        For Each c As Char In Letras.ToUpper
            n = n * 26 + (Asc(c) - 64)
        Next
        Return n
    End Function

    ''' <summary>
    ''' Inverse of ColNum: 28 gives "B" from 65 + (27 Mod 26), then n = 27 \ 26 = 1 gives "A", so
    ''' the result is "AB"; 0 or less gives empty text.
    ''' </summary>
    Private Function ColLetras(ByVal n As Integer) As String
        Dim s As String = ""
        Do While n > 0
            s = Chr(65 + (n - 1) Mod 26) & s
            n = (n - 1) \ 26
        Loop
        Return s
    End Function

    ''' <summary>
    ''' Replaces one 'Datos'!&lt;letter&gt;&lt;row&gt; reference per call with the value of that
    ''' cell on the Datos sheet, then calls itself until none is left. Example: "='Datos'!B12*2"
    ''' with B12 holding 4 becomes "=4*2". The search for 'Datos is case-sensitive.
    ''' </summary>
    Function ResolveDatos(ByVal Libro As IWorkbook, ByVal Formula As String) As String


        Formula = Formula.Replace("$", "")

        Dim Pos As Integer = Formula.IndexOf("'Datos")
        Dim LetraColumna As String
        Dim Num As String
        Dim Resultado As String
        Dim LetraColumnaI As Integer
        Dim HojaDatos As IWorksheet
        If Pos = -1 Then
            Return Formula
        End If
        ' The offsets fit "'Datos'!B3": the letter is at +8, the row starts at +9, and the whole
        ' reference from Pos is replaced. Only one letter is read; the row takes every digit.
        Dim LargoNum As Integer = 1
        Do While Pos + 9 + LargoNum < Formula.Length AndAlso Char.IsDigit(Formula(Pos + 9 + LargoNum))
            LargoNum += 1
        Loop
        Num = Formula.Substring(Pos + 9, LargoNum)

        LetraColumna = Formula.Substring(Pos + 8, 1)
        ' en Alfabeto el lugar de la letra en un numero
        LetraColumnaI = Asc(LetraColumna) - 64

        HojaDatos = Libro.Worksheets("Datos")
        Resultado = HojaDatos.Range(CType(Num, Integer), LetraColumnaI).Value


        If Not IsNumeric(Resultado) Then
            Resultado = CType(Resultado, String)
        End If
        ' Every copy of the reference text is replaced, so repeated references are filled in one
        ' pass.
        Formula = Formula.Replace(Formula.Substring(Pos, 9 + LargoNum), Resultado)

        ' Recursion ends once the text holds no "'Datos"; a value that itself contains one is
        ' expanded too.
        Return ResolveDatos(Libro, Formula)


    End Function
#End Region

End Class
