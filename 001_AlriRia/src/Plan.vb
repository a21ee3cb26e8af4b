''' <summary>
''' Validates an account code and, only if it is all digits, adds a record with code, title and
''' level to the given file, returning a message that starts with "ERROR:" or "OK".
''' </summary>
Module Plan

    Public Function CrearCuenta(ByVal Plan As NSFileControl4.NSFile, ByVal Cuenta As String, ByVal Titulo As String, ByVal Nivel As String) As String
        Dim CT As Integer
        Dim Cteño As Boolean = False

        ' Trailing blanks of a fixed-width field are dropped; an empty code is rejected here.
        Cuenta = RTrim(Cuenta)
        If Len(Cuenta) = 0 Then Cteño = True
        For CT = 1 To Len(Cuenta)
            ' Each character must have code 48 to 57 (digits 0 to 9), so "10A" is rejected at 'A'
            ' (65), as are dots or inner spaces.
            Select Case Asc(Mid(Cuenta, CT, 1))
                Case 48 To 57
                Case Else
                    Cteño = True
            End Select
        Next

        If Cteño = True Then
            CrearCuenta = "ERROR:Cuenta " & Cuenta & " no es una cuenta válida"
            Exit Function
        End If

        Plan.AddNew()
        Plan.KField(1, 0) = Cuenta
        Plan.KField(2, 0) = Titulo
        Plan.KField(3, 0) = Nivel
        Plan.Update()

        CrearCuenta = "OK Cuenta " & Cuenta & " creada con éxito"
    End Function


End Module
