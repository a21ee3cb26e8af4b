' Maps operation keys to two-character type codes and reads account, customer and retention data
' from NSFile tables. TipoOperacionRecibidas picks a code from the trimmed key and, for some keys,
' calls CuentaEnLista to see whether the customer account is in the cash-sale list.
' GetDatosCuentaPlan and GetDatoRetenciones open their own table and close it in Finally.
' CompruebaEnDatosGLOBALES only filters a table the caller passes in, so the caller must open it
' beforehand and close it afterwards. Each routine catches its own exceptions and falls back to
' blank or default results instead of raising.
Imports CNConsultaWebDll.Consultas

Imports NSFileControl4

Imports System.Web.UI


Imports System.Data.SqlClient
Imports System.Math
Imports AlriRia.Constantes
Imports Newtonsoft.Json.Linq
Imports CNConsultaWebDll.Diario
Imports System.Web.UI.WebControls

Imports NSOpenItems

Imports Infragistics.Excel
Imports System.Web

Partial Module LgVarios


    ''' <summary>
    ''' Select Case compares exact, case-sensitive strings after Trim, so a lower-case "a" falls to
    ''' Case Else and yields "F1". For D, K, KS and S1 to S4, the code switches to "R5" when the
    ''' account is found in the cash-sale list.
    ''' </summary>
    Public Function TipoOperacionRecibidas(ClaveOperacion As String, CuentasClientesContado As String, cuentacliente As String) As String
        Try
            Dim ElResul As String = ""
            Select Case Trim(ClaveOperacion)
                Case "", " ", "0"
                    ElResul = "F1"
                Case "A"
                    ElResul = "F4"
                Case "B"
                    ElResul = "F4"
                Case "C"
                    ElResul = "F4"
                Case "D1"
                    ElResul = "R1"
                Case "D2"
                    ElResul = "R2"
                Case "D3"
                    ElResul = "R3"
                Case "D4"
                    ElResul = "R4"
                Case "D5"
                    ElResul = "R5"
                ' This branch is reached only when the trimmed key is exactly "D". Mid from
                ' position 2 then gives "", so ElResul becomes "R", and the length-1 check turns
                ' it into "R4".
                Case "D"
                    ElResul = "R" & Mid(Trim(ClaveOperacion), 2)
                    If Len(Trim(ElResul)) = 1 Then ElResul = "R4"
                    ' The account only counts as cash-sale when it appears in the list as a whole
                    ' account, not inside a longer one. An empty cuentacliente never matches.
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "E"
                    ElResul = "F1"
                Case "ED", "RD"
                    ElResul = "F5"
                Case "EM"
                    ElResul = "F1"
                Case "EJ"
                    ElResul = "F6"
                Case "ER"
                    ElResul = "F6"
                Case "F"
                    ElResul = "F1"
                Case "G"
                    ElResul = "F1"
                Case "H"
                    ElResul = "F1"
                Case "I"
                    ElResul = "F1"
                Case "J"
                    ElResul = "F2"
                Case "K"
                    ElResul = "R4"
                    ' K and KS behave like D: "R4" by default, or "R5" for a cash-sale account.
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "KS"
                    ElResul = "R4"
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "L"
                    ElResul = "F1"
                Case "LP"
                    ElResul = "F1"
                Case "M"
                    ElResul = "F1"
                Case "N"
                    ElResul = "F1"
                Case "ND"
                    ElResul = "F1"
                Case "O"
                    ElResul = "F3"
                Case "OT"
                    ElResul = "F1"
                Case "P"
                    ElResul = "F1"
                Case "Q"
                    ElResul = "F1"
                Case "R"
                    ElResul = "F1"
                Case "RG"
                    ElResul = "F1"
                Case "S"
                    ElResul = "F1"
                Case "S1"
                    ElResul = "R1"
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "S2"
                    ElResul = "R2"
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "S3"
                    ElResul = "R3"
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                Case "S4"
                    ElResul = "R4"
                    If CuentaEnLista(CuentasClientesContado, cuentacliente) Then ElResul = "R5"
                ' S5 gives "R5" without looking at the account list, unlike S1 to S4.
                Case "S5"
                    ElResul = "R5"
                Case "T"
                    ElResul = "F1"
                Case "U"
                    ElResul = "F1"
                Case "V"
                    ElResul = "F1"
                Case "W"
                    ElResul = "F1"
                ' Only X0 to X8 are listed here. Any other X key reaches Case Else, which also
                ' yields "F1".
                Case "X0", "X1", "X2", "X3", "X4", "X5", "X6", "X7", "X8"
                    ElResul = "F1"
                Case "Y"
                    ElResul = "F1"
                Case "Y1"
                    ElResul = "F1"
                Case Else
                    ElResul = "F1"
            End Select
            Return ElResul
        Catch ex As Exception

            ' Any exception gives the same "F1" as the default branch.
            Return "F1"
        End Try

    End Function

    ''' <summary>
    ''' InStr is 1-based, and each hit counts only when no digit touches it on either side. Example:
    ''' with list "43000012;4300001" and account "4300001", the hit at 1 is rejected because the
    ''' next character is "2". The hit at 10 is accepted, because ";" comes before it and the list
    ''' ends after it. A Nothing list gives InStr 0 and so returns False.
    ''' </summary>
    Function CuentaEnLista(Lista As String, Cuenta As String) As Boolean
        Dim c As String = Trim(Cuenta)
        If c = "" Then Return False
        Dim p As Integer = InStr(1, Lista, c)
        Do While p <> 0
            Dim fin As Integer = p + Len(c)
            ' The String indexer is 0-based, so p - 2 addresses the character just before a
            ' 1-based match at p. OrElse skips the index when p = 1.
            Dim antes As Boolean = (p = 1) OrElse Not Char.IsDigit(Lista(p - 2))
            ' fin - 1 is the 0-based index of the character just after the match. When fin passes
            ' the end, OrElse stops the index from going out of range.
            Dim despues As Boolean = (fin > Len(Lista)) OrElse Not Char.IsDigit(Lista(fin - 1))
            If antes AndAlso despues Then Return True
            ' The search restarts one position later, so overlapping occurrences are also tested.
            p = InStr(p + 1, Lista, c)
        Loop
        Return False
    End Function

    ''' <summary>
    ''' A value of empresacn that already contains a backslash is used as the whole path; otherwise
    ''' DatosDir is prefixed. When the Planc account is found, its fields fill the ByRef outputs.
    ''' When it is missing, or when the open or read throws, every output is blanked or set to 0.
    ''' </summary>
    Public Sub GetDatosCuentaPlan(ByVal cuenta As String,
                                  ByRef elnif As String,
                                  ByRef Elnombre As String, DatosDir As String, empresacn As String, Optional ByRef CRITERIOCAJA As Integer = 0, Optional ByRef marcadoanalitica As Integer = 0, Optional ByRef Escontado As Integer = 0)
        Dim midbreader As New NSFileControl4.NSFile
        Dim Vcanal As String = ""

        If InStr(empresacn, "\") <> 0 Then
            Vcanal = empresacn
        Else
            Vcanal = DatosDir & empresacn
        End If
        Try
            Call AlriRia.MainMenu.SharedSubs.OpenTable(midbreader, Vcanal, "Planc", DatosDir)

            midbreader.Index = 14
            midbreader.Filter("cuenta =" & Trim(cuenta), , , , )
            midbreader.MoveFirst()
            If midbreader.RecordCount > 0 Then
                elnif = Trim(midbreader.KField(14))
                Elnombre = Trim(midbreader.KField(2))
                ' NUL characters are removed before the blank test, so a field holding only Chr(0)
                ' counts as empty. The same test sets the flag to 0 or 1 for fields 26, 6 and 28.
                If Trim(Replace(midbreader.KField(26), Chr(0), "")) = "" Then
                    CRITERIOCAJA = 0
                Else
                    CRITERIOCAJA = 1
                End If
                If Trim(Replace(midbreader.KField(6), Chr(0), "")) = "" Then
                    marcadoanalitica = 0
                Else
                    marcadoanalitica = 1
                End If
                If Trim(Replace(midbreader.KField(28), Chr(0), "")) = "" Then
                    Escontado = 0
                Else
                    Escontado = 1

                End If
            Else
                elnif = ""
                Elnombre = ""
                CRITERIOCAJA = 0
                marcadoanalitica = 0
                Escontado = 0
            End If
        Catch ex As Exception
            elnif = ""
            Elnombre = ""
            CRITERIOCAJA = 0
            marcadoanalitica = 0
            Escontado = 0
        Finally
            ' midbreader is created before the Try. CloseDB therefore runs on every path,
            ' including when OpenTable itself failed.
            midbreader.CloseDB()
        End Try
    End Sub


    ''' <summary>
    ''' Datgl2 must already be open, since this routine only filters it by NIF. When Globaldatadir
    ''' is empty, no lookup is made and the country and identifier type are inferred from the shape
    ''' of the NIF alone. TieneCriterioCaja is set only when a record is found.
    ''' </summary>
    Public Sub CompruebaEnDatosGLOBALES(ByVal NIF As String, ByRef Ladireccion As String, ByRef LaPoblacion As String,
                                        ByRef ElCp As String, ByRef ElPais As String, Globaldatadir As String,
                                        Datgl2 As NSFileControl4.NSFile, Optional ByRef NombreCliente As String = "", Optional ByRef ElTelefono As String = "",
                                        Optional ByRef ReferenciaCatastral As String = "", Optional ByRef SituacionInmueble As Integer = 0, Optional Cuentacontable As String = "", Optional ByRef Tipoidentif As String = "",
                                        Optional ByRef TieneCriterioCaja As Boolean = False)

        Dim campos(20) As String

        Try
            If Globaldatadir <> "" Then


                Datgl2.Filter("NIF=" & Trim(NIF), , , , )
                Datgl2.MoveFirst()
                If Datgl2.RecordCount <> 0 Then
                    ' The name combines field 27 and field 2 in upper case. If the table has at
                    ' least 82 fields and field 82 is not blank, field 82 replaces that name.
                    NombreCliente = Trim(UCase(Trim(Datgl2.KField(27)) & " " & (Trim(Datgl2.KField(2)))))
                    If Datgl2.FieldCount >= 82 Then
                        If Trim(Datgl2.KField(82)) <> "" Then
                            NombreCliente = Trim(Datgl2.KField(82))
                        End If
                    End If
                    'EN GLOBAL SE GRABAN LOS DATOS DE LA DIRECCION EN MAYUSCULAS
                    Ladireccion = UCase(Trim(Datgl2.KField(28)) & " " & Trim(Datgl2.KField(4)) & " " & Trim(Datgl2.KField(29)))
                    LaPoblacion = UCase(Trim(Datgl2.KField(6)))
                    ElCp = Trim(Datgl2.KField(5))
                    ElPais = UCase(Trim(Datgl2.KField(15)))
                    ' Country normalisation: a blank value, a numeric value of 34 or 1, or a
                    ' one-character value all become "Es-España". For example, "34" becomes
                    ' "Es-España", while "FR-FRANCIA" is kept.
                    If Trim(ElPais) = "" Then ElPais = "Es-España"
                    If Val(ElPais) = 34 Or Val(ElPais) = 1 Then
                        ElPais = "Es-España"
                    End If
                    If Len(ElPais) = 1 Then
                        ElPais = "Es-España"
                    End If
                    ElTelefono = Trim(Datgl2.KField(10))
                    Tipoidentif = Trim(Datgl2.KField(77))
                    If Val(Datgl2.KField(26)) = 1 Then
                        TieneCriterioCaja = True
                    Else
                        TieneCriterioCaja = False
                    End If
                Else

                    NombreCliente = ""
                    ElTelefono = ""
                    Ladireccion = ""
                    LaPoblacion = ""
                    ElCp = ""
                    ' When no record is found, a NIF accepted by m_ComprobarNif sets the country
                    ' to "Es" and leaves Tipoidentif unchanged. Otherwise, for NIFs of at least 4
                    ' characters, the second character decides the result. An ASCII capital letter
                    ' takes the first two characters as the country with type "02"; for example,
                    ' "FR123456" gives "FR". A lower-case letter gives type "04", and anything
                    ' else gives a blank country and "06".
                    If m_ComprobarNif(Trim(NIF)) = True Then
                        ElPais = "Es"
                    Else
                        If Not (Trim(NIF) = "" Or Len(NIF) < 4) Then
                            If Asc((Mid(NIF, 2, 1))) >= 65 And Asc((Mid(NIF, 2, 1))) <= 90 Then
                                ElPais = Mid(NIF, 1, 2)
                                Tipoidentif = "02"
                            Else
                                If Asc((Mid(NIF, 2, 1))) >= 97 And Asc((Mid(NIF, 2, 1))) <= 122 Then
                                    ElPais = Mid(NIF, 1, 2)
                                    Tipoidentif = "04"
                                Else

                                    ElPais = ""
                                    Tipoidentif = "06"
                                End If
                            End If
                        End If
                    End If
                End If
                ' Both fields are reset whether or not the NIF was found, because this branch
                ' never reads them from the table.
                ReferenciaCatastral = ""
                SituacionInmueble = 0
            Else
                If m_ComprobarNif(Trim(NIF)) = True Then
                    ElPais = "Es"
                Else
                    ' This branch only requires a non-blank NIF, not four characters. With a
                    ' one-character NIF, Asc of the empty Mid result throws and control goes to
                    ' the Catch. Ladireccion, LaPoblacion and ElCp are not touched here, so they
                    ' keep the caller's values.
                    If Trim(NIF) <> "" Then
                        If Asc((Mid(NIF, 2, 1))) >= 65 And Asc((Mid(NIF, 2, 1))) <= 90 Then
                            ElPais = Mid(NIF, 1, 2)
                            Tipoidentif = "02"
                        Else
                            If Asc((Mid(NIF, 2, 1))) >= 97 And Asc((Mid(NIF, 2, 1))) <= 122 Then
                                ElPais = Mid(NIF, 1, 2)
                                Tipoidentif = "04"
                            Else

                                ElPais = ""
                                Tipoidentif = "06"
                            End If
                        End If
                    End If
                End If
                NombreCliente = ""
                ElTelefono = ""
                ReferenciaCatastral = ""
                SituacionInmueble = 0
            End If
        Catch ex As Exception
            ' Every output is cleared except TieneCriterioCaja, which keeps whatever it held
            ' before the failure.
            Ladireccion = ""
            LaPoblacion = ""
            ElCp = ""
            ElPais = ""
            Tipoidentif = ""
            NombreCliente = ""
            ElTelefono = ""
            ReferenciaCatastral = ""
            SituacionInmueble = 0
        End Try

    End Sub

    ''' <summary>
    ''' Opens Ret01 at datosdir &amp; empresacn, without the backslash check used in
    ''' GetDatosCuentaPlan. It returns field Campo of the first record that matches the accounting
    ''' date and entry. The result is "0" when nothing matches and "" on any exception.
    ''' </summary>
    Public Function GetDatoRetenciones(Campo As Integer,
                                       Fechacontable As String, Asientocontable As String, datosdir As String, empresacn As String, Optional Cuentacontable As String = "") As String
        Dim Midbreader10 As New NSFileControl4.NSFile


        Try

            Call AlriRia.MainMenu.SharedSubs.OpenTable(Midbreader10, datosdir & empresacn, "Ret01", datosdir)
            With Midbreader10

                ' Both values are concatenated into the filter text as given, without trimming or
                ' quoting, so the caller must pass them in the form the filter expects.
                .Filter("FECHA CONTABLE =" & Fechacontable & " and ASIENTO (DOC) CONTABLE =" & Asientocontable, , 2000000000, , )
                .MoveFirst()
                If .RecordCount <> 0 Then
                    Return .KField(Campo)
                End If
            End With

            Return "0"
        Catch ex As Exception
            Return ""
        Finally
            ' Finally runs after the Return inside the With block as well, so the table is closed
            ' on every path.
            Midbreader10.CloseDB()
        End Try

    End Function
End Module
