Option Explicit On
#Disable Warning BC42105 ' Function sin valor de retorno no se puede convertir en delegado "Function AsyncCallback(ar As IAsyncResult) As Boolean".
#Disable Warning BC42105 ' Function sin valor de retorno no se puede convertir en delegado "Function AsyncCallback(ar As IAsyncResult) As Boolean".

Module VariosIdx

    Public TestCount, MaxLocks, MaxSuccess As Integer
    Public Function CleanCondition(TemStr As String) As Byte()
        Dim TemStr2 As String = Trim(TemStr)
        TemStr2 = Replace(TemStr2, "*", "")
        If TemStr2.StartsWith("?") Then TemStr2 = TemStr2.Substring(1)
        If TemStr2.EndsWith("?") Then TemStr2 = TemStr2.Substring(0, TemStr2.Length - 1)
        If TemStr2 = "" Then TemStr2 = " "
        Return System.Text.Encoding.Default.GetBytes(TemStr2)
    End Function

    Public Function CleanCondition2(TemStr As String) As String
        Dim TemStr2 As String = Trim(TemStr)
        If TemStr2.StartsWith("?") Or TemStr2.StartsWith("*") Then Return " "
        TemStr2 = Replace(TemStr2, "*", "")
        TemStr2 = Replace(TemStr2, "?", "")
        If TemStr2 = "" Then TemStr2 = " "
        Return TemStr2
    End Function

    Public Function GetCondition(ByRef Cond As String) As Integer
        'Verificar si e el últio filtro
        If Microsoft.VisualBasic.Right(Trim(Cond), 3) = "AND" Then GetCondition = 1 Else If Microsoft.VisualBasic.Right(Trim(Cond), 2) = "OR" Then GetCondition = 0 Else Err.Raise(50230, , "Error en filtro: " & Cond)
    End Function
    Public Function CleanApostrofes(ByRef StrVal As String) As String
        If Microsoft.VisualBasic.Left(StrVal, 1) = "'" Then StrVal = Mid(StrVal, 2)
        If Microsoft.VisualBasic.Right(StrVal, 1) = "'" Then StrVal = Microsoft.VisualBasic.Left(StrVal, Len(StrVal) - 1)
        Return Trim(StrVal)
    End Function

    Public Function FirstPos(ByRef StrVal As String, ByRef Str1 As String, ByRef Str2 As String) As Integer
        FirstPos = IIf(InStr(StrVal, Str1) > InStr(StrVal, Str2), InStr(StrVal, Str2), InStr(StrVal, Str1))
    End Function
    Public Sub Swap(ByRef Var1 As Integer, ByRef Var2 As Integer)
        Dim TempVar As Integer : TempVar = Var1 : Var1 = Var2 : Var2 = TempVar
    End Sub
    Public Function UpOne(StrVal As String) As String
        'toma la última letra y le agrega uno. Esto se usa cuando se necesita mover al siguiente comando
        Mid(StrVal, Len(StrVal), 1) = Chr(Asc(Mid(StrVal, Len(StrVal), 1)) + 1)
        UpOne = StrVal
    End Function
    Public Function cCSng(Valor As String) As Single
        If Valor = "" Then cCSng = 0 : Exit Function
        If Not IsNumeric(Valor) OrElse Double.IsNaN(CDbl(Valor)) Then cCSng = 0 : Exit Function
        If Valor.IndexOf("E") > -1 Then Return Math.Round(CDbl(Valor), 10)

        If InStr(Valor, ".") Then Mid(Valor, InStr(Valor, "."), 1) = DecimalSep()
        Try
            cCSng = Valor
        Catch ex As Exception
            cCSng = 0
        End Try

    End Function
    Public Function cCDbl(Valor As String) As Double
        If Valor = "" Then cCDbl = 0 : Exit Function
        If Valor.IndexOf("E") > -1 Then
            Valor = Math.Round(CDbl(Valor), 10)
        End If
        Dim y As Integer = InStr(Valor, ".")
        Dim z As Integer = InStr(Valor, DecimalSep())

        If z = y Then GoTo CambiarSep

        If y > 0 Then
            If z > 0 Then 'Hay puntos y versas, entonces, el decimalsep debe ser el mayor
                If z > y Then 'Hay puntos y el puntode decimales son mas
                    Valor = Valor.Replace(".", "")
                Else
                    Valor = Valor.Replace(DecimalSep, "")
                    Valor = Valor.Replace(".", DecimalSep)
                End If
            Else 'Aqui el vactor debe tener un punto de decimales
                Valor = Valor.Replace(".", DecimalSep)
            End If
        End If
        'Revisar mil y punto, punto y versa
CambiarSep:
        Try
            If Double.IsNaN(Valor) Then cCDbl = 0 : Exit Function
            cCDbl = Valor
        Catch ex As Exception
            cCDbl = 0
        End Try

    End Function
    Public Function DecimalSep() As String
        Return Mid(1.1, 2, 1)
    End Function
    Public Function TableDir() As String
        TableDir = "Tablas\"
    End Function
End Module
