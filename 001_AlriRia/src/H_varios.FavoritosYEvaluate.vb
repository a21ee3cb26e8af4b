' Keeps a favourites file of Favorito entries and turns spreadsheet-style formula text into
' rounded numeric strings. Favourites are added from a tab-separated record and removed by
' tooltip. On removal the whole list is rewritten as XML under a Favoritos root. Evaluate
' collapses sign pairs and resolves parenthesised groups through recursive calls. It then repeats
' regex passes whose match handlers (DoPower, DoMulDiv, DoAddSub, DoFunc1 and the rest) each
' replace one operation with its numeric text, until a single number remains. ResolveStringIf
' picks one branch of a semicolon-separated conditional.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web
Imports System.Drawing

Imports System.Web.Services
Imports System.Security.Cryptography

Imports System.Data.SqlClient

Imports System.Data.OleDb

Imports System.Text.Json
Imports infragistics.excel
Imports System.Collections.Generic

Partial Friend Class H_varios

    ''' <summary>
    ''' Expects at least six tab-separated fields in the order command, file, misc, IP, image,
    ''' tooltip. Extra fields are ignored, and fewer make the array indexing throw. Empty input
    ''' returns "" without touching the file.
    ''' </summary>
    Public Function PutFavorito(ByVal Favorito As String, ByVal ArchivoFavoritos As String) As String
        If Favorito = "" Then
            Return ""
        Else
            Dim dato() As String
            dato = Favorito.Split(vbTab)
            Dim fav As New Favorito
            fav.COMANDO = dato(0)
            fav.ARCHIVO = dato(1)
            fav.VARIOS = dato(2)
            fav.IP = dato(3)
            fav.IMAGE = dato(4)
            fav.TOOLTIP = dato(5)
            ' Hands the assembled object to the overload that takes a Favorito and passes its
            ' return value back unchanged.
            Return PutFavorito(fav, ArchivoFavoritos)
        End If
    End Function

    ''' <summary>
    ''' Removes only the first entry whose TOOLTIP equals the given text and then rewrites the whole
    ''' list. If the file does not exist, an empty list is written, which creates it. Always returns
    ''' "".
    ''' </summary>
    Public Function EliminarFavorito(ByVal favorito As String, ByVal ArchivoFavoritos As String) As String

        '2009/06/18 cargo favoritos
        Dim lista As New List(Of AlriRia.Favorito)
        If File.Exists(ArchivoFavoritos) = True Then
            lista = GetFavoritos(ArchivoFavoritos)
        End If
        For Each fav As Favorito In lista
            If fav.TOOLTIP = favorito Then
                lista.Remove(fav)
                ' Leaving the loop straight after Remove is required, because continuing a For
                ' Each over a List that was just modified throws InvalidOperationException.
                Exit For
            End If
        Next

        Dim x = New XmlSerializer(GetType(List(Of AlriRia.Favorito)), New XmlRootAttribute("Favoritos"))
        ' Opening in Output mode and closing at once truncates the file to zero length. File.Open
        ' with OpenOrCreate does not truncate, so without this a shorter new XML document would
        ' leave bytes of the old one after it.
        Dim f1 As Integer = FreeFile()
        FileOpen(f1, ArchivoFavoritos, OpenMode.Output)
        FileClose(f1)
        Using writer As FileStream = File.Open(ArchivoFavoritos, FileMode.OpenOrCreate, FileAccess.Write)
            x.Serialize(writer, lista)
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Matches on the text before the first colon, compared against the inner text of each entry's
    ''' first child element. Any failure, including input with no colon, comes back as a string
    ''' starting with "ERROR:" instead of being thrown.
    ''' </summary>
    Public Function EliminarFavoritoOLD(ByVal fav As String, ByVal ArchivoFavoritos As String) As String


        Try

            Dim favorito As String 'Falta verificacion
            favorito = fav.Substring(0, fav.IndexOf(":"))
            Dim doc As New XmlDocument()

            doc.Load(ArchivoFavoritos)
            Dim root As XmlNode = doc.SelectSingleNode("Favoritos")

            For Each node As XmlNode In root
                If node.FirstChild.InnerText = favorito Then
                    root.RemoveChild(node)
                End If
            Next

            doc.Save(ArchivoFavoritos)

        Catch ex2 As Exception
            Return ("ERROR:" & ex2.ToString)
        End Try
        Return ""

    End Function

    Public Structure Arreglo_Planc
        Dim PlanCuenta As String
        Dim PlanNivel As String
        Dim FechaAnalitica As String
        Dim PlanAnalitica As String

    End Structure

    Public Structure Arreglo_Extra
        Dim Enlace As String
        Dim Asiento As String
        Dim Cuenta As String
        Dim Fecha As String
        Dim Importe As String
    End Structure

    Public Structure Arreglo_Analitica
        Dim CtaContable As String
        Dim CtaAnalitica As String
        Dim FechaAnalitica As String
        Dim Analitica As String
        Dim ValorIntroducido As String
        Dim TipoDebeHaber As String
        Dim AnaliDescripcion As String


    End Structure

    ''' <summary>
    ''' Orders Arreglo_Analitica values by CtaAnalitica using VB string comparison, so "10" sorts
    ''' before "9". Other fields are ignored, and equal accounts compare as 0.
    ''' </summary>
    Public Class OrdenarAnalitica
        Implements IComparer

        Public Function Compare(ByVal o1 As Object, ByVal o2 As Object) As Integer Implements IComparer.Compare
            Dim item1, item2 As Arreglo_Analitica
            Try
                item1 = DirectCast(o1, Arreglo_Analitica)
                item2 = DirectCast(o2, Arreglo_Analitica)
            Catch ex As Exception
                Throw ex
            End Try

            If item1.CtaAnalitica < item2.CtaAnalitica Then
                Return -1
            ElseIf item1.CtaAnalitica > item2.CtaAnalitica Then
                Return 1
            Else
                Return 0
            End If

        End Function
    End Class

    Public Class RowsCols
        Public Rows() As Integer
        Public Cols() As Integer
    End Class

    ''' <summary>
    ''' Origin is True for a top-level call, which returns a lone non-numeric operand as the formula
    ''' "=A". HasParens marks a call made for the inside of a parenthesised group, so such an
    ''' operand comes back as "(A)". Numeric results go through Main1.RoundD with Decimales.
    ''' </summary>
    Public Function Evaluate(ByVal expr As String, ByVal Decimales As Integer, Optional ByVal HasParens As Boolean = False, Optional ByVal Origin As Boolean = True) As String

        If expr = "" Then
            Return ""
        End If
        ' SUBTOTAL formulas are returned untouched, equals sign included.
        If expr.StartsWith("=SUBTOTAL") Then
            Return expr
        End If
        If expr.Length = 0 Then
            If HasParens Then Return "()" Else Return ""
        End If
        ' Strip out any blanks (they're meaningless in this context)
        expr = Replace(expr, " ", "")
        ' Sign pairs are collapsed first so later patterns see at most one sign between operands.
        ' "=" is stripped so "=2+3" evaluates as "2+3".
        expr = Replace(expr, "--", "+")
        expr = Replace(expr, "+-", "-")
        expr = Replace(expr, "-+", "-")
        expr = Replace(expr, "=", "")


        Dim firstPos As Integer = 0, lastPos As Integer = 0
        ' First, handle any parens.
        Do While expr.IndexOf("(") > -1
            firstPos = expr.IndexOf("(")
            ' The slicing below treats lastPos as the index just past the matching ")": str is the
            ' whole group, and the recursive call gets only its contents. A result of 0 aborts
            ' with SyntaxErrorException.
            lastPos = ClosingParens(expr, 1)
            If lastPos = 0 Then Throw New SyntaxErrorException()
            Dim str As String = expr.Substring(firstPos, lastPos - firstPos)
            Dim Valor As String = Evaluate(expr.Substring(firstPos + 1, lastPos - (firstPos + 2)), Decimales, True, False)
            ' Replace substitutes every identical copy of the group at once, so "(1+1)*(1+1)" has
            ' both groups replaced by their value in one step.
            expr = expr.Replace(str, Valor)
            ' lastPos now ends the group's value in the new text.
            lastPos = firstPos + Valor.Length
            ' A "(" still at the same position means the group was not reduced, for example a
            ' non-numeric operand returned as "(A)". Looping again would never end.
            If firstPos = expr.IndexOf("(") Then Exit Do
        Loop

        ' The text after the last closing parenthesis is evaluated on its own when it starts with
        ' "+" or "-", and keeps its sign. A tail that evaluates to "0" is removed rather than
        ' substituted.
        If lastPos > 0 And lastPos < expr.Length AndAlso "+-".Contains(expr(lastPos)) Then
            Dim str As String = expr.Substring(lastPos)
            Dim res As String = Evaluate(str, Decimales, False, False)
            If res = "0" Then
                res = ""
            ElseIf Not res.StartsWith("-") Then
                res = "+" & res
            End If

            expr = expr.Substring(0, lastPos) & res
        End If


        ' Then evaluate the expression recursively
        Dim result As String
        ' A single non-numeric character, such as a cell letter, cannot be computed and is passed
        ' back as text in the form HasParens and Origin select.
        Dim nada As Boolean = False
        If expr.Length = 1 Then
            If Not IsNumeric(expr.Substring(0, 1)) Then
                nada = True
            End If
        End If
        If nada Then
            If HasParens Then
                result = "(" & expr & ")"
            Else
                If Origin Then
                    result = "=" & expr
                Else
                    result = expr
                End If
            End If

        Else



            ' fix truncated numbers  '3/4/18


            If expr.Contains("*-") Then
                ' Runs only when "*-" appears at least twice. Each "*-" is hidden behind the
                ' placeholder X, so splitting on "-" or "+" does not cut a negative factor off its
                ' product. Each piece is evaluated with "*-" restored, and the joined results are
                ' evaluated again.
                If expr.IndexOf("*-") <> expr.LastIndexOf("*-") Then
                    expr = expr.Replace("*-", "X")
                    If expr.Substring(1).Contains("-") Then
                        Dim arr() As String
                        arr = expr.Split("-")
                        If arr(0) = "" Then
                            arr(1) = "-" & arr(1)
                        End If
                        For i As Integer = 0 To arr.GetUpperBound(0)
                            arr(i) = Evaluate(arr(i).Replace("X", "*-"), Decimales, False, True)
                        Next
                        expr = Evaluate(Join(arr, "-"), Decimales, False, True)
                    End If
                    If expr.Contains("+") Then
                        expr = expr.Replace("*-", "X")
                        Dim arr() As String
                        arr = expr.Split("+")
                        For i As Integer = 0 To arr.GetUpperBound(0)
                            arr(i) = Evaluate(arr(i).Replace("X", "*-"), Decimales, False, True)
                        Next
                        expr = Evaluate(Join(arr, "+"), Decimales, False, True)
                    End If

                End If
            End If
            ' Numbers are matched with a comma as decimal separator and an optional leading minus,
            ' so periods are turned into commas first.
            Dim strNum As String = "(\-?\d+\,?\d*)"
            If expr.Contains(".") Then
                expr = expr.Replace(".", ",")
            End If


            ' Each operator pattern captures its operands in groups 1 and 3 (functions use group
            ' 2) for a Do* handler, which returns the computed value as replacement text.
            Dim percentString As String = "([a-zA-Z]?\-?\d+%)"
            Dim percentExpr As New Regex(percentString)

            Dim factorialStr As String = strNum & "\s*(!)\s*"
            Dim factorialExp As New Regex(factorialStr)
            Dim powerStr As String = strNum & "\s*(\^)\s*" & strNum
            Dim powerExp As New Regex(powerStr)

            Dim addsubStr As String = strNum & "\s*([-+])\s*" & strNum
            Dim addsubExp As New Regex(addsubStr)
            Dim muldivStr As String = strNum & "\s*([*/])\s*" & strNum
            Dim muldivExp As New Regex(muldivStr)

            ' functions here.
            Dim funcStr As String = "(Exp|log|ln|sqr|sqrt|sin|cos|tan|asin|acos|atan)\(\s*" & strNum & "\s*\)"
            Dim funcExp As New Regex(funcStr, RegexOptions.IgnoreCase)
            Dim funcStr2 As String = "(atan2)\(\s*" & strNum & "\s*\s*" & strNum & "\s*\)"
            Dim funcExp2 As New Regex(funcStr2, RegexOptions.IgnoreCase)
            ' PRExp drops a "+" directly after an operator, so "*+3" becomes "*3". MMExp turns a
            ' double minus into "+".
            Dim PRStr As String = "([-+/*^])\s*\+"
            Dim PRExp As New Regex(PRStr)
            Dim MMStr As String = "\-\s*\-"
            Dim MMExp As New Regex(MMStr)
            ' Unwraps a parenthesised lone number not preceded by a letter or digit, so "(-2)"
            ' becomes "-2" while "sin(30)" is left for funcExp.
            Dim campoStr As String = "(?<![A-Za-z0-9])\(\s*([-+]?\d+,?\d*)\s*\)"


            Dim campoExp As New Regex(campoStr)
            ' Matches when the whole expression is one signed number, which is the main loop's
            ' exit condition.
            Dim CampoStr2 As String = "^\s*[-+]?\d+\,?\d*\s*$"

            Dim campoExp2 As New Regex(CampoStr2)
            Dim campoStr3 As String = "^Num & ^\s*(E)[-+]\s*$"
            Dim campoExp3 As New Regex(campoStr3)

            ' Standalone e and pi, not part of a longer word, are replaced with their numeric
            ' values before the main loop.
            Dim campoStr1 As String = "\s*(?<![A-Za-z])(e|pi)(?![A-Za-z])\s*"
            Dim campoExp1 As New Regex(campoStr1)

            expr = campoExp1.Replace(expr, AddressOf DoConstants)
            ' From this point on, no more literal "+" signs.
            Do While Not campoExp2.IsMatch(expr)
                Dim avant As String = expr

                Do While percentExpr.IsMatch(expr)
                    expr = percentExpr.Replace(expr, AddressOf DoPercentage)
                Loop


                Do While powerExp.IsMatch(expr)
                    expr = powerExp.Replace(expr, AddressOf DoPower)
                Loop

                Do While factorialExp.IsMatch(expr)
                    expr = factorialExp.Replace(expr, AddressOf DoFactorial)
                Loop

                Do While funcExp.IsMatch(expr)
                    expr = funcExp.Replace(expr, AddressOf DoFunc1)
                Loop

                Do While funcExp2.IsMatch(expr)
                    expr = funcExp2.Replace(expr, AddressOf DoFunc2)
                Loop

                Do While muldivExp.IsMatch(expr)
                    expr = muldivExp.Replace(expr, AddressOf DoMulDiv)
                Loop

                expr = PRExp.Replace(expr, "$1")
                expr = MMExp.Replace(expr, "+")


                ' Now add 'em or take 'em away.
                Do While addsubExp.IsMatch(expr)
                    expr = addsubExp.Replace(expr, AddressOf DoAddSub)
                    expr = expr.Replace("++", "+")
                    expr = expr.Replace("+-", "-")
                Loop
                ' Throw out unnecessary parentheses.
                expr = campoExp.Replace(expr, "$1")

                ' A pass that changed nothing means no pattern can progress. Only text starting
                ' with "+" is converted and returned. Anything else raises SyntaxErrorException
                ' instead of looping forever.
                If expr = avant Then


                    ' like -5, or something
                    If expr.StartsWith("+") Then
                        expr = expr.Substring(1)
                        Return CStr(Main1.RoundD(CDbl(expr), Decimales))
                    Else
                        ' something's bad, so...
                        Throw New SyntaxErrorException()
                    End If

                End If


                ' Si la notacion incluye dos exponentes
                If expr.IndexOf("E") > 0 Then

                    ' Double.ToString can produce exponent notation such as "1E+20", which the
                    ' number patterns never match in full. When the E is followed by a sign, the
                    ' text is converted directly.
                    If expr.Chars(expr.IndexOf("E") + 1).Equals("+"c) Or expr.Chars(expr.IndexOf("E") + 1).Equals("-"c) Then

                        Return CStr(Main1.RoundD(CDbl(expr), Decimales))
                    End If

                End If


            Loop
            ' Reached only once expr is a single number, which is converted and rounded.
            result = CStr(Main1.RoundD(CDbl(expr), Decimales))
        End If

        Return result

    End Function


    ''' <summary>
    ''' Handler for campoExp1, where group 1 is e or pi in any case. Any other text is replaced by
    ''' an empty string.
    ''' </summary>
    Public Function DoConstants(ByVal m As Match) As String

        Select Case m.Groups(1).Value.ToUpper
            Case "PI"
                Return Math.PI.ToString
            Case "E"
                Return Math.E.ToString
            Case Else
                Return ""
        End Select

    End Function


    Public Function DoPower(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(1).Value)
        Dim secondNum As Double = CDbl(m.Groups(3).Value)
        Return Math.Pow(firstNum, secondNum).ToString
    End Function

    Public Function DoMulDiv(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(1).Value)
        Dim secondNum As Double = CDbl(m.Groups(3).Value)
        Dim op As String = m.Groups(2).Value
        Select Case op
            Case "/"
                ' Division by zero follows Double rules and yields infinity or NaN text instead of
                ' throwing.
                Return (firstNum / secondNum).ToString
            Case "*"
                Return (firstNum * secondNum).ToString
            Case Else
                Return ""
        End Select
    End Function

    Public Function DoAddSub(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(1).Value)
        Dim secondNum As Double = CDbl(m.Groups(3).Value)
        Dim result As Double = 0
        Dim op As String = m.Groups(2).Value
        Select Case op
            Case "+"
                result = firstNum + secondNum
            Case "-"
                result = firstNum - secondNum
            Case Else
                Return ""
        End Select
        ' A non-negative result gets an explicit "+", so 5+3 becomes "+8" and still reads as a
        ' signed term next to the text before it. Negative results carry their own minus.
        If result < 0 Then
            Return result.ToString
        Else
            Return "+" & result.ToString
        End If

    End Function

    ''' <summary>
    ''' Handler for funcExp. Group 1 is the function name, matched case-insensitively, and group 2
    ''' its single numeric argument.
    ''' </summary>
    Public Function DoFunc1(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(2).Value)
        Select Case m.Groups(1).Value.ToUpper
            Case "EXP"
                Return Math.Exp(firstNum).ToString
            Case "LN"
                Return Math.Log(firstNum).ToString
            Case "LOG"
                Return Math.Log10(firstNum).ToString
            Case "ABS"
                Return Math.Abs(firstNum).ToString
            Case "SQR", "SQRT"
                Return Math.Sqrt(firstNum).ToString
            Case "SIN"
                ' Trigonometric arguments are taken in degrees: sin(30) computes
                ' Math.Sin(π·30/180) = 0.5. The inverse functions return degrees too.
                Return Math.Sin(Math.PI * firstNum / 180).ToString
            Case "COS"
                Return Math.Cos(Math.PI * firstNum / 180).ToString
            Case "TAN"
                Return Math.Tan(Math.PI * firstNum / 180).ToString
            Case "ASIN"
                Return (Math.Asin(firstNum) * 180 / Math.PI).ToString
            Case "ACOS"
                Return (Math.Acos(firstNum) * 180 / Math.PI).ToString
            Case "ATAN"
                Return (Math.Atan(firstNum) * 180 / Math.PI).ToString
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Unlike the inverse functions in DoFunc1, Math.Atan2 here returns radians.
    ''' </summary>
    Public Function DoFunc2(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(2).Value)
        Dim secondNum As Double = CDbl(m.Groups(3).Value)
        Select Case m.Groups(1).Value.ToUpper
            Case "ATAN2"
                Return Math.Atan2(firstNum, secondNum).ToString
            Case Else
                Return ""
        End Select
    End Function

    Public Function DoFactorial(ByVal m As Match) As String
        Dim firstNum As Double = CDbl(m.Groups(1).Value)
        Return Factorial(firstNum).ToString
    End Function

    ''' <summary>
    ''' Recursive product n·(n-1)·…·1. Negative or fractional input gives NaN, 0 gives 1, and values
    ''' above 170 overflow to infinity.
    ''' </summary>
    Public Function Factorial(ByVal n As Double) As Double
        If n < 0 OrElse n <> Math.Floor(n) Then
            Return Double.NaN
        ElseIf n = 0 Then
            Return 1
        Else
            Return n * Factorial(n - 1)
        End If

    End Function

    ''' <summary>
    ''' Resolves name(condition;then;else) to the chosen branch text. Only the text between the
    ''' first "(" and the first ")" is read, so branches cannot contain ")". Fewer than three parts,
    ''' or no &gt;, &lt; or = in the condition, returns that inner text instead of the original
    ''' formula.
    ''' </summary>
    Public Function ResolveStringIf(ByVal Formula As String) As String

        Dim openpar, closepar As Integer

        openpar = Formula.IndexOf("(")

        closepar = Formula.IndexOf(")")

        If openpar = -1 Or closepar = -1 Then

            Return Formula

        Else
            Formula = Formula.Substring(openpar + 1, closepar - (openpar + 1))
            Dim formulas() As String = Formula.Split(";")

            If formulas.GetUpperBound(0) < 2 Then
                Return Formula
            End If

            Dim comparador As String
            ' The first comparison character in the condition decides. For "IF(5>3;A;B)" the
            ' condition "5>3" yields ">" at index 1, and "A" is returned.
            For i = 0 To formulas(0).Length - 1
                comparador = formulas(0).Substring(i, 1)

                Select Case comparador
                    Case ">"
                        Dim arr() As String = formulas(0).Split(">")
                        ' Operands are compared as numbers when both are numeric, otherwise
                        ' as strings.
                        If CompararOperandos(arr(0), arr(1)) > 0 Then
                            Return formulas(1)
                        Else
                            Return formulas(2)
                        End If
                    Case "<"
                        Dim arr() As String = formulas(0).Split("<")
                        ' "<" is resolved by testing arr(0) < arr(1), so equal operands give
                        ' the "else" part.
                        If CompararOperandos(arr(0), arr(1)) < 0 Then
                            Return formulas(1)
                        Else
                            Return formulas(2)
                        End If
                    Case "="
                        ' "=" compares both sides as plain text, so "1=1,0" takes the else part.
                        Dim arr() As String = formulas(0).Split("=")
                        If arr(0) = arr(1) Then
                            Return formulas(1)
                        Else
                            Return formulas(2)
                        End If

                End Select

            Next

        End If
        Return Formula

    End Function

End Class

Friend Class mFavorito

    Public Comando As String
    Public IP As String
    Public ToolTip As String ' lo que se muestra en el favoritos
    Public Numero As String ' si kieren ordenar
    Public Imagen As String ' no uso imagen
    Public Archivo As String
    Public Varios As String

End Class

''' <summary>
''' PrimeraFecha starts at the current time and UltimaFecha twenty years earlier, so the initial
''' date range is inverted until values are assigned.
''' </summary>
Friend Class Inactivo
    Public SI As Boolean = True
    Public Debe As Double = 0
    Public Haber As Double = 0
    Public PrimeraFecha As Date = Now
    Public UltimaFecha As Date = Now.AddYears(-20)
    Public ConMovimientos As Boolean = False
    Public EmpresasExaminadas As String = ""

End Class
