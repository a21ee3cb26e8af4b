' Classifies an account code by matching its leading characters against comma-separated prefix
' lists, lists the plan accounts of a chosen class, and clears stored prefix settings. Setup
' derives the data-file names from GetComun and keeps the CtaDIva matrix.
' CompruebaNaturalezaCuentas and Leer_cuentas_Naturaleza build prefix lists from that matrix and
' from GET_TOTAL values, then open the PLANC file through NSFileControl4 and read record fields
' with KField. EjecutaFunction routes pipe-separated commands to the listing and clearing methods,
' and BorrarClaveNaturaleza writes empty values through PUT_TOTAL.
Imports System.Text
Imports System.Web
Public Class WsNaturalezaCuentas
    Private M As Menu
    Private Liqui As String = ""
    Private Extra1 As String = ""
    Private Planc1 As String = ""
    Private Retenciones1 As String = ""
    Private Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Private DatosDir As String = ""
    Private DirConfigOR As String = ""
    Private CtaDIva(,) As String
    Public Sub New(M1 As Menu, ByVal DatosDir1 As String, Empresa1 As String, Rootdir1 As String, ByVal CtaDIva1(,) As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1, Rootdir1, CtaDIva1)
    End Sub
    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String, Rootdir1 As String, ByVal CtaDIva1(,) As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1, Rootdir1, CtaDIva1)
    End Sub
    ''' <summary>
    ''' Every data-file name is DatosDir + a fixed prefix + the GetComun result + ".NSD"; Planc1 is
    ''' the one opened in this class.
    ''' </summary>
    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String, Rootdir1 As String, ByVal CtaDIva1(,) As String)
        'Abrimos los archivos necesarios para la LIQUIDACION:
        Dim ComunLiq As String
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        ComunLiq = GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir + "EXTRA" + ComunLiq + ".NSD"
        Retenciones1 = DatosDir + "RET01" + ComunLiq + ".NSD"
        Planc1 = DatosDir + "PLANC" + ComunLiq + ".NSD"
        DirConfigOR = Rootdir1 + "Config\"
        CtaDIva = CtaDIva1
    End Sub
    ''' <summary>
    ''' Both commands take their argument from the second pipe-separated part; any other command
    ''' returns an empty string.
    ''' </summary>
    Public Function EjecutaFunction(ByVal lafunction As String) As String
        Dim Partes() As String
        Dim Cmd As String
        Partes = lafunction.Split("|")
        Cmd = Partes(0).ToUpper
        Select Case Cmd
            Case "BORRARCLAVENATURALEZA"
                Return BorrarClaveNaturaleza(Partes(1).ToString)
            Case "CONSULTANATURALEZACUENTAS"
                Return Leer_cuentas_Naturaleza(Partes(1).ToString)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns three "~"-separated parts: seven comma-joined flags saying which fields apply, seven
    ''' matching values, and the text of the matched class; index 0 of both arrays is never
    ''' assigned. The CtaDIva and Datosdir parameters shadow the fields of those names, so the
    ''' prefix matrix comes from the caller while the plan file is still Planc1 from Setup.
    ''' </summary>
    Public Function CompruebaNaturalezaCuentas(ByVal Lacuenta As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal CtaDIva(,) As String) As String
        Dim cadena As String = ""
        Dim cadena1 As String
        Dim cadena2() As String
        Dim Pertenece As Boolean = False
        Dim CuentaConcepto As Integer = 0
        Dim PosicionNaturaleza(10) As String
        Dim ii As Integer
        Dim PosicionText(10) As String
        Dim PlanGeneral As NSFileControl4.NSFile
        Dim Valores(6) As String, Valores2(6) As String
        Dim Valores3(0) As String
        Try
            PlanGeneral = New NSFileControl4.NSFile
            PlanGeneral.OpenFile(Planc1, System.Reflection.Assembly.GetExecutingAssembly)
            PlanGeneral.MoveFirst()
            'primero llenamos el array con los textos
            For ii = 0 To 10
                PosicionText(ii) = ""
            Next
            PosicionText(1) = "," & GetConceptoIngreso()
            PosicionText(2) = "," & GetConceptoGasto()
            PosicionText(4) = "," & GetClavesRetenciones()
            PosicionText(8) = "Clientes"

            'ahora llenamos el array con las clave del LLAVES
            PosicionNaturaleza(0) = ""
            PosicionNaturaleza(1) = ""
            PosicionNaturaleza(2) = ""
            PosicionNaturaleza(3) = ""
            ' Class 0 gathers matrix rows 1 and 4, class 1 row 5, class 2 row 2 and class 3 rows 0
            ' and 3, over columns 0 to 9. Each prefix is followed by a comma, so every filled list
            ' ends in an empty element.
            For ii = 0 To 9
                If Trim$(CtaDIva(1, ii)) <> "" Then PosicionNaturaleza(0) += Trim$(CtaDIva(1, ii)) + ","
                If Trim$(CtaDIva(4, ii)) <> "" Then PosicionNaturaleza(0) += Trim$(CtaDIva(4, ii)) + ","
                If Trim$(CtaDIva(5, ii)) <> "" Then PosicionNaturaleza(1) += Trim$(CtaDIva(5, ii)) + ","
                If Trim$(CtaDIva(2, ii)) <> "" Then PosicionNaturaleza(2) += Trim$(CtaDIva(2, ii)) + ","
                If Trim$(CtaDIva(0, ii)) <> "" Then PosicionNaturaleza(3) += Trim$(CtaDIva(0, ii)) + "," + Trim$(CtaDIva(3, ii)) + ","

            Next
            PosicionNaturaleza(4) = GET_TOTAL("Cuenta Retencion", Datosdir + EmpresaCn)
            PosicionNaturaleza(8) = GET_TOTAL("CLIENTES", Datosdir + EmpresaCn)
            PosicionNaturaleza(5) = GET_TOTAL("CtasSuplidos", Datosdir + EmpresaCn)
            PosicionNaturaleza(6) = GET_TOTAL("CtasMetalico", Datosdir + EmpresaCn)
            PosicionNaturaleza(7) = GET_TOTAL("CtasAnalitica", Datosdir + EmpresaCn)


            'ahora lo localizamos y comprobamos si pertenece a la naturaleza dada
            For ii = 0 To 8
                cadena = PosicionNaturaleza(ii)
                If Trim$(cadena) <> "" Then
                    cadena2 = Split(cadena, ",")
                    Pertenece = False
                    For CuentaConcepto = 0 To UBound(cadena2)
                        ' A prefix matches when the account begins with it: Mid cuts the account
                        ' to the prefix length, and InStr on strings of equal length is nonzero
                        ' only when they are equal. For example, account 4720001 against prefix
                        ' 472 compares 472 with 472. An empty element gives an empty Mid, for
                        ' which InStr returns 0.
                        If InStr(1, Mid(Trim$(Lacuenta), 1, Len(Trim$(cadena2(CuentaConcepto)))), Trim$(cadena2(CuentaConcepto))) Then
                            Pertenece = True
                            Exit For
                        End If
                    Next
                End If
                If Pertenece Then Exit For
            Next
            ' With no match, the For leaves ii at 9 and there is no class text; classes 0, 3, 5, 6
            ' and 7 also carry an empty text.
            If ii > 8 Then
                cadena = ""
                Valores3(0) = ""
            Else
                cadena = PosicionText(ii)
                Valores3(0) = cadena
            End If
            'consulte las cuentas que pertenecen a este concepto
            PlanGeneral.Filter("cuenta = " + Lacuenta, 0, 2000000000)
            PlanGeneral.MoveFirst()
            'ahora comprobamos saber los campos extras
            Pertenece = False
            'for clientes podremos abrirlo tb
            cadena = PosicionNaturaleza(7)
            If Trim$(Lacuenta) <> "" AndAlso Trim$(cadena) <> "" Then
                cadena2 = Split(cadena, ",")
                Pertenece = False
                For CuentaConcepto = 0 To UBound(cadena2)
                    If InStr(1, Mid(Trim$(Lacuenta), 1, Len(Trim$(cadena2(CuentaConcepto)))), Trim$(cadena2(CuentaConcepto))) Then
                        Pertenece = True
                        Exit For
                    End If
                Next
            End If
            If Pertenece Then
                Valores(2) = "1"
            Else
                Valores(2) = "0"
            End If
            If PlanGeneral.KField(6) = "1" Then
                Valores2(2) = "1"
            Else
                Valores2(2) = "0"
            End If
            Valores(3) = "0"
            ' Flag 3 applies only to classes 2 and 8; for the others Valores2(3) stays unassigned.
            If ii = 2 Or ii = 8 Then
                Valores(3) = "1"
                If PlanGeneral.KField(29) = "1" Then
                    Valores2(3) = "1"
                Else
                    Valores2(3) = "0"
                End If
            End If
            Pertenece = False
            'for clientes podremos abrirlo tb
            cadena = PosicionNaturaleza(0)
            If Trim$(Lacuenta) <> "" AndAlso Trim$(cadena) <> "" Then
                cadena2 = Split(cadena, ",")
                Pertenece = False
                For CuentaConcepto = 0 To UBound(cadena2)
                    If InStr(1, Mid(Trim$(Lacuenta), 1, Len(Trim$(cadena2(CuentaConcepto)))), Trim$(cadena2(CuentaConcepto))) Then
                        Pertenece = True
                        Exit For
                    End If
                Next
            End If
            'tipos de iva vinculado
            If Pertenece Then
                Valores(4) = "1"
                If PlanGeneral.KField(28) = "1" Then
                    Valores2(4) = "1"
                Else
                    Valores2(4) = "0"
                End If
                Valores(5) = "1"
                If PlanGeneral.KField(26) = "1" Then
                    Valores2(5) = "1"
                Else
                    Valores2(5) = "0"
                End If
                Valores(1) = "1"
                Valores2(1) = PlanGeneral.KField(14)
            Else
                Valores(4) = "0"
                Valores2(4) = "0"
                Valores(5) = "0"
                Valores2(5) = "0"
                Valores(1) = "0"
                Valores2(1) = ""
            End If
            Dim Llaves As String = ""
            ' The flag 6 value comes from BuscarEnLista over field 27 when that field is set;
            ' otherwise it is "0", and the flag applies only when the account has a class text.
            If Trim$(PlanGeneral.KField(27)) <> "" Then
                Llaves = BuscarEnLista(Valores3(0), PlanGeneral.KField(27))
                Valores(6) = "1"
                Valores2(6) = Llaves
            Else
                If Valores3(0) <> "" Then
                    Valores(6) = "1"
                    Valores2(6) = "0"
                Else
                    Valores(6) = "0"
                    Valores2(6) = "0"
                End If

            End If
            ' When field 28 is "1", flag 1 and its value are both forced to "0".
            If Valores2(4) = "1" Then
                Valores2(1) = "0"
                Valores(1) = "0"
            End If
            ' Example: a class 2 account outside the class 0 and 7 prefixes, with field 6 "0",
            ' field 29 "1" and an empty field 27, gives ",0,0,1,0,0,1~,,0,1,0,0,0~" followed by
            ' the class 2 text.
            cadena1 = Join(Valores, ",") + "~"c + Join(Valores2, ",") + "~"c
            cadena1 += Join(Valores3, " ")
            Return cadena1
        Catch e As Exception
            ' Any failure returns the exception message in place of the result string, and the
            ' plan file is closed in Finally.
            Return e.Message
        Finally
            PlanGeneral.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Valor "1" uses the matrix row 5 prefixes, "2" the row 2 prefixes and "3" the "Cuenta
    ''' Retencion" total; any other value leaves Cveret at 0, whose list is not filled here. Each
    ''' record passing the prefix and nivel filter becomes a line of five tab-separated values
    ''' (field 1 twice, then fields 2, 27 and 32) ending in CRLF, and errors return an empty string.
    ''' </summary>
    Public Function Leer_cuentas_Naturaleza(ByVal Valor As String) As String
        Dim PlanGeneral As NSFileControl4.NSFile
        Dim Resultado As New StringBuilder
        Dim Cveret As Integer
        Dim Bancos() As String
        Dim PosicionNaturaleza(10) As String
        Dim ii As Integer, jj As Integer
        Try

            PlanGeneral = New NSFileControl4.NSFile
            Select Case Valor
                Case "1"
                    Cveret = 1
                Case "2"
                    Cveret = 2
                Case "3"
                    Cveret = 4
            End Select
            PosicionNaturaleza(1) = ""
            PosicionNaturaleza(2) = ""
            For ii = 0 To 9
                If Trim$(CtaDIva(5, ii)) <> "" Then PosicionNaturaleza(1) += Trim$(CtaDIva(5, ii)) + ","
                If Trim$(CtaDIva(2, ii)) <> "" Then PosicionNaturaleza(2) += Trim$(CtaDIva(2, ii)) + ","
            Next
            ' Stores the prefixed value back in the Empresa field, so later calls, including
            ' BorrarClaveNaturaleza, see the folder already in place.
            If InStr(Empresa, "\") = 0 Then Empresa = DatosDir + Empresa
            PosicionNaturaleza(4) = Trim$(GET_TOTAL("Cuenta Retencion", Empresa))
            PlanGeneral.OpenFile(Planc1, System.Reflection.Assembly.GetExecutingAssembly)
            Bancos = Split(PosicionNaturaleza(Cveret), ",")
            For ii = 0 To UBound(Bancos)
                If Trim$(Bancos(ii)) <> "" Then
                    PlanGeneral.Filter("cuenta =" + Bancos(ii) + "* and nivel =0", 0, 2000000000)
                    PlanGeneral.MoveFirst()
                    Do While Not PlanGeneral.Eof()
                        Resultado.Append(PlanGeneral.KField(1))
                        Resultado.Append(vbTab)
                        Resultado.Append(PlanGeneral.KField(1))
                        Resultado.Append(vbTab)
                        Resultado.Append(Trim$(PlanGeneral.KField(2)))
                        'IVA
                        Resultado.Append(vbTab)
                        'clave renta
                        Resultado.Append(Trim$(PlanGeneral.KField(27)))
                        Resultado.Append(vbTab)
                        Resultado.Append(Trim$(PlanGeneral.KField(32)))
                        Resultado.Append(vbCrLf)
                        PlanGeneral.MoveNext()
                    Loop
                End If
            Next
            PlanGeneral.CloseDB()
            Return Resultado.ToString()
        Catch e As Exception
            Return ""
        Finally
            PlanGeneral.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Parametros 7 to 13 pick a stored setting and write an empty string to it with PUT_TOTAL; for
    ''' example, "8" clears "Cuenta Retencion". Values 1 to 6 and other numbers change nothing, and
    ''' each case that reaches the Select returns "OK".
    ''' </summary>
    Public Function BorrarClaveNaturaleza(ByVal Parametros As String) As String
        Dim cadena1 As String
        Dim EmpresaDatos As String = Empresa
        Dim CtaMetalico As String
        ' When Empresa has no backslash, the path becomes DatosDir + Empresa + ".nst"; once
        ' Leer_cuentas_Naturaleza has prefixed the field, it is used as is, without ".nst".
        If InStr(EmpresaDatos, "\") = 0 Then EmpresaDatos = DatosDir + Empresa + ".nst"
        ' CInt runs outside the Try, so a non-numeric Parametros raises to the caller instead of
        ' returning "ERROR: ".
        Dim Valor As Integer = 64 + CInt(Parametros)
        Dim Valor2 As String = ""

        Try
            Select Case Val(Parametros)
                Case 1 To 6
                Case 7
                    PUT_TOTAL("CLIENTES", Valor2, EmpresaDatos)
                Case 8
                    PUT_TOTAL("Cuenta Retencion", Valor2, EmpresaDatos)
                Case 9
                    PUT_TOTAL("GastosRet", Valor2, EmpresaDatos)
                Case 10
                    PUT_TOTAL("CtasBancos", Valor2, EmpresaDatos)
                Case 11
                    PUT_TOTAL("CtasSuplidos", Valor2, EmpresaDatos)
                Case 12
                    PUT_TOTAL("CtasMetalico", Valor2, EmpresaDatos)
                Case 13
                    PUT_TOTAL("CtasAnalitica", Valor2, EmpresaDatos)
            End Select

            Return "OK"
        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try
    End Function

End Class
