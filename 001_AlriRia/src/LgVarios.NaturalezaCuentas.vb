#Region "Imports"

Imports System.IO

Imports NSFileControl4
Imports NSFileControl4.Tabla
Imports NSFileControl4.DocumentosView

Imports System.Text
Imports System.Linq
Imports AlriRia.MainMenu
Imports NSFileControl4.NSFile
Imports NSFileControl4.NSFile.AREA_TABLA
Imports System.Web
Imports AlriRia.MainMenu.SharedSubs
Imports NSFileControl4.GLOBALES_F
Imports System.Data.Common
Imports System.Math
Imports Infragistics.Documents.Excel
Imports System.Data.SqlClient
Imports Infragistics.Excel
Imports Syncfusion.XlsIO

#End Region

Partial Module LgVarios
#Region "Útiles"

    Function ExportTableInfo(ByVal Table As String, ByVal Format As String, Separator As String, LaEmpresa As String, datosdir As String, Optional Todoenuno As Boolean = False) As String
        Dim strTextFile As New Text.StringBuilder
        Dim CN As NSFileControl4.NSFile
        Dim nRecord As Integer

        Select Case Separator
            Case "0"
                Separator = ","
            Case "1"
                Separator = ";"
            Case "2"
                Separator = vbTab
            Case "3"
                Separator = ";"
        End Select

        CN = New NSFileControl4.NSFile("", "", False)

        AlriRia.MainMenu.SharedSubs.OpenTable(CN, LaEmpresa, Table, datosdir)
        nRecord = CN.FieldCount()

        Try

            Select Case Format
                Case "0"
                    CN.MoveFirst()
                    Do While Not CN.Eof()
                        For k1 As Integer = 1 To nRecord
                            If CN.FieldType(k1) = 73 Or CN.FieldType(k1) = 74 Then
                                strTextFile.Append(Separator & "")
                            Else
                                strTextFile.Append(CN.Fields(CN.FieldName(k1)) & Separator)
                            End If
                        Next
                        CN.MoveNext(True)
                        strTextFile.Append(vbCrLf)
                    Loop

                Case "1"

                    CN.MoveFirst()


                    Do While Not CN.Eof()

                        For k1 As Integer = 1 To nRecord
                            If CN.FieldType(k1) = 73 Or CN.FieldType(k1) = 74 Then
                                strTextFile.Append(Separator & "")
                            Else
                                strTextFile.Append(CN.Fields(CN.FieldName(k1)) & Separator)
                            End If
                        Next

                        CN.MoveNext(True)
                        strTextFile.Append(vbCrLf)
                    Loop

            End Select
        Catch ex As Exception
            Throw
        Finally

            CN.CloseDB()

        End Try

        Return strTextFile.ToString

    End Function

    Function ArchivoTiposdeiva(EmpresaCn As String, Datosdir As String, ConfigDir As String) As String
        Dim PathFile As String
        Dim daux As String = ""
        Dim Empresa As String = ""
        Dim daux1 As String

        PathFile = ""

        If Not (IO.File.Exists(ConfigDir & "iva03.nsf")) Then

            IO.File.WriteAllBytes(ConfigDir & "iva03.nsf", AlriRia.MainMenu.SharedSubs.LoadBinaryResource("iva03.nsf"))

            Return ArchivoTiposdeiva(EmpresaCn, Datosdir, ConfigDir)

        Else

            'get length of the file.  If zero copy from embeded resource
            If FileLen(ConfigDir + "iva03.nsf") = 0 Then

                daux1 = AlriRia.MainMenu.SharedSubs.GetResourceName(Reflection.Assembly.GetExecutingAssembly, "iva03.nsf")

                AlriRia.MainMenu.SharedSubs.LoadBinaryResource("iva03.nsf")

                IO.File.WriteAllBytes(ConfigDir & "iva03.nsf", AlriRia.MainMenu.SharedSubs.LoadBinaryResource("iva03.nsf"))

                PathFile = "Exists but zero length embeded = " & daux1

            Else

                If EmpresaCn = "" Then

                    PathFile = ConfigDir & "iva03.nsf"

                Else

                    Try

                        If (InStr(EmpresaCn, "\") <> 0) Then

                            m_Separate((EmpresaCn), daux, Empresa)

                            EmpresaCn = Empresa

                        End If

                        If GetTotal("Ivaporempresa", Datosdir, EmpresaCn) = "1" Then

                            PathFile = Datosdir & "iva03" & GetComun(EmpresaCn, Datosdir) + ".nsf"

                            If Not (IO.File.Exists(PathFile)) Then

                                IO.File.WriteAllBytes(PathFile, AlriRia.MainMenu.SharedSubs.LoadBinaryResource("iva03.nsf"))

                            End If

                        Else

                            PathFile = ConfigDir & "iva03.nsf"

                        End If

                    Catch ex As Exception

                    End Try

                    Return PathFile

                End If

            End If

        End If


        Return PathFile

    End Function

    Function GetClaveNaturalezaCuentas(ByVal Parametros As String, ByVal Empresa As String, Datosdir As String) As String
        Dim m As Integer
        Dim Nsttemp As String
        Dim TotalNs As String

        Nsttemp = Datosdir & Empresa & ".nst"

        TotalNs = ""

        m = 64 + CInt(Parametros)

        Try


            Select Case Val(Parametros)

                Case 1 To 6
                Case 7
                    TotalNs = GET_TOTAL("CLIENTES", Nsttemp)
                Case 8
                    TotalNs = GET_TOTAL("Cuenta Retencion", Nsttemp)
                Case 9
                    TotalNs = GET_TOTAL("GastosRet", Nsttemp)
                Case 10
                    TotalNs = GET_TOTAL("CtasBancos", Nsttemp)
                Case 11
                    TotalNs = GET_TOTAL("CtasSuplidos", Nsttemp)
                Case 12
                    TotalNs = GET_TOTAL("CtasMetalico", Nsttemp)
                Case 13
                    TotalNs = GET_TOTAL("CtasAnalitica", Nsttemp)

            End Select

            If Microsoft.VisualBasic.Right(Trim(TotalNs), 1) = "," Then
                TotalNs = Microsoft.VisualBasic.Mid(Trim(TotalNs), 1, Len(Trim(TotalNs)) - 1)
            End If


            GetClaveNaturalezaCuentas = TotalNs

        Catch ex As Exception

            GetClaveNaturalezaCuentas = "ERROR: " & ex.Message

        End Try

    End Function

    Function PutClaveNaturalezaCuentas(ByVal m As Menu, Datosdir As String) As String
        Dim Nsttemp As String
        Dim m1 As Integer
        Dim Eltotal As String

        Nsttemp = Datosdir & m.Empresa & ".nst"

        m1 = 64 + CInt(m.HiddenData)

        Eltotal = ""

        If Trim(m.GetValue(1)) <> "" Then
            Eltotal = m.GetValue(1).Trim & ","
        End If

        If Trim(m.GetValue(3)) <> "" Then
            Eltotal = Eltotal & m.GetValue(3).Trim & ","
        End If

        Try

            If Microsoft.VisualBasic.Right(Trim(Eltotal), 1) = "," Then
                Eltotal = Microsoft.VisualBasic.Mid(Trim(Eltotal), 1, Len(Trim(Eltotal)) - 1)
            End If

            Select Case Val(m.HiddenData)

                Case 1 To 6
                Case 7
                    PUT_TOTAL("CLIENTES", Eltotal, Nsttemp)
                Case 8
                    PUT_TOTAL("Cuenta Retencion", Eltotal, Nsttemp)
                Case 9
                    PUT_TOTAL("GastosRet", Eltotal, Nsttemp)
                Case 10
                    PUT_TOTAL("CtasBancos", Eltotal, Nsttemp)
                Case 11
                    PUT_TOTAL("CtasSuplidos", Eltotal, Nsttemp)
                Case 12
                    PUT_TOTAL("CtasMetalico", Eltotal, Nsttemp)
                Case 13
                    PUT_TOTAL("CtasAnalitica", Eltotal, Nsttemp)

            End Select

            PutClaveNaturalezaCuentas = "OK"

        Catch ex As Exception

            PutClaveNaturalezaCuentas = "ERROR: " & ex.Message

        End Try

    End Function


    Function CompruebaNaturalezaCuentas(ByVal Lacuenta As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal CtaDIva(,) As String) As String
        Dim nflotante As String
        Dim ControlDetalle As String
        Dim ParametroCta() As String
        Dim lafila As Boolean
        Dim codigo As Integer
        Dim PosicCoin As Integer

        Dim ElTotal(10) As String
        Dim k As Integer
        Dim TotalNs(10) As String
        Dim cn As NSFileControl4.NSFile
        Dim RetornoCuentas(7) As String
        Dim Retornovalor(7) As String
        Dim Retornoctanat(0) As String

        Dim ValorMuestra As String

        nflotante = ""
        lafila = False
        codigo = 0

        Dim subclave(0) As String
        Dim Todassubclaves(0) As String

        Try

            cn = New NSFileControl4.NSFile("", "", False)

            AlriRia.MainMenu.SharedSubs.OpenTable(cn, Datosdir & EmpresaCn, "Planc", Datosdir)

            'lista de cuentas
            For PosicCoin = 0 To 10
                TotalNs(PosicCoin) = ""
            Next

            'losparametros codigo son los cod de naturaleza de las cuentas
            TotalNs(1) = "," & GetConceptoIngreso()
            TotalNs(2) = "," & GetConceptoGasto()
            TotalNs(4) = "," & GetClavesRetenciones()
            TotalNs(8) = "," & GetClavesRetenciones()


            ElTotal(0) = ""
            ElTotal(1) = ""
            ElTotal(2) = ""
            ElTotal(3) = ""


            For k = 0 To 9

                If Trim(CtaDIva(1, k)) <> "" Then
                    ElTotal(0) = ElTotal(0) & Trim(CtaDIva(1, k)) & ","
                End If
                If Trim(CtaDIva(4, k)) <> "" Then
                    ElTotal(0) = ElTotal(0) & Trim(CtaDIva(4, k)) & ","
                End If

                If Trim(CtaDIva(5, k)) <> "" Then
                    ElTotal(1) = ElTotal(1) & Trim(CtaDIva(5, k)) & ","
                End If
                If Trim(CtaDIva(2, k)) <> "" Then
                    ElTotal(2) = ElTotal(2) & Trim(CtaDIva(2, k)) & ","
                End If
                If Trim(CtaDIva(0, k)) <> "" Then
                    ElTotal(3) = ElTotal(3) & Trim(CtaDIva(0, k)) & "," & Trim(CtaDIva(3, k)) & ","
                End If

            Next

            ElTotal(4) = GET_TOTAL("Cuenta Retencion", (Datosdir & EmpresaCn))

            ElTotal(8) = GET_TOTAL("CLIENTES", Datosdir & EmpresaCn)


            ElTotal(5) = GET_TOTAL("CtasSuplidos", (Datosdir & EmpresaCn))
            ElTotal(6) = GET_TOTAL("CtasMetalico", (Datosdir & EmpresaCn))
            ElTotal(7) = GET_TOTAL("CtasAnalitica", (Datosdir & EmpresaCn))
            'recorremos varias veces lo que buscamos es un valor positivo
            'si encuentra un valor positivo sale del bucle
            For PosicCoin = 0 To 8

                ControlDetalle = ElTotal(PosicCoin)

                If Trim(ControlDetalle) <> "" Then


                    'buscamos el valor del cod naturaleza en la lista correspondiente
                    'sacamos el parametro a buscar
                    ParametroCta = Split(ControlDetalle, ",")
                    'y vemos si ese parametro lo encontramos en la cuenta a cotejar
                    'si lo encontramos salimos del bucle para Posic
                    lafila = False
                    For codigo = 0 To UBound(ParametroCta)
                        If InStr(1, Mid(Trim(Lacuenta), 1, Len(Trim(ParametroCta(codigo)))), Trim(ParametroCta(codigo))) Then
                            lafila = True
                            Exit For
                        End If
                    Next

                End If

                If lafila = True Then
                    Exit For
                End If

            Next

            If PosicCoin > 8 Then
                nflotante = ""

                'RETORNO POR ESTE CONDUCTO CUAL ES EL Codigo en concreto del ns
                Retornoctanat(0) = ""

            Else
                nflotante = TotalNs(PosicCoin)

                'RETORNO POR ESTE CONDUCTO CUAL ES EL Codigo en concreto del ns
                Retornoctanat(0) = nflotante

            End If

            'Buscamos Cuenta de extranjero
            cn.Filter("cuenta = " & Lacuenta, 0, 2000000000, "", "")
            cn.MoveFirst()

            lafila = False
            'Buscamos metodo de pago
            ControlDetalle = ElTotal(7)
            If Trim(Lacuenta) <> "" Then
                If Trim(ControlDetalle) <> "" Then
                    'buscamos el valor del cod naturaleza en la lista correspondiente
                    'sacamos el parametro a buscar
                    ParametroCta = Split(ControlDetalle, ",")
                    'y vemos si ese parametro lo encontramos en la cuenta a cotejar
                    'si lo encontramos salimos del bucle para Posic
                    lafila = False
                    For codigo = 0 To UBound(ParametroCta)
                        If InStr(1, Mid(Trim(Lacuenta), 1, Len(Trim(ParametroCta(codigo)))), Trim(ParametroCta(codigo))) Then
                            lafila = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If lafila = True Then
                RETORNOCUENTAS(2) = "1"
            Else
                RETORNOCUENTAS(2) = "0"
            End If

            If cn.KField(6, 0) = "1" Then
                RETORNOvalor(2) = "1"
            Else
                RETORNOvalor(2) = "0"
            End If


            RETORNOCUENTAS(3) = "0"
            RETORNOvalor(3) = "0"
            If PosicCoin = 2 Or PosicCoin = 8 Then

                RETORNOCUENTAS(3) = "1"
                If cn.KField(29, 0) = "1" Then
                    RETORNOvalor(3) = "1"
                Else
                    RETORNOvalor(3) = "0"
                End If
            End If


            'Metodo pago
            ControlDetalle = ElTotal(0)
            lafila = False
            If Trim(Lacuenta) <> "" Then
                If Trim(ControlDetalle) <> "" Then
                    'buscamos el valor del cod naturaleza en la lista correspondiente
                    'sacamos el parametro a buscar
                    ParametroCta = Split(ControlDetalle, ",")
                    'y vemos si ese parametro lo encontramos en la cuenta a cotejar
                    'si lo encontramos salimos del bucle para Posic
                    lafila = False
                    For codigo = 0 To UBound(ParametroCta)
                        If InStr(1, Mid(Trim(Lacuenta), 1, Len(Trim(ParametroCta(codigo)))), Trim(ParametroCta(codigo))) Then
                            lafila = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If lafila = True Then
                
                RETORNOCUENTAS(4) = "1"
                If cn.KField(28, 0) = "1" Then
                    RETORNOvalor(4) = "1"
                Else
                    RETORNOvalor(4) = "0"
                End If

                RETORNOCUENTAS(5) = "1"
                If cn.KField(26, 0) = "1" Then
                    RETORNOvalor(5) = "1"
                Else
                    RETORNOvalor(5) = "0"
                End If
                RETORNOCUENTAS(1) = "1"
                RETORNOvalor(1) = cn.KField(14, 0)
            Else
                RETORNOCUENTAS(4) = "0"
                RETORNOvalor(4) = "0"
                RETORNOCUENTAS(5) = "0"
                RETORNOvalor(5) = "0"
                RETORNOCUENTAS(1) = "0"
                RETORNOvalor(1) = ""
            End If

            If Trim(cn.KField(27, 0)) <> "" Then
                RETORNOCUENTAS(6) = "1"
                RETORNOvalor(6) = cn.KField(27, 0).Trim

                If PosicCoin = 4 Or PosicCoin = 8 Then
                    RETORNOCUENTAS(7) = "1"
                    RETORNOvalor(7) = cn.KField(32, 0).Trim
                    subclave(0) = GetSubclavesRetenciones(cn.KField(27, 0).Trim)

                    Todassubclaves(0) = GetTodasSubclavesRetenciones()
                Else
                    RETORNOCUENTAS(7) = "0"
                    RETORNOvalor(7) = "0"
                End If
            ElseIf Retornoctanat(0) <> "" Then
                ' no tener el tipo de retención está bien
                'pero si ya han puesto retención y nos lo vuelven a sacar arriba?
                RETORNOCUENTAS(6) = "1"
                RETORNOvalor(6) = "0"
                If PosicCoin = 4 Or PosicCoin = 8 Then
                    RETORNOCUENTAS(7) = "1"
                    RETORNOvalor(7) = "0"
                Else
                    RETORNOCUENTAS(7) = "0"
                    RETORNOvalor(7) = "0"
                End If
            Else
                RETORNOCUENTAS(6) = "0"
                RETORNOvalor(6) = "0"
                RETORNOCUENTAS(7) = "0"
                RETORNOvalor(7) = "0"
            End If

            If RETORNOvalor(4) = "1" Then
                RETORNOvalor(1) = "0"
                RETORNOCUENTAS(1) = "0"
            End If

            ValorMuestra = Join(RETORNOCUENTAS, ",") & "~" & Join(RETORNOvalor, ",") & "~" & Join(Retornoctanat, " ") & "~" & Join(subclave, " ") & "~" & Join(Todassubclaves, " ")


            CompruebaNaturalezaCuentas = ValorMuestra

        Catch ex As Exception

            CompruebaNaturalezaCuentas = ex.Message

        Finally

            cn.CloseDB()

        End Try

    End Function
    'busca el codifo en la lista si lo encontramos
    Function BuscarEnLista(ByVal lalista As String, ByVal LOQBUSCO As String) As String
        Dim laListalen As Integer
        Dim MiCodigo As Integer

        If Trim(LOQBUSCO) = "" Then
            BuscarEnLista = "0"
            Exit Function
        End If
        laListalen = Len(LOQBUSCO) + 1
        'coge los codigos separados por coma y los inserta como entrada del array
        Dim lamaximo() As String = Split(lalista, ",")
        For MiCodigo = 0 To UBound(lamaximo)
            If Trim(lamaximo(MiCodigo)) <> "" Then
                If InStr(1, UCase(lamaximo(MiCodigo)), UCase(Trim(LOQBUSCO))) > 0 And InStr(1, UCase(lamaximo(MiCodigo)), UCase(Trim(LOQBUSCO))) < laListalen Then
                    Exit For
                End If
            End If
        Next

        BuscarEnLista = MiCodigo.ToString

    End Function

    Function GetClavesRetencionesAcumulados(Optional ByVal Todas As Boolean = True) As String

        Dim lamaximo As String

        lamaximo = GetClavesRetenciones()

        GetClavesRetencionesAcumulados = lamaximo


    End Function
    'la de ingreso
    Function GetConceptoIngreso() As String
        Dim sWhere As Text.StringBuilder = New Text.StringBuilder


        sWhere.Append("I01 Ingresos de explotación,")
        sWhere.Append("IX1 Otros Ingresos (incluidas subvenciones y otras transferencias),")
        sWhere.Append("I02 Ingresos financieros derivados del aplazamiento o fraccionamiento de operaciones realizadas en desarrollo de la actividad,")
        sWhere.Append("I03 Ingresos por subvenciones corrientes,")
        sWhere.Append("I04 Imputación de ingresos por subvenciones de capital,")
        sWhere.Append("I05 IVA devengado (recargo de equivalencia y/o recargo de agricultura ganadería y pesca),")
        sWhere.Append("I06 Variación de existencias (incremento de existencias finales),")
        sWhere.Append("I07 otros ingresos,")
        sWhere.Append("I08 Autoconsumo de bienes y servicios,")
        sWhere.Append("I09 Transmisión elementos patrimoniales que hayan gozado libertad amortización")

        GetConceptoIngreso = sWhere.ToString

    End Function


    'la de gasto
    Function GetConceptoGasto() As String
        Dim sWhere As Text.StringBuilder = New Text.StringBuilder

        sWhere.Append("GX1 Consumos de explotación.,")
        sWhere.Append("G01 Compra de existencias,")
        sWhere.Append("G02 Variación de existencias (disminución de existencias finales),")
        sWhere.Append("G03 Otros consumos de explotación,")
        sWhere.Append("G04 Sueldos y salarios,")
        sWhere.Append("GX2 Seguridad Social a cargo de la empresa (incluidas las cotizaciones del titular),")
        sWhere.Append("G05 Seguridad Social a cargo de la empresa,")
        sWhere.Append("G06 Seguridad Social o aportaciones a mutualidades alternativas del titular de la actividad,")
        sWhere.Append("GX3 Otros gastos de personal.,")
        sWhere.Append("G07 Indemnizaciones,")
        sWhere.Append("G08 Dietas y asignaciones de viajes del personal empleado,")
        sWhere.Append("G09 Aportaciones a sistemas de previsión social imputadas al personal empleado,")
        sWhere.Append("G10 Otros gastos de personal,")
        sWhere.Append("G11 Gastos de manutención del contribuyente (artículo 30.2.5ª.c de la Ley del Impuesto),")
        sWhere.Append("G12 Arrendamientos y cánones,")
        sWhere.Append("G13 Reparaciones y conservación,")
        sWhere.Append("GX4 Suministros (entre otros agua gas electricidad telefonía e internet). ,")
        sWhere.Append("GY4  Suministros (electricidad agua gas telefonía e internet).,")
        sWhere.Append("G14 Gastos por suministro eléctrico,")
        sWhere.Append("G15 Gastos por suministro de agua,")
        sWhere.Append("G16 Gastos por suministro de gas,")
        sWhere.Append("G17 Gastos por suministro de telefonía e internet,")
        sWhere.Append("G18 Otros suministros,")
        sWhere.Append("G19 Servicios de profesionales independientes,")
        sWhere.Append("GX5 Otros servicios exteriores. Alternativamente se podrá consignar en su lugar,")
        sWhere.Append("G20 Primas de seguros,")
        sWhere.Append("G22 Otros servicios exteriores,")
        sWhere.Append("GX6 Gastos financieros.,")
        sWhere.Append("G23 Intereses de deudas,")
        sWhere.Append("G24 Otros gastos financieros,")
        sWhere.Append("GX7 Tributos fiscalmente deducibles. ,")
        sWhere.Append("G25 IVA soportado (recargo de equivalencia y/o recargo de agricultura ganadería y pesca),")
        sWhere.Append("G26 Otros tributos fiscalmente deducibles,")
        sWhere.Append("GX8 Amortizaciones dotaciones del ejercicio fiscalmente deducibles,")
        sWhere.Append("GY8 Dotaciones del ejercicio para amortización del inmovilizado material.,")
        sWhere.Append("G27 Dotaciones del ejercicio para amortización de edificios,")
        sWhere.Append("G28 Dotaciones del ejercicio para amortización de instalaciones mobiliario enseres y resto de inmovilizado material,")
        sWhere.Append("G29 Dotaciones del ejercicio para amortización de maquinaria,")
        sWhere.Append("G30 Dotaciones del ejercicio para amortización de elementos de transporte,")
        sWhere.Append("G31 Dotaciones del ejercicio para amortización de equipos electrónicos e informáticos,")
        sWhere.Append("G32 Dotaciones del ejercicio para amortización de útiles y herramientas,")
        sWhere.Append("G33 Dotaciones del ejercicio para amortización de ganado y cultivos agrícolas amortizables,")
        sWhere.Append("G38 Dotaciones del ejercicio para amortización del inmovilizado inmaterial,")
        sWhere.Append("G34 Pérdidas por insolvencias de deudores,")
        sWhere.Append("G35 Incentivos al mecenazgo. Convenios de colaboración en actividades de interés general,")
        sWhere.Append("G36 Incentivos al mecenazgo. Gastos en actividades de interés general,")
        sWhere.Append("G37 Otros conceptos fiscalmente deducibles (excepto provisiones),")
        sWhere.Append("G39 Provisiones fiscalmente deducibles,")
        sWhere.Append("G47 Regularización RETA (a ingresar),")
        sWhere.Append("G48 Regularización RETA (devolución),")

        GetConceptoGasto = sWhere.ToString

    End Function

    Function GetResumenLibrosIrpf() As String
        Dim sWhere As Text.StringBuilder = New Text.StringBuilder

        sWhere.Append("Ingresos de explotación. Actividad,171,,I01" & vbCrLf)
        sWhere.Append("Ingresos financieros del aplazamiento o fraccionamiento de operaciones por la actividad.Actividad,172,,IX1" & vbCrLf)
        sWhere.Append("Ingresos por subvenciones corrientes. Actividad,173,,I02" & vbCrLf)
        sWhere.Append("Imputación de ingresos por subvenciones de capital. Actividad,174,,I03" & vbCrLf)
        sWhere.Append("Autoconsumo de bienes y servicios. Actividad,175,,I04" & vbCrLf)
        sWhere.Append("IVA devengado(ej.recargo equivalen.y/o compensación de agricultura ganadería y pesca). Actividad,176,,I05" & vbCrLf)
        sWhere.Append("Variación de existencias(incremento de existencias finales). Actividad,177,,I06" & vbCrLf)
        sWhere.Append("Otros ingresos. Actividad,178,,I07" & vbCrLf)
        sWhere.Append("Transmisión elem. patrimoniales con libertad de amortización:exceso amortiz. deducida. Actividad,179,,I09" & vbCrLf)
        sWhere.Append("Total ingresos computables [(171)a(179)].Actividad,180,," & vbCrLf)
        sWhere.Append("Compra de existencias. Actividad,181,,G01" & vbCrLf)
        sWhere.Append("Variación de existencias(disminución de existencias finales). Actividad,182,,G02" & vbCrLf)
        sWhere.Append("Otros consumos de explotación,183,,G03" & vbCrLf)
        sWhere.Append("Sueldos y salarios.,184,,G04" & vbCrLf)
        sWhere.Append("Seguridad Social a cargo de la empresa.,185,,G05" & vbCrLf)
        sWhere.Append("Seguridad Social o aportaciones a mutualidades alternativas del titular de la actividad.,186,,G06" & vbCrLf)
        sWhere.Append("Indemnizaciones.,187,,G07" & vbCrLf)
        sWhere.Append("Dietas y asignaciones de viajes del personal empleado.,188,,G08" & vbCrLf)
        sWhere.Append("Aportaciones a sistemas de previsión social imputadas al personal empleado.,189,,G09" & vbCrLf)
        sWhere.Append("Otros gastos de personal.,190,,G10" & vbCrLf)
        sWhere.Append("Gastos de manutención del contribuyente (art.30.2.5ª.c).,191,,G11" & vbCrLf)
        sWhere.Append("Arrendamientos y cánones.,192,,G12" & vbCrLf)
        sWhere.Append("Reparaciones y conservación.,193,,G13" & vbCrLf)
        sWhere.Append("Suministros (electricidad agua gas telefonía internet),194,,GY4" & vbCrLf)
        sWhere.Append("Regularización RETA (a ingresar),196,,G47" & vbCrLf)
        sWhere.Append("Regularización RETA (devolución),197,,G48" & vbCrLf)

        sWhere.Append("Otros suministros.,198,,G18" & vbCrLf)
        sWhere.Append("Servicios de profesionales independientes.,199,,G19" & vbCrLf)
        sWhere.Append("Primas de seguros.,200,,G20" & vbCrLf)
        sWhere.Append("Otros servicios exteriores.,202,,G22" & vbCrLf)
        sWhere.Append("Gastos financieros,203,,GX6" & vbCrLf)
        sWhere.Append("IVA soportado.,205,,G25" & vbCrLf)
        sWhere.Append("Otros tributos fiscalmente deducibles.,206,,G26" & vbCrLf)
        sWhere.Append("Dotación ejercicio para amortización de inmovilizado material.,208,,GY8" & vbCrLf)
        sWhere.Append("Dotación ejercicio para amortización de inmovilizado inmaterial.,227,,G38," & vbCrLf)
        sWhere.Append("Pérdidas por insolvencia de deudores.,214,,G34" & vbCrLf)
        sWhere.Append("Incentivos al mecenazgo. Convenios de colaboración en actividades de interés general.,215,,G35" & vbCrLf)
        sWhere.Append("Incentivos al mecenazgo. Gastos en actividades de interés general.,216,,G36" & vbCrLf)
        sWhere.Append("Otros gastos fiscalmente deducibles (excepto provisiones).,217,,G37" & vbCrLf)
        sWhere.Append("TOTAL GASTOS. [0181] a [0194] + [0198] a [0200] + [0202] + [0203] + [0205] + [0206] + [0208] + [0227] + [0214] a [0217],218,," & vbCrLf)

        GetResumenLibrosIrpf = sWhere.ToString


    End Function

#End Region

End Module
