''' <summary>
''' Helpers for cleaning filter text, reading a trailing AND or OR, locating substrings and parsing
''' numbers whatever the decimal separator. The functions are independent, except that cCSng and
''' cCDbl use DecimalSep to match the current culture.
''' </summary>
Module VariosIdx


    ''' <summary>
    ''' Trims the text and removes every * and ?. An empty result becomes one space, so "**" gives "
    ''' ".
    ''' </summary>
    Public Function CleanCondition(ByVal TemStr As String) As String
        CleanCondition = Trim(TemStr)
        CleanCondition = Replace(CleanCondition, "*", "")
        CleanCondition = Replace(CleanCondition, "?", "")
        If CleanCondition = "" Then CleanCondition = " "
    End Function

    ''' <summary>
    ''' A leading wildcard discards the whole condition, so "*ab" gives " " while "ab*" gives "ab".
    ''' </summary>
    Public Function CleanCondition2(ByVal TemStr As String) As String
        CleanCondition2 = Trim(TemStr)
        If CleanCondition2.StartsWith("?") Or CleanCondition2.StartsWith("*") Then
            Return " "
        End If
        CleanCondition2 = Replace(CleanCondition2, "*", "")
        CleanCondition2 = Replace(CleanCondition2, "?", "")
        If CleanCondition2 = "" Then CleanCondition2 = " "
    End Function

    ''' <summary>
    ''' The check is case-sensitive and AND is tested first. Any text ending in OR, such as "XOR",
    ''' returns 0, and anything else raises error 50230.
    ''' </summary>
    Public Function GetCondition(ByRef Cond As String) As Integer
        If Right(Trim(Cond), 3) = "AND" Then
            GetCondition = 1
        ElseIf Right(Trim(Cond), 2) = "OR" Then
            GetCondition = 0
        Else
            Err.Raise(50230, , "Error en filtro: " & Cond)
        End If
    End Function

    ''' <summary>
    ''' Because StrVal is ByRef, the caller's string loses one quote at each end but keeps its
    ''' spaces: "' ab '" leaves " ab " there and returns "ab".
    ''' </summary>
    Public Function CleanApostrofes(ByRef StrVal As String) As String
        If Left(StrVal, 1) = "'" Then StrVal = Mid(StrVal, 2)
        If Right(StrVal, 1) = "'" Then StrVal = Left(StrVal, Len(StrVal) - 1)
        CleanApostrofes = Trim(StrVal)
    End Function

    Public Function FirstPos(ByRef StrVal As String, ByRef Str1 As String, ByRef Str2 As String) As Integer
        ' Gives the 1-based position of whichever of Str1 or Str2 comes first, or 0 if neither is
        ' found. For example, "x OR y AND" with "AND" and "OR" gives 3.
        FirstPos = CInt(IIf(InStr(StrVal, Str1) = 0 OrElse (InStr(StrVal, Str2) > 0 And InStr(StrVal, Str1) > InStr(StrVal, Str2)), InStr(StrVal, Str2), InStr(StrVal, Str1)))
    End Function

    Public Sub Swap(ByRef Var1 As Integer, ByRef Var2 As Integer)
        Dim Temp As Integer
        Temp = Var1
        Var1 = Var2
        Var2 = Temp
    End Sub

    Public Function UpOne(ByVal StrVal As String) As String
        ' Raises the code of the last character by one, so "abc" becomes "abd".
        Mid(StrVal, Len(StrVal)) = CStr(Chr(Asc(Mid(StrVal, Len(StrVal), 1)) + 1))
        UpOne = StrVal
    End Function

    Public Function cCSng(ByVal Valor As String) As Single
        ' Convierte al punto decimal (norteamericano) en caso de encontrar comas
        ' en el Valor entrado.
        If Valor = "" Then
            cCSng = 0
            Exit Function
        End If

        If Not IsNumeric(Valor) OrElse Double.IsNaN(CDbl(Valor)) Then
            cCSng = 0
            Exit Function
        End If

        ' An exponent with an uppercase E is converted directly and skips the separator swap.
        If Valor.IndexOf("E") > -1 Then
            cCSng = Math.Round(CDbl(Valor), 10)
            Exit Function
        End If

        Dim Pc As Integer

        Pc = InStr(Valor, ".")

        ' Only the first "." is swapped for the culture's separator, so in a comma culture "1.5"
        ' becomes "1,5" and parses as 1.5.
        If Pc Then Mid(Valor, InStr(Valor, "."), 1) = DecimalSep()

        Try
            cCSng = CSng(Valor)
        Catch ex As Exception
            cCSng = 0
        End Try

    End Function

    Public Function cCDbl(ByVal Valor As String) As Double
        ' Convierte al punto decimal (norteamericano) en caso de encontrar comas
        ' en el Valor entrado.
        Dim Pc As Integer

        If Valor = "" Then
            cCDbl = 0
            Exit Function
        End If

        If Valor.IndexOf("E") > -1 Then
            Valor = CStr(Math.Round(CDbl(Valor), 10))
        End If

        Pc = InStr(Valor, ".")
        Dim Pcm As Integer

        Pcm = InStr(Valor, DecimalSep())

        ' When both marks appear, the later one is the decimal and the other is removed. In a
        ' comma culture, "1.234,5" and "1,234.5" both become "1234,5".
        If Pcm <> Pc Then
            If Pc > 0 Then
                If Pcm > 0 Then
                    If Pcm > Pc Then
                        Valor = Valor.Replace(".", "")
                    Else
                        Valor = Valor.Replace(DecimalSep(), "")
                        Valor = Valor.Replace(".", DecimalSep())
                    End If
                Else
                    Valor = Valor.Replace(".", DecimalSep())
                End If
            End If
        End If

        Try
            ' The string is converted implicitly, and a failed conversion is caught and returns 0.
            If Double.IsNaN(Valor) Then
                cCDbl = 0
                Exit Function
            End If
            cCDbl = CDbl(Valor)
        Catch ex As Exception
            cCDbl = 0
        End Try

    End Function

    Public Function DecimalSep() As String
        ' Devuelve el decimal separado que toca.
        DecimalSep = Mid(CStr(1.1), 2, 1)
    End Function

    ''' <summary>
    ''' The path is relative, so it resolves against the process working directory.
    ''' </summary>
    Public Function TableDir() As String
        Return "Tablas\"
    End Function


End Module
