Imports CN2
Imports System.Text
Imports NSFileControl4
Imports System.Web.UI.WebControls
Imports AlriRia.Main1
Imports AlriRia.MainMenu.SharedSubs

''' <summary>
''' Computes supplier average payment period (PMP) reports from ledger tables opened through
''' NSFileControl4 and returns them as tab-separated text. EjecutaFunction picks a calculation by
''' the first pipe-separated field. Calculo_PMP_Abreviado divides the average balance of one account
''' list by the balance of a second list. Calculo_PMP_Normal matches invoices to payments per
''' account for the current and the previous company. Calculo_PMP_Administraciones matches them
''' across both exercises and spreads the results over quarters or months. A constructor must run
''' first because Setup loads K and sets DatosDir and Empresa, and the helpers share open tables,
''' totals and buffers through instance fields.
''' </summary>
Public Class WsInformesV
    Dim M As Menu
    ''' <summary>
    ''' Keeps the Menu reference and passes an empty config directory and option to Setup, so K is
    ''' loaded through LoadK with an empty ConfigDir and Opcion becomes a one-element array holding
    ''' an empty string.
    ''' </summary>
    Sub New(M1 As Menu, DatosDir1 As String, Empresa1 As String, Rootdir1 As String)
        'añadido para trimestres
        M = M1
        Setup("", DatosDir1, "", Empresa1, Rootdir1)
    End Sub
    Sub New(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, RootDir1 As String)
        Setup(ConfigDir1, DatosDir1, Opcion1, Empresa1, RootDir1)
    End Sub
    ''' <summary>
    ''' Stores the paths and company, loads the numbered label table K that every report reads its
    ''' headings from, and derives three data-file paths from the company's GetComun suffix.
    ''' </summary>
    Private Sub Setup(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, RootDir1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        RootDir = RootDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        K = LoadK(ConfigDir)
        Dim Comun As String
        Comun = GetComun(Empresa1, DatosDir)
        ' Each path is DatosDir, a fixed prefix, the common suffix and '.NSD' joined with no
        ' separator, so DatosDir must already end with its folder separator; the same holds where
        ' DatosDir is joined to a company file name below.
        Extra1 = DatosDir & "EXTRA" & Comun & ".NSD"
        IVA1 = DatosDir & "IVA01" & Comun & ".NSD"
        Plan1 = DatosDir & "PLANC" & Comun & ".NSD"
    End Sub

    ''' <summary>
    ''' IVA1, Extra1 and Plan1 hold the paths built in Setup; DatosDir and Empresa locate the
    ''' company tables for every calculation.
    ''' </summary>
    Private IVA1 As String = "", Extra1 As String = "", Plan1 As String = "", Empresa As String, ConfigDir As String, RootDir As String,
        Opcion() As String, DatosDir As String = ""
    ''' <summary>
    ''' Label texts from LoadK, looked up by fixed numeric index for headings, column titles and the
    ''' explanatory lines of the administrations report.
    ''' </summary>
    Private K As String()
    ''' <summary>
    ''' Index 0 holds the current company file, 1 the company named as its predecessor, and 2 the
    ''' predecessor of that one, which only Calculo_PMP_Normal fills; ComunX holds the GetComun
    ''' suffix for each.
    ''' </summary>
    Public Empresas(2) As String, ComunX(2) As String
    ''' <summary>
    ''' Advanced-report buffers of the normal calculation: CheckCta writes paid invoices to
    ''' SBInforme0 and unpaid ones to SBInforme1, then appends both to SBInforme2.
    ''' </summary>
    Public SBInforme0 As New StringBuilder
    Public SBInforme1 As New StringBuilder
    Public SBInforme2 As New StringBuilder
    ''' <summary>
    ''' Counters of the normal calculation; plain names cover the current company and names ending
    ''' in 2 the previous one. NumDiasPago is the day limit: an invoice paid in fewer days counts as
    ''' on time.
    ''' </summary>
    Public NumDiasPago As Long, NumTotalFras As Long, NumFrasPagadasATiempo As Long, ImporteTotal As Double, ImportePagadoATiempo As Double,
                NumTotalFras2 As Long, NumFrasPagadasATiempo2 As Long, ImporteTotal2 As Double, ImportePagadoATiempo2 As Double,
                SacarInformeAvanzado As Boolean
    ''' <summary>
    ''' Totals of the normal calculation, where slot 0 of each array gathers paid invoices and slot
    ''' 1 unpaid ones; CheckCta fills Datos and CheckCtapasado fills DATOS2.
    ''' </summary>
    Public DATOS2 As New DatosTrimestre
    Public Datos As New DatosTrimestre
    ''' <summary>
    ''' Tables of the administrations calculation: Plan is the account table of the current company,
    ''' Extra(i) the entry table of Empresas(i), and Extra2(i) a second handle on that same table,
    ''' which IsInmovilizado filters while LoadFrasAdministracion walks Extra(i).
    ''' </summary>
    Public Plan As New NSFileControl4.NSFile("", "", False)
    Public Extra(1) As NSFileControl4.NSFile
    Public Extra2(1) As NSFileControl4.NSFile
    ''' <summary>
    ''' Tables of the normal calculation; the suffixes _0, _1 and _2 follow the Empresas index.
    ''' LoadFras reads ExtraPA_0 and LoadFras2 reads ExtraPA_1.
    ''' </summary>
    Public PlanPA As New NSFileControl4.NSFile("", "", False), Plan2PA As New NSFileControl4.NSFile("", "", False)
    Public ExtraPA_0 As New NSFileControl4.NSFile("", "", False), ExtraPA_1 As New NSFileControl4.NSFile("", "", False), ExtraPA_2 As New NSFileControl4.NSFile("", "", False),
            Extra2PA_0 As New NSFileControl4.NSFile("", "", False), Extra2PA_1 As New NSFileControl4.NSFile("", "", False), Extra2PA_2 As New NSFileControl4.NSFile("", "", False)
    Public control As Double
    ''' <summary>
    ''' InformeDetallado makes the administrations calculation return invoice lists instead of the
    ''' summary tables; EsTrimestral chooses quarters over months.
    ''' </summary>
    Public InformeDetallado As Boolean
    Public EsTrimestral As Boolean
    ''' <summary>
    ''' Detail text joined per quarter index when the detailed quarterly report is returned: SBI0 to
    ''' SBI3 for the exercise's quarters and SBI4 to SBI7 for invoices dated in another year.
    ''' </summary>
    Public SBI0 As New StringBuilder, SBI1 As New StringBuilder, SBI2 As New StringBuilder, SBI3 As New StringBuilder,
        SBI4 As New StringBuilder, SBI5 As New StringBuilder, SBI6 As New StringBuilder, SBI7 As New StringBuilder
    ''' <summary>
    ''' Detail lines per period filled by CheckCtaAdministracion: SBPAV paid within the day limit,
    ''' SBPCA paid late, SBPPP pending within the limit and SBPPFP pending past it. Quarter mode
    ''' uses indexes 0 to 3 for the exercise year and 4 to 7 for other years; month mode uses 1 to
    ''' 12 and 13 to 24 in the same way.
    ''' </summary>
    Public SBPAV(24) As StringBuilder, SBPCA(24) As StringBuilder, SBPPP(24) As StringBuilder, SBPPFP(24) As StringBuilder
    ''' <summary>
    ''' When set, invoices that IsInmovilizado puts in category 2 are left out of the period
    ''' tallies.
    ''' </summary>
    Public NoDesagregar As Boolean
    ''' <summary>
    ''' Invoices still unmatched after every matching pass, filed per period when the detailed
    ''' report is requested; SBFraNoPagadasInforme collects them under headings.
    ''' </summary>
    Public SBFraNoPagadas(24) As StringBuilder, SBFraNoPagadasInforme As New StringBuilder
    ''' <summary>
    ''' Exercise year as a number, e.g. 2024 when GetTotal returns '24'; an invoice whose year
    ''' differs is filed in the other-year detail buckets.
    ''' </summary>
    Public YearEmpresaPrincipal As Double
    ''' <summary>
    ''' One line per account that had invoices, with their count and whether they came from the
    ''' current or the previous exercise.
    ''' </summary>
    Public CUENTASFACTURAS As New StringBuilder
    ''' <summary>
    ''' Chooses whose Extra and Extra2 tables LoadFrasAdministracion and IsInmovilizado read: 0 for
    ''' the current company, 1 for the previous one.
    ''' </summary>
    Public Ejercicio As Integer
    ''' <summary>
    ''' Ft(q) gives the dates of quarter q and TRI(q) its tallies; MS(m) and Meses(m) do the same
    ''' for month m, where m runs from 1 to 12.
    ''' </summary>
    Public Ft(3) As FechaTrimestre
    Public TRI(3) As DatosTrimestreA      ' TRIMESTRES ORDENADOS POR LAS COLUMNAS DEL MODELO
    Public Meses(12) As DatosMeses      ' MESES ORDENADOS POR LAS COLUMNAS DEL MODELO
    Private MS(12) As FechaMes

    ''' <summary>
    ''' Ejecuta uno de los 3 informes posibles de PMP segun la funcion pasada en losdatos
    ''' </summary>
    ''' <param name="lafunction"></param>
    ''' <returns></returns>
    Public Function EjecutaFunction(lafunction As String) As String
        ' Only the first pipe-separated field picks the calculation, compared in upper case, and
        ' the whole string is passed on, so each calculation reads its own arguments from index 1.
        ' An unknown name returns an empty string.
        Dim f As String = lafunction.Split("|")(0).ToUpper
        Select Case f
            Case "CALCULO_PMP_ABREVIADO"
                Return Calculo_PMP_Abreviado(lafunction)
            Case "CALCULO_PMP_NORMAL"
                Return Calculo_PMP_Normal(lafunction)
            Case "CALCULO_PMP_ADMINISTRACIONES"
                Return Calculo_PMP_Administraciones(lafunction)
            Case Else
                Return ""
        End Select
    End Function

    Public Function Calculo_PMP_Administraciones(Losdatos As String) As String
        Dim Cadena As New System.Text.StringBuilder, DIA1 As Long, Info As String = "", Ct As Integer
        'carga los datos pasados por web
        Dim Datos As String() = Split(Losdatos, "|")
        Dim Dias As Double = Datos(2)
        Dim Ejercicios(1) As String
        Dim Textos(5) As String
        Dim Trimestres As String()

        ' Every period slot gets fresh six-element arrays, so tallies from an earlier call on this
        ' instance are dropped; slot 0 of Meses and MS is created but the month loops use 1 to 12
        ' only.
        For t1 As Integer = 0 To Meses.Length - 1
            Me.Meses(t1) = New DatosMeses
            Me.Meses(t1).NumeroAtrasos = New Long(5) {}
            Me.Meses(t1).ImporteAtrasos = New Double(5) {}
            Me.Meses(t1).ImporteAtrasadoPagado = New Double(5) {}
            Me.Meses(t1).NumeroLegal = New Long(5) {}
            Me.Meses(t1).ImporteLegal = New Double(5) {}
            Me.Meses(t1).NumeroPagos = New Long(5) {}
            Me.Meses(t1).ImportePagos = New Double(5) {}
            Me.Meses(t1).RatioTotal = New Double(5) {}
            Me.Meses(t1).RatioAdelantado = New Double(5) {}
            Me.Meses(t1).RatioAtrasos = New Double(5) {}
        Next
        For t1 As Integer = 0 To MS.Length - 1
            Me.MS(t1) = New FechaMes
        Next
        For t1 As Integer = 0 To TRI.Length - 1
            Me.TRI(t1) = New DatosTrimestreA
            Me.TRI(t1).NumeroPagos = New Long(5) {}
            Me.TRI(t1).ImportePagos = New Double(5) {}
            Me.TRI(t1).RatioTotal = New Double(5) {}
            Me.TRI(t1).RatioAdelantado = New Double(5) {}
            Me.TRI(t1).NumeroLegal = New Long(5) {}
            Me.TRI(t1).ImporteLegal = New Double(5) {}
            Me.TRI(t1).NumeroAtrasos = New Long(5) {}
            Me.TRI(t1).ImporteAtrasos = New Double(5) {}
            Me.TRI(t1).ImporteAtrasadoPagado = New Double(5) {}
            Me.TRI(t1).RatioAtrasos = New Double(5) {}
        Next
        For t1 As Integer = 0 To Ft.Length - 1
            Me.Ft(t1) = New FechaTrimestre
        Next
        ' All 25 slots of the detail buffers are recreated, which covers the month indexes up to
        ' 24 and the quarter and other-year indexes up to 8.
        For t1 As Integer = 0 To SBPAV.Length - 1
            SBPAV(t1) = New StringBuilder
            SBPCA(t1) = New StringBuilder
            SBPPP(t1) = New StringBuilder
            SBPPFP(t1) = New StringBuilder
            SBFraNoPagadas(t1) = New StringBuilder
        Next

        Dim El_Array_Cuentas_Costes As String() = Split(Datos(1), ",") ''aqui se recojen las cuentas para calcular todas las de costes *********

        ' The day limit goes through Str and back through CLng. Str puts a leading space before
        ' non-negative numbers, which CLng accepts, and a fractional limit is rounded to a whole
        ' number of days.
        Dim DIASSTR As String = Str(Dias)
        Empresas(0) = Empresa
        ComunX(0) = GetComun(Empresa, DatosDir)
        ' The predecessor company's file name is read from the current company. When one is given,
        ' '.NST' is added if missing and its suffix is stored in ComunX(1). An empty name keeps
        ' the calculation to a single exercise.
        Empresas(1) = GetTotal("EMPRESA ANTERIOR", DatosDir, Empresa).Trim
        If Not String.IsNullOrEmpty(Empresas(1)) Then
            If Not Empresas(1).ToUpper.EndsWith(".NST") Then Empresas(1) += ".NST"
            ComunX(1) = GetComun(DatosDir & Empresas(1), DatosDir)
        End If
        ' The stored year gets '20' put in front; only the resulting year is used later, through
        ' YearEmpresaPrincipal.
        Ejercicios(0) = "20" & GetTotal("Año", DatosDir, Empresa)
        YearEmpresaPrincipal = CDbl(Ejercicios(0))
        Ejercicios(1) = (CLng(Ejercicios(0)) - 1).ToString
        EsTrimestral = If(Datos(4) = "1", True, False)
        Dim Inicio As String = AlriRia.MainMenu.SharedSubs.FechaInicio(DatosDir, Empresas(0))
        If EsTrimestral Then
            DIA1 = If(Datos(6).ToUpper = "TODOS", 0, CLng(Datos(6)))
            Dim fechainicio As Date = Inicio
            For i As Integer = 0 To 3 ''saca los cuatro trimestres con el principio y fin
                Ft(i).Inicio = fechainicio
                Ft(i).Fin = EndTrimestre(fechainicio)
                fechainicio = Ft(i).Fin.AddDays(1)
            Next
        End If
        ' Month mode: DIA1 is the month number from field 7, with 0 meaning every month; MS(1) to
        ' MS(12) are chained with EndMes in the same way, starting at FechaInicio.
        If Not EsTrimestral Then
            DIA1 = CLng(Datos(7))
            Dim fechames As Date = Inicio
            For i As Integer = 1 To 12 ''saca los meses hasta el final de año
                Me.MS(i).Inicio = fechames
                Me.MS(i).Fin = EndMes(fechames)
                fechames = Me.MS(i).Fin.AddDays(1)
            Next
        End If
        InformeDetallado = If(Datos(8) = "1", True, False)
        NoDesagregar = If(Datos(9) = "1", True, False)

        ' Textos(0) to Textos(2) label the three category rows and are reused for the pending
        ' rows; Textos(3) to Textos(5) are handed to AddPMPCE, AddROP and AddROPP.
        Textos(0) = K(2021)
        Textos(1) = K(2022)
        Textos(2) = K(2023)
        Textos(3) = K(2024)
        Textos(4) = K(2025)
        Textos(5) = K(2026)

        ' Plan is opened for the current company only; Extra and Extra2 are opened for each
        ' company present, and all must be open before the account loop, which reaches them
        ' through LoadFrasAdministracion and IsInmovilizado.
        OpenTable(Plan, Empresas(0), "PLANC", DatosDir)
        For t1 As Integer = 0 To Math.Min(1, Empresas.Length - 1)
            If Not String.IsNullOrEmpty(Empresas(t1)) Then
                Extra(t1) = New NSFileControl4.NSFile("", "", False)
                Extra2(t1) = New NSFileControl4.NSFile("", "", False)
                OpenTable(Extra(t1), Empresas(t1), "extra", DatosDir)
                OpenTable(Extra2(t1), Empresas(t1), "extra", DatosDir)
            End If
        Next

        ' Prefixes are handled in order, and their results go into TRI or Meses. The check reads
        ' the start of all text gathered so far, so the first result beginning with ERROR ends the
        ' calculation with that text.
        For Ct = 0 To UBound(El_Array_Cuentas_Costes)
            Info &= DoMorososAdministracion(El_Array_Cuentas_Costes(Ct), CLng(DIASSTR))
            If Left(Info, 5) = "ERROR" Then
                Return "ERROR: " & Info
            End If
        Next
        ' Tables are closed before formatting, since the report is built only from TRI, Meses and
        ' the buffers.
        For t1 As Integer = 0 To 1
            If Not String.IsNullOrEmpty(Empresas(t1)) Then
                Extra(t1).CloseDB()
                Extra2(t1).CloseDB()
            End If
        Next

        Plan.CloseDB()

        ' Four K entries are joined with commas and split again, so Trimestres(o) is the heading
        ' for quarter index o; a comma inside one of those texts would shift the headings.
        Trimestres = Split(K(2016) & "," & K(2017) & "," & K(2018) & "," & K(2019), ",")
        Dim NombreEmpresa As String = Mid$(Empresas(0), InStrRev(Empresas(0), "\") + 1)
        Dim EMP As String = Left$(NombreEmpresa, Len(NombreEmpresa) - 4)
        Dim Inicio1 As Long, Fin1 As Long
        If EsTrimestral Then
            If DIA1 = 0 Then
                Inicio1 = 0
                Fin1 = 3
            Else
                Inicio1 = DIA1 - 1
                Fin1 = DIA1 - 1
            End If
        Else
            If DIA1 = 0 Then
                Inicio1 = 1
                Fin1 = 12
            Else
                Inicio1 = DIA1
                Fin1 = DIA1
            End If
        End If

        If EsTrimestral Then
            ' Each quarter block prints a paid table for categories 0 to 2 and a pending table for
            ' categories 3 to 5, each closed by AddTotal. Then come the PMPCE, PMPi, ROP and ROPP
            ' figures with their formula lines and the explanatory K texts; '@PAGE' separates
            ' blocks but does not follow the last one.
            For o As Long = Inicio1 To Fin1
                If o > 0 Then Cadena.Append(vbNewLine)
                Cadena.Append("_" & Trimestres(o) & vbNewLine)
                Cadena.Append("*_" & K(2028) & vbTab & K(2029) & vbTab & K(2029) & vbTab & K(681) & vbTab & K(21) & vbTab & K(681) & vbTab & K(21) & vbNewLine)
                ' A fresh Total per table; AddLinea adds each row's counts and amounts into it
                ' before AddTotal prints them.
                Dim Total(3) As Double

                For Ct = 0 To 2
                    Cadena.Append(AddLinea(Textos(Ct), Ct, o, Total))
                Next
                Cadena.Append(AddTotal(Total) & vbNewLine & vbNewLine)
                Cadena.Append("*_" & K(2030) & vbTab & K(2029) & vbTab & K(2029) & vbTab & K(681) & vbTab & K(21) & vbTab & K(681) & vbTab & K(21) & vbNewLine)
                Dim Total2(3) As Double

                ' Pending rows 3 to 5 take the labels of paid rows 0 to 2 through Ct - 3.
                For Ct = 3 To 5
                    Cadena.Append(AddLinea(Textos(Ct - 3), Ct, o, Total2))
                Next
                Cadena.Append(AddTotal(Total2) & vbNewLine & vbNewLine)

                Cadena.Append("*" & K(2031) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddPMPCE(Textos(3), 3, o) & vbNewLine)
                Cadena.Append("PMPCE = ( ROP*ITPR + ROPP*ITPP) / ITPR+ITPP" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2278) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddPMPi(K(2035), 3, o) & vbNewLine)
                Cadena.Append("PMPi = ( ROPi*IPRi + ROPPi*IPPi ) / (IPRi+IPPi)" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2032) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddROP(Textos(4), 3, o) & vbNewLine)
                Cadena.Append("ROP = (" & K(2286) & "(NDP*IOP)) / ITPR" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2033) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddROPP(Textos(5), 3, o) & vbNewLine)
                Cadena.Append("ROPP = (" & K(2286) & "(NDPP*IOPP)) / ITPP" & vbNewLine & vbNewLine)
                Cadena.Append("*_" & K(2287) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2021) & ":   " & K(2282) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2022) & ":   " & K(2283) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2023) & ":   " & K(2284) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2279) & vbNewLine)
                Cadena.Append("*_" & K(2437) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)

                If o < Fin1 Then
                    Cadena.Append("@PAGE" & vbNewLine)
                End If
            Next
            ' The detailed quarterly report returns the detail lists instead of the tables. For
            ' each quarter index it joins the paid-within-limit, paid-late, pending-in-term and
            ' pending-overdue lists in that order, with headings for quarters 1 to 4 and then for
            ' invoices dated in another year.
            If InformeDetallado Then ''para sacar el informe detallado
                SBI0.Append(SBPAV(0).ToString & SBPCA(0).ToString & SBPPP(0).ToString & SBPPFP(0).ToString)
                SBI1.Append(SBPAV(1).ToString & SBPCA(1).ToString & SBPPP(1).ToString & SBPPFP(1).ToString)
                SBI2.Append(SBPAV(2).ToString & SBPCA(2).ToString & SBPPP(2).ToString & SBPPFP(2).ToString)
                SBI3.Append(SBPAV(3).ToString & SBPCA(3).ToString & SBPPP(3).ToString & SBPPFP(3).ToString)
                SBI4.Append(SBPAV(4).ToString & SBPCA(4).ToString & SBPPP(4).ToString & SBPPFP(4).ToString)
                SBI5.Append(SBPAV(5).ToString & SBPCA(5).ToString & SBPPP(5).ToString & SBPPFP(5).ToString)
                SBI6.Append(SBPAV(6).ToString & SBPCA(6).ToString & SBPPP(6).ToString & SBPPFP(6).ToString)
                SBI7.Append(SBPAV(7).ToString & SBPCA(7).ToString & SBPPP(7).ToString & SBPPFP(7).ToString)
                Dim RES As String = "_1 Trimestre" & vbNewLine & SBI0.ToString & "_2 Trimestre" & vbNewLine & SBI1.ToString & "_3 Trimestre" & vbNewLine &
                    SBI2.ToString & "_4 Trimestre" & vbNewLine & SBI3.ToString & vbNewLine
                RES = RES & "_Facturas del año anterior pagadas en trimestres de este año" & vbNewLine & "_1 Trimestre" & vbNewLine & SBI4.ToString & "_2 Trimestre" & vbNewLine & SBI5.ToString & "_3 Trimestre" & vbNewLine & SBI6.ToString & "_4 Trimestre" & vbNewLine & SBI7.ToString

                Return RES
            End If
            If InformeDetallado Then
                'Informe de morosos
                'Descripcion	Fecha	Fecha_Pago	Codigo	Nombre
                SBFraNoPagadasInforme.Clear()
                If SBFraNoPagadas(0).ToString <> "" Then
                    SBFraNoPagadasInforme.Append("_1 Trimestre Pagos de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(0).ToString)
                End If
                If SBFraNoPagadas(1).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_2 Trimestre Pagos de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(1).ToString)
                End If
                If SBFraNoPagadas(2).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_3 Trimestre Pagos de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(2).ToString)
                End If
                If SBFraNoPagadas(3).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_4 Trimestre Pagos de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(3).ToString)
                End If
                If SBFraNoPagadas(4).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_Otras facturas con fechas no procesables no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(4).ToString)
                End If
                If SBFraNoPagadas(5).ToString <> "" Then
                    SBFraNoPagadasInforme.Append("_1 Trimestre Pagos año anterior de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(0).ToString)
                End If
                If SBFraNoPagadas(6).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_2 Trimestre Pagos año anterior de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(1).ToString)
                End If
                If SBFraNoPagadas(7).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_3 Trimestre Pagos año anterior de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(2).ToString)
                End If
                If SBFraNoPagadas(8).ToString <> "" Then
                    SBFraNoPagadasInforme.Append(vbNewLine & "_4 Trimestre Pagos año anterior de facturas no encontrados" & vbNewLine)
                    SBFraNoPagadasInforme.Append(SBFraNoPagadas(3).ToString)
                End If

                If SBFraNoPagadasInforme.ToString <> "" Then
                    Return SBFraNoPagadasInforme.ToString
                End If
            End If
            ' Without the detailed flag the result is the summary text built in Cadena.
            If InformeDetallado And Trim(CUENTASFACTURAS.ToString) <> "" Then
                Return CUENTASFACTURAS.ToString
            Else
                Return Cadena.ToString
            End If
        Else ''los que son por meses teno el no desagregar hasta arriba
            ' Month blocks mirror the quarter ones, using Meses(o) and the month variants of the
            ' helpers. A blank line goes before every month above 1, including a single requested
            ' month.
            For o As Long = Inicio1 To Fin1
                If o > 1 Then Cadena.Append(vbNewLine)
                Cadena.Append("_Mes " & o & vbNewLine)
                Cadena.Append("*_Pagos realizados en el mes " & vbTab & K(2029) & vbTab & K(2029) & vbTab & K(681) & vbTab & K(21) & vbTab & K(681) & vbTab & K(21) & vbNewLine)
                Dim Total(3) As Double

                For Ct = 0 To 2
                    Cadena.Append(AddLineaMes(Textos(Ct), Ct, o, Total))
                Next
                Cadena.Append(AddTotal(Total) & vbNewLine & vbNewLine)
                Cadena.Append("*_Pendientes de pago al final del mes" & vbTab & K(2029) & vbTab & K(2029) & vbTab & K(681) & vbTab & K(21) & vbTab & K(681) & vbTab & K(21) & vbNewLine)
                Dim Total2(3) As Double
                For Ct = 3 To 5
                    Cadena.Append(AddLineaMes(Textos(Ct - 3), Ct, o, Total2))
                Next
                Cadena.Append(AddTotal(Total2) & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2031) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddPMPCEMes(Textos(3), 3, o) & vbNewLine)
                Cadena.Append("PMPCE = ( ROP*ITPR + ROPP*ITPP) / ITPR+ITPP" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2278) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddPMPiMes(K(2035), 3, o) & vbNewLine)
                Cadena.Append("PMPi = ( ROPi*IPRi + ROPPi*IPPi ) / (IPRi+IPPi)" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2032) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddROPMes(Textos(4), 3, o) & vbNewLine)
                Cadena.Append("ROP = (" & K(2286) & "(NDP*IOP)) / ITPR" & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2033) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append(AddROPPMes(Textos(5), 3, o) & vbNewLine)
                Cadena.Append("ROPP = (" & K(2286) & "(NDPP*IOPP)) / ITPP" & vbNewLine & vbNewLine)
                Cadena.Append("*_" & K(2287) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2021) & ":   " & K(2282) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2022) & ":   " & K(2283) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                Cadena.Append("*" & K(2023) & ":   " & K(2284) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine & vbNewLine)
                Cadena.Append("*" & K(2279) & vbNewLine)
                Cadena.Append("*_" & K(2437) & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbNewLine)
                If o < Fin1 Then
                    Cadena.Append("@PAGE" & vbNewLine)
                End If
            Next
            Return Cadena.ToString
        End If
    End Function


    ''' <summary>
    ''' Builds one table row for category x of quarter Trimestre. The first figure is the
    ''' amount-weighted days, |RatioTotal / ImportePagos|, and the second the average days past the
    ''' limit among late items, |RatioAtrasos / ImporteAtrasos|; each is 0 when its amount is 0.
    ''' Example: ImportePagos 1000 with RatioTotal 30000 shows 30. The in-term count and amount and
    ''' the late count and paid amount follow and are added into Total.
    ''' </summary>
    Public Function AddLinea(Descripcion As String, x As Integer, Trimestre As Long, Total() As Double) As String
        Dim RatioAdelantado As Double, RatioAtrasos As Double
        If TRI(Trimestre).ImportePagos(x) <> 0 Then RatioAdelantado = Math.Abs(TRI(Trimestre).RatioTotal(x) / TRI(Trimestre).ImportePagos(x))
        If TRI(Trimestre).ImporteAtrasos(x) <> 0 Then RatioAtrasos = Math.Abs(TRI(Trimestre).RatioAtrasos(x) / TRI(Trimestre).ImporteAtrasos(x))
        Dim TL As String = Descripcion & vbTab &
            RoundD(RatioAdelantado, 2) & vbTab & RoundD(RatioAtrasos, 2) & vbTab &
            TRI(Trimestre).NumeroLegal(x) & vbTab & NSFormat(Math.Abs(TRI(Trimestre).ImporteLegal(x)), "###,###,###.00") & vbTab & TRI(Trimestre).NumeroAtrasos(x) & vbTab & NSFormat(Math.Abs(TRI(Trimestre).ImporteAtrasadoPagado(x)), "###,###,###.00") & vbNewLine
        Total(0) += TRI(Trimestre).NumeroLegal(x)
        Total(1) += Math.Abs(TRI(Trimestre).ImporteLegal(x))
        Total(2) += TRI(Trimestre).NumeroAtrasos(x)
        Total(3) += Math.Abs(TRI(Trimestre).ImporteAtrasadoPagado(x))
        Return TL
    End Function
    ''' <summary>
    ''' Combines the paid side, slots 0 to 2, with the pending side, slots 3 to 5. Each side is its
    ''' summed ratio over its summed amount, and the two are weighted by their absolute amounts.
    ''' Example: paid 1000 with ratio 20000 (20 days) and pending 500 with ratio 20000 (40 days)
    ''' give (20·1000 + 40·500) / 1500 = 26.67. With every amount at 0 the result is 0.
    ''' </summary>
    Public Function AddPMPCE(Descripcion As String, x As Long, Trimestre As Long) As String
        Dim PMPCeA As Double, PMPcEI As Double
        Dim RatioAtrasos As Double = TRI(Trimestre).RatioTotal(0) + TRI(Trimestre).RatioTotal(1) + TRI(Trimestre).RatioTotal(2)
        Dim RatioAtrasosTotalA As Double = TRI(Trimestre).ImportePagos(0) + TRI(Trimestre).ImportePagos(1) + TRI(Trimestre).ImportePagos(2)
        If RatioAtrasos <> 0 And RatioAtrasosTotalA <> 0 Then PMPCeA = RatioAtrasos / RatioAtrasosTotalA
        Dim RatioAtrasosTotalI As Double = TRI(Trimestre).ImportePagos(3) + TRI(Trimestre).ImportePagos(4) + TRI(Trimestre).ImportePagos(5)
        Dim RatioAtrasosI As Double = TRI(Trimestre).RatioTotal(3) + TRI(Trimestre).RatioTotal(4) + TRI(Trimestre).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then PMPcEI = RatioAtrasosI / RatioAtrasosTotalI

        Dim PMPCe As Double
        If PMPCeA = 0 And RatioAtrasosTotalA = 0 And PMPcEI = 0 And RatioAtrasosTotalI = 0 Then
            PMPCe = 0
        ElseIf PMPCeA <> 0 And RatioAtrasosTotalA = 0 And PMPcEI = 0 And RatioAtrasosTotalI = 0 Then
            PMPCe = PMPCeA
        Else
            PMPCe = (Math.Abs(PMPCeA) * Math.Abs(RatioAtrasosTotalA) + Math.Abs(PMPcEI) * Math.Abs(RatioAtrasosTotalI)) / (Math.Abs(RatioAtrasosTotalA) + Math.Abs(RatioAtrasosTotalI))
        End If
        Return RoundD(PMPCe, 2).ToString
    End Function
    ''' <summary>
    ''' Same weighting as AddPMPCE, but the paid side uses RatioAdelantado over the absolute paid
    ''' amount. Both sides are rounded to two decimals before weighting, so the result can differ
    ''' slightly from weighting unrounded figures.
    ''' </summary>
    Public Function AddPMPi(Descripcion As String, x As Long, Trimestre As Long) As String
        Dim PMPCeATotal As Double
        Dim RatioAtrasos As Double = TRI(Trimestre).RatioAdelantado(0) + TRI(Trimestre).RatioAdelantado(1) + TRI(Trimestre).RatioAdelantado(2)
        Dim RatioAtrasosTotalA As Double = TRI(Trimestre).ImportePagos(0) + TRI(Trimestre).ImportePagos(1) + TRI(Trimestre).ImportePagos(2)
        If RatioAtrasos <> 0 And RatioAtrasosTotalA <> 0 Then
            PMPCeATotal = RatioAtrasos / Math.Abs(RatioAtrasosTotalA)
        Else
            PMPCeATotal = 0
        End If
        PMPCeATotal = RoundD(PMPCeATotal, 2)

        Dim PMPCeA As Double
        Dim RatioAtrasosTotalI As Double = TRI(Trimestre).ImportePagos(3) + TRI(Trimestre).ImportePagos(4) + TRI(Trimestre).ImportePagos(5)
        Dim RatioAtrasosI As Double = TRI(Trimestre).RatioTotal(3) + TRI(Trimestre).RatioTotal(4) + TRI(Trimestre).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then
            PMPCeA = RatioAtrasosI / RatioAtrasosTotalI
        Else
            PMPCeA = 0
        End If
        PMPCeA = RoundD(PMPCeA, 2)
        Dim A3 As Double = PMPCeATotal * Math.Abs(RatioAtrasosTotalA) + Math.Abs(PMPCeA) * Math.Abs(RatioAtrasosTotalI)
        Dim A4 As Double = Math.Abs(RatioAtrasosTotalA) + Math.Abs(RatioAtrasosTotalI)
        Dim PMPCeTotal As String
        PMPCeTotal = (A3 / A4).ToString
        PMPCeTotal = RoundD(CDbl(PMPCeTotal), 2).ToString
        Return PMPCeTotal
    End Function
    ''' <summary>
    ''' Paid-side ratio on its own: the summed RatioAdelantado of slots 0 to 2 over the absolute
    ''' summed paid amount, rounded to two decimals, or 0 when either sum is 0.
    ''' </summary>
    Public Function AddROP(Descripcion As String, x As Long, Trimestre As Long) As String
        Dim PMPCeATotal2 As Double
        Dim RatioAtrasos2 As Double = TRI(Trimestre).RatioAdelantado(0) + TRI(Trimestre).RatioAdelantado(1) + TRI(Trimestre).RatioAdelantado(2)
        Dim RatioAtrasosTotalA2 As Double = TRI(Trimestre).ImportePagos(0) + TRI(Trimestre).ImportePagos(1) + TRI(Trimestre).ImportePagos(2)
        If RatioAtrasos2 <> 0 And RatioAtrasosTotalA2 <> 0 Then PMPCeATotal2 = RatioAtrasos2 / Math.Abs(RatioAtrasosTotalA2)
        Return RoundD(PMPCeATotal2, 2).ToString
    End Function
    ''' <summary>
    ''' Pending-side ratio on its own: the summed RatioTotal of slots 3 to 5 over the summed pending
    ''' amount, as a positive value rounded to two decimals, or 0 when either sum is 0.
    ''' </summary>
    Public Function AddROPP(Descripcion As String, x As Long, Trimestre As Long) As String
        Dim Total As String
        Dim ROPP As Double
        Dim RatioAtrasosTotalI As Double = TRI(Trimestre).ImportePagos(3) + TRI(Trimestre).ImportePagos(4) + TRI(Trimestre).ImportePagos(5)
        Dim RatioAtrasosI As Double = TRI(Trimestre).RatioTotal(3) + TRI(Trimestre).RatioTotal(4) + TRI(Trimestre).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then
            ROPP = RatioAtrasosI / RatioAtrasosTotalI
        Else
            ROPP = 0
        End If

        Total = RoundD(Math.Abs(ROPP), 2).ToString
        Return Total
    End Function
    ''' <summary>
    ''' Month counterpart of AddLinea over Meses(ElMes), with the same columns and the same
    ''' additions to Total.
    ''' </summary>
    Public Function AddLineaMes(Descripcion As String, x As Integer, ElMes As Long, Total() As Double) As String
        Dim RatioAdelantado As Double, RatioAtrasos As Double
        'en vez de controla el vencimiento se controla el pago
        If Meses(ElMes).ImportePagos(x) <> 0 Then RatioAdelantado = Math.Abs(Meses(ElMes).RatioTotal(x) / Meses(ElMes).ImportePagos(x))
        If Meses(ElMes).ImporteAtrasos(x) <> 0 Then RatioAtrasos = Math.Abs(Meses(ElMes).RatioAtrasos(x) / Meses(ElMes).ImporteAtrasos(x))
        Dim TL As String = Descripcion & vbTab &
            RoundD(RatioAdelantado, 2) & vbTab & RoundD(RatioAtrasos, 2) & vbTab &
            Meses(ElMes).NumeroLegal(x) & vbTab & NSFormat(Math.Abs(Meses(ElMes).ImporteLegal(x)), "###,###,###.00") & vbTab & Meses(ElMes).NumeroAtrasos(x) & vbTab &
            NSFormat(Math.Abs(Meses(ElMes).ImporteAtrasadoPagado(x)), "###,###,###.00") & vbNewLine

        Total(0) += Meses(ElMes).NumeroLegal(x)
        Total(1) += Math.Abs(Meses(ElMes).ImporteLegal(x))
        Total(2) += Meses(ElMes).NumeroAtrasos(x)
        Total(3) += Math.Abs(Meses(ElMes).ImporteAtrasadoPagado(x))

        Return TL
    End Function
    ''' <summary>
    ''' Totals row: counts are printed without decimals and amounts with two. The label plus two
    ''' tabs leaves the two ratio columns empty, so each total sits under its count or amount
    ''' column.
    ''' </summary>
    Public Function AddTotal(Total() As Double) As String
        Dim L As New System.Text.StringBuilder, t As Integer
        L.Append("*Total" & vbTab & vbTab)
        For t = 0 To 3
            Select Case t
                Case 0, 2
                    L.Append(vbTab & NSFormat(Total(t), "###,###,###"))
                Case 1, 3
                    L.Append(vbTab & NSFormat(Total(t), "###,###,###.00"))
            End Select
        Next
        Return L.ToString
    End Function
    ''' <summary>
    ''' Month counterpart of AddPMPCE over Meses(ElMes), with the same weighting and the same zero
    ''' cases.
    ''' </summary>
    Public Function AddPMPCEMes(Descripcion As String, x As Long, ElMes As Long) As String
        Dim PMPCeA As Double, PMPcEI As Double
        Dim RatioAtrasos As Double = Meses(ElMes).RatioTotal(0) + Meses(ElMes).RatioTotal(1) + Meses(ElMes).RatioTotal(2)
        Dim RatioAtrasosTotalA As Double = Meses(ElMes).ImportePagos(0) + Meses(ElMes).ImportePagos(1) + Meses(ElMes).ImportePagos(2)
        If RatioAtrasos <> 0 And RatioAtrasosTotalA <> 0 Then PMPCeA = RatioAtrasos / RatioAtrasosTotalA
        Dim RatioAtrasosTotalI As Double = Meses(ElMes).ImportePagos(3) + Meses(ElMes).ImportePagos(4) + Meses(ElMes).ImportePagos(5)
        Dim RatioAtrasosI As Double = Meses(ElMes).RatioTotal(3) + Meses(ElMes).RatioTotal(4) + Meses(ElMes).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then PMPcEI = RatioAtrasosI / RatioAtrasosTotalI

        Dim PMPCe As Double
        If PMPCeA = 0 And RatioAtrasosTotalA = 0 And PMPcEI = 0 And RatioAtrasosTotalI = 0 Then
            PMPCe = 0
        ElseIf PMPCeA <> 0 And RatioAtrasosTotalA = 0 And PMPcEI = 0 And RatioAtrasosTotalI = 0 Then
            PMPCe = PMPCeA
        Else
            PMPCe = (Math.Abs(PMPCeA) * Math.Abs(RatioAtrasosTotalA) + Math.Abs(PMPcEI) * Math.Abs(RatioAtrasosTotalI)) / (Math.Abs(RatioAtrasosTotalA) + Math.Abs(RatioAtrasosTotalI))
        End If
        Return RoundD(PMPCe, 2).ToString
    End Function
    ''' <summary>
    ''' Month counterpart of AddPMPi, which also rounds both sides before weighting.
    ''' </summary>
    Public Function AddPMPiMes(Descripcion As String, x As Long, ElMes As Long) As String
        Dim PMPCeATotal As Double
        Dim RatioAtrasos As Double = Meses(ElMes).RatioAdelantado(0) + Meses(ElMes).RatioAdelantado(1) + Meses(ElMes).RatioAdelantado(2)
        Dim RatioAtrasosTotalA As Double = Meses(ElMes).ImportePagos(0) + Meses(ElMes).ImportePagos(1) + Meses(ElMes).ImportePagos(2)
        If RatioAtrasos <> 0 And RatioAtrasosTotalA <> 0 Then
            PMPCeATotal = RatioAtrasos / Math.Abs(RatioAtrasosTotalA)
        Else
            PMPCeATotal = 0
        End If
        PMPCeATotal = RoundD(PMPCeATotal, 2)

        Dim PMPCeA As Double

        Dim RatioAtrasosTotalI As Double = Meses(ElMes).ImportePagos(3) + Meses(ElMes).ImportePagos(4) + Meses(ElMes).ImportePagos(5)
        Dim RatioAtrasosI As Double = Meses(ElMes).RatioTotal(3) + Meses(ElMes).RatioTotal(4) + Meses(ElMes).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then
            PMPCeA = RatioAtrasosI / RatioAtrasosTotalI
        Else
            PMPCeA = 0
        End If
        PMPCeA = RoundD(PMPCeA, 2)
        Dim A3 As Double = PMPCeATotal * Math.Abs(RatioAtrasosTotalA) + Math.Abs(PMPCeA) * Math.Abs(RatioAtrasosTotalI)
        Dim A4 As Double = Math.Abs(RatioAtrasosTotalA) + Math.Abs(RatioAtrasosTotalI)
        Dim PMPCeTotal As String
        PMPCeTotal = (A3 / A4).ToString
        PMPCeTotal = RoundD(CDbl(PMPCeTotal), 2).ToString
        Return PMPCeTotal
    End Function

    ''' <summary>
    ''' Month counterpart of AddROPP; the positive value is returned without rounding.
    ''' </summary>
    Public Function AddROPPMes(Descripcion As String, x As Long, ElMes As Long) As String
        Dim Total As String

        Dim ROPP As Double
        Dim RatioAtrasosTotalI As Double = Meses(ElMes).ImportePagos(3) + Meses(ElMes).ImportePagos(4) + Meses(ElMes).ImportePagos(5)
        Dim RatioAtrasosI As Double = Meses(ElMes).RatioTotal(3) + Meses(ElMes).RatioTotal(4) + Meses(ElMes).RatioTotal(5)
        If RatioAtrasosTotalI <> 0 And RatioAtrasosI <> 0 Then
            ROPP = RatioAtrasosI / RatioAtrasosTotalI
        Else
            ROPP = 0
        End If

        Total = Math.Abs(ROPP).ToString
        Return Total
    End Function
    ''' <summary>
    ''' Month counterpart of AddROP; the positive value of the paid-side ratio is returned without
    ''' rounding.
    ''' </summary>
    Public Function AddROPMes(Descripcion As String, x As Long, ElMes As Long) As String
        Dim Total As String

        Dim ROPP As Double
        Dim RatioAtrasos As Double = Meses(ElMes).RatioAdelantado(0) + Meses(ElMes).RatioAdelantado(1) + Meses(ElMes).RatioAdelantado(2)
        Dim RatioAtrasosTotalA As Double = Meses(ElMes).ImportePagos(0) + Meses(ElMes).ImportePagos(1) + Meses(ElMes).ImportePagos(2)

        If RatioAtrasos <> 0 And RatioAtrasosTotalA <> 0 Then
            ROPP = RatioAtrasos / Math.Abs(RatioAtrasosTotalA)
        Else
            ROPP = 0
        End If

        Total = Math.Abs(ROPP).ToString
        Return Total
    End Function

    ''' <summary>
    ''' Normal PMP. Request fields: 1 the comma-separated account prefixes, 2 the day limit, 3 '1'
    ''' for the advanced report. It follows the predecessor chain up to two levels, opens the
    ''' tables, and matches invoices to payments per account for the current company and the
    ''' previous one. It then prints the PMPP, ROP and ROPP figures, counts, on-time percentages and
    ''' totals side by side, current exercise first.
    ''' </summary>
    Public Function Calculo_PMP_Normal(Losdatos As String) As String
        Dim Planc As New NSFileControl4.NSFile("", "", False), Planc2 As New NSFileControl4.NSFile("", "", False),
            Cadena As New System.Text.StringBuilder
        Dim Ct As Integer
        'carga los datos pasados por web
        Dim Datos As String() = Split(Losdatos, "|")
        Dim Dias As Double = Datos(2)
        Dim PlanD As String = ""
        Dim EMP As String = ""
        Try
            Empresas(0) = Empresa
            ComunX(0) = GetComun(Empresa, DatosDir)
            Empresas(1) = GetTotal("EMPRESA ANTERIOR", DatosDir, Empresa)
            If Trim(Empresas(1)) <> "" Then
                If Right$(Trim(Empresas(1).ToUpper), 4) <> ".NST" Then Empresas(1) = Trim(Empresas(1)) & ".NST"
                ComunX(1) = GetComun(DatosDir & Empresas(1), DatosDir)
            End If
            ' The second level is looked up only when a first predecessor exists, by reading
            ' EMPRESA ANTERIOR from that predecessor.
            If Trim(Empresas(1)) <> "" Then
                Empresas(2) = GetTotal("EMPRESA ANTERIOR", DatosDir, Empresas(1))
                If Trim(Empresas(2)) <> "" Then
                    If Right$(Trim(Empresas(2).ToUpper), 4) <> ".NST" Then Empresas(2) = Trim(Empresas(2)) & ".NST"
                    ComunX(2) = GetComun(DatosDir & Empresas(2), DatosDir)
                End If
            End If
            Dim Ejercicios(2) As String
            Ejercicios(0) = "20" & GetTotal("Año", DatosDir, Empresa)
            Ejercicios(1) = CLng(Ejercicios(0)) - 1
            Ejercicios(2) = CLng(Ejercicios(0)) - 2

            SBInforme0.Clear()
            SBInforme1.Clear()
            SBInforme2.Clear()
            ' NumDiasPago becomes the on-time limit for CheckCta and CheckCtapasado. Counters and
            ' report buffers are reset here, but Datos and DATOS2 are not, so their totals add to
            ' whatever they already hold.
            NumDiasPago = Datos(2)
            NumTotalFras = 0
            NumTotalFras2 = 0
            NumFrasPagadasATiempo = 0
            NumFrasPagadasATiempo2 = 0
            ImporteTotal = 0
            ImporteTotal2 = 0
            ImportePagadoATiempo = 0
            ImportePagadoATiempo2 = 0
            ' The advanced flag is only set to True here; any other value leaves it as it was.
            If Datos(3) = "1" Then SacarInformeAvanzado = True

            Dim Textos(5) As String

            Textos(0) = "Aprovisionamiento y otros gastos de explotación"
            Textos(1) = "Adquisiciones de inmovilizado material e intangible"
            Textos(2) = "Sin desagregar"
            Textos(3) = "PMPCE"
            Textos(4) = "ROP"
            Textos(5) = "ROPP"

            Dim InicioEjercicioAnterior As String = AlriRia.MainMenu.SharedSubs.FechaInicio(DatosDir, Empresa)

            Dim Cuentas3 As String()

            Cuentas3 = Split(Datos(1), ",")

            ' Tables must be open before the account loop: DoMorosos walks PlanPA and LoadFras
            ' reads ExtraPA_0, while DoMorosos2 walks Plan2PA and LoadFras2 reads ExtraPA_1.
            OpenTable(PlanPA, Empresas(0), "Planc", DatosDir)
            If Trim(Empresas(1)) <> "" Then
                OpenTable(Plan2PA, Empresas(1), "Planc", DatosDir)
            End If
            OpenTable(ExtraPA_0, Empresas(0), "Extra", DatosDir)
            OpenTable(Extra2PA_0, Empresas(0), "Extra", DatosDir)

            If Trim(Empresas(1)) <> "" Then
                OpenTable(ExtraPA_1, Empresas(1), "Extra", DatosDir)
                OpenTable(Extra2PA_1, Empresas(1), "Extra", DatosDir)
            End If
            If Trim(Empresas(2)) <> "" Then
                OpenTable(ExtraPA_2, Empresas(2), "Extra", DatosDir)
                OpenTable(Extra2PA_2, Empresas(2), "Extra", DatosDir)
            End If

            ' Each prefix is matched for the current company and, if there is a predecessor, for
            ' it too. The printed figures come from Datos, DATOS2 and the counters that these
            ' calls fill.
            For Ct = 0 To UBound(Cuentas3)
                EMP += DoMorosos(Cuentas3(Ct), "A", Dias)
                If Trim(Empresas(1)) <> "" Then
                    PlanD += DoMorosos2(Cuentas3(Ct), "A")
                End If
            Next

            Dim NombreEmpresa As String = Mid$(Empresas(0), InStrRev(Empresas(0), "\") + 1)
            Dim EMP2 As String = Left$(NombreEmpresa, Len(NombreEmpresa) - 4)
            Dim Inicio As String = Right$(AlriRia.MainMenu.SharedSubs.FechaInicio(DatosDir, Empresa), 2)
            If Trim(Empresas(1)) <> "" Then
                Dim Fin As String = Right$(FechaFin(DatosDir, Empresas(1)), 2)
            End If
            Cadena.Append(vbNewLine)
            Cadena.Append("Período Medio de Pagos a Proveedores" & vbTab & AddPMPP() & vbTab & vbTab & ADDPMPP2() & vbTab)
            Cadena.Append(vbNewLine)
            Cadena.Append(K(2032) & vbTab & AddROP() & vbTab & vbTab & AddROP2() & vbTab)
            Cadena.Append(vbNewLine)
            Cadena.Append(K(2033) & vbTab & AddROPP() & vbTab & vbTab & AddROPP2() & vbTab)
            Cadena.Append(vbNewLine)
            Cadena.Append("*" & vbTab & K(21) & vbTab & vbTab & K(21) & vbTab)
            Cadena.Append(vbNewLine)

            Cadena.Append("Total facturas" & vbTab & NumTotalFras & vbTab & vbTab & NumTotalFras2)
            Cadena.Append(vbNewLine)
            Cadena.Append("Total importe facturas" & vbTab & ImporteTotal & vbTab & vbTab & ImporteTotal2 & vbTab)
            Cadena.Append(vbNewLine)

            Cadena.Append("Total facturas pagadas a tiempo" & vbTab & NumFrasPagadasATiempo & vbTab & vbTab &
                          NumFrasPagadasATiempo2)
            Cadena.Append(vbNewLine)

            Cadena.Append("Total importe facturas pagadas a tiempo" & vbTab & ImportePagadoATiempo & vbTab & vbTab &
                           ImportePagadoATiempo2 & vbTab)
            Cadena.Append(vbNewLine)
            Dim D5 As Double
            ' On-time percentage per exercise: the on-time count over the total count times 100,
            ' rounded to two decimals; an exercise with no invoices shows 0. Example: 8 of 10
            ' gives 80.
            If NumFrasPagadasATiempo < 1 And NumTotalFras < 1 Then
                If NumFrasPagadasATiempo2 < 1 And NumTotalFras2 < 1 Then
                    Cadena.Append("% facturas pagadas a tiempo" & vbTab & "0" & vbTab & vbTab & "0")
                Else
                    D5 = (NumFrasPagadasATiempo2 / NumTotalFras2) * 100
                    Cadena.Append("% facturas pagadas a tiempo" & vbTab & "0" & vbTab & vbTab & RoundD(D5, 2))
                End If
            Else
                Dim D4 As Double = (NumFrasPagadasATiempo / NumTotalFras) * 100
                If NumFrasPagadasATiempo2 < 1 And NumTotalFras2 < 1 Then
                    Cadena.Append("% facturas pagadas a tiempo" & vbTab & vbTab & RoundD(D4, 2) & vbTab & vbTab & 0)

                Else
                    D5 = (NumFrasPagadasATiempo2 / NumTotalFras2) * 100
                    Cadena.Append("% facturas pagadas a tiempo" & vbTab & RoundD(D4, 2) & vbTab & vbTab & RoundD(D5, 2))

                End If
            End If
            Cadena.Append(vbNewLine)
            Cadena.Append("Total pagos Realizados" & vbTab & AddTPR() & vbTab & vbTab & AddTPR2() & vbTab)
            Cadena.Append(vbNewLine)
            Cadena.Append("Total Pagos Pendientes" & vbTab & AddTPP() & vbTab & vbTab & AddTPP2() & vbTab)
            Cadena.Append(vbNewLine)
            Cadena.Append(vbNewLine)
            Cadena.Append("*_Basado en el BOE-A-2016-1112 y BOE-A-2022-15818" & vbTab & vbTab & vbTab & vbTab & vbNewLine & vbNewLine)
            Cadena.Append("*_Desglose de la información utilizada" & vbNewLine & vbNewLine)
            Cadena.Append("PMPP = (ROP*ITPR) + (ROPP*ITPP)" & vbNewLine)
            Cadena.Append(PMPPInfo() & vbNewLine)
            Cadena.Append("_" & vbNewLine & vbNewLine)
            Cadena.Append("ROP = SUM(NDP*IOP) / ITPR" & vbNewLine)
            Cadena.Append(ROPInfo() & vbNewLine)
            Cadena.Append("_" & vbNewLine)
            Cadena.Append("ROPP = SUM(NDPP*IOPP) / ITPP" & vbNewLine)
            Cadena.Append(ROPPInfo() & vbNewLine)
            Cadena.Append("_" & vbNewLine & vbNewLine)
            Cadena.Append("*_Glosario de Términos" & vbNewLine)
            Cadena.Append("PMPP = Periodo Medio de Pago a Proveedores" & vbNewLine)
            Cadena.Append("ROP = Ratio Operaciones Pagadas" & vbNewLine)
            Cadena.Append("ITPR = Importe Total Pagos Realizados" & vbNewLine)
            Cadena.Append("ROPP = Ratio Operaciones Pendientes de Pago" & vbNewLine)
            Cadena.Append("ITPP = Importe Total Pagos Pendientes" & vbNewLine)
            Cadena.Append("NDP = Número de Días de Pago" & vbNewLine)
            Cadena.Append("IOPP = Importe de la Operación Pagada" & vbNewLine)
            Cadena.Append("NDPP = Número de Días Pendientes de Pago" & vbNewLine)
            Cadena.Append("IOPP = Importe Total de Pagos Pendientes" & vbNewLine)

            Return Cadena.ToString
        Catch ex As Exception
            Return ex.Message
        Finally
            PlanPA.CloseDB()
            Plan2PA.CloseDB()
            ExtraPA_0.CloseDB()
            ExtraPA_1.CloseDB()
            ExtraPA_2.CloseDB()
            Extra2PA_0.CloseDB()
            Extra2PA_1.CloseDB()
            Extra2PA_2.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' PMPP for the current exercise. RatioA is the amount-weighted days of paid invoices (slot 0)
    ''' and RatioP that of unpaid ones (slot 1); they are combined weighted by the paid amount and
    ''' the absolute pending amount. Example: paid 1000 with ratio 30000 (30 days) and pending 500
    ''' with ratio 50000 (100 days) give (30·1000 + 100·500) / 1500 = 53.33. A zero numerator gives
    ''' 0.
    ''' </summary>
    Public Function AddPMPP() As Double
        Dim RatioA, RatioP As Double
        If Datos.RatioTotal(0) <> 0 And Datos.ImportePagos(0) <> 0 Then
            RatioA = Datos.RatioTotal(0) / Datos.ImportePagos(0)
        Else
            RatioA = 0
        End If
        If Datos.RatioTotal(1) <> 0 And Datos.ImportePagos(1) <> 0 Then
            RatioP = Datos.RatioTotal(1) / Datos.ImportePagos(1)
        Else
            RatioP = 0
        End If
        Dim PMPP As Double
        If RatioA * Datos.ImportePagos(0) + RatioP * Math.Abs(Datos.ImportePagos(1)) <> 0 Then
            PMPP = ((RatioA * Datos.ImportePagos(0)) + (RatioP * Math.Abs(Datos.ImportePagos(1)))) / (Datos.ImportePagos(0) + Math.Abs(Datos.ImportePagos(1)))
        Else
            PMPP = 0
        End If

        PMPP = RoundD(PMPP, 2)
        Return PMPP
    End Function
    ''' <summary>
    ''' The same PMPP calculation over DATOS2 for the previous exercise.
    ''' </summary>
    Public Function ADDPMPP2() As Double
        Dim RatioA2, RatioP2 As Double
        If DATOS2.RatioTotal(0) <> 0 And DATOS2.ImportePagos(0) <> 0 Then
            RatioA2 = DATOS2.RatioTotal(0) / DATOS2.ImportePagos(0)
        Else
            RatioA2 = 0
        End If
        If DATOS2.RatioTotal(1) <> 0 And DATOS2.ImportePagos(1) <> 0 Then
            RatioP2 = DATOS2.RatioTotal(1) / DATOS2.ImportePagos(1)
        Else
            RatioP2 = 0
        End If
        Dim PMPP2 As Double
        If RatioA2 * DATOS2.ImportePagos(0) + RatioP2 * Math.Abs(DATOS2.ImportePagos(1)) <> 0 Then
            PMPP2 = ((RatioA2 * DATOS2.ImportePagos(0)) + (RatioP2 * Math.Abs(DATOS2.ImportePagos(1)))) / (DATOS2.ImportePagos(0) + Math.Abs(DATOS2.ImportePagos(1)))
        Else
            PMPP2 = 0
        End If
        PMPP2 = RoundD(PMPP2, 2)
        Return PMPP2
    End Function
    ''' <summary>
    ''' ROP: the amount-weighted days of paid invoices, RatioTotal(0) over ImportePagos(0), rounded
    ''' to two decimals, or 0 when either is 0.
    ''' </summary>
    Public Function AddROP() As Double
        Dim ROP As Double
        If Datos.RatioTotal(0) <> 0 And Datos.ImportePagos(0) <> 0 Then
            ROP = RoundD(Datos.RatioTotal(0) / Datos.ImportePagos(0), 2)
        Else
            ROP = 0
        End If
        Return ROP
    End Function
    ''' <summary>
    ''' Previous-exercise ROP from DATOS2.
    ''' </summary>
    Public Function AddROP2() As Double
        Dim ROP2 As Double
        If DATOS2.RatioTotal(0) <> 0 And DATOS2.ImportePagos(0) <> 0 Then
            ROP2 = RoundD(DATOS2.RatioTotal(0) / DATOS2.ImportePagos(0), 2)
        Else
            ROP2 = 0
        End If
        Return ROP2
    End Function
    ''' <summary>
    ''' ROPP: RatioTotal(1) over ImportePagos(1). Both sums take each unpaid amount with its sign,
    ''' so the sign cancels: one invoice of -200 at 91 days gives -18200 / -200 = 91.
    ''' </summary>
    Public Function AddROPP() As Double
        Dim ROPP As Double
        If Datos.RatioTotal(1) <> 0 And Datos.ImportePagos(1) <> 0 Then
            ROPP = RoundD(Datos.RatioTotal(1) / Datos.ImportePagos(1), 2)
        Else
            ROPP = 0
        End If
        Return ROPP
    End Function
    ''' <summary>
    ''' Previous-exercise ROPP from DATOS2.
    ''' </summary>
    Public Function AddROPP2() As Double
        Dim ROPP2 As Double
        If DATOS2.RatioTotal(1) <> 0 And DATOS2.ImportePagos(1) <> 0 Then
            ROPP2 = RoundD(DATOS2.RatioTotal(1) / DATOS2.ImportePagos(1), 2)
        Else
            ROPP2 = 0
        End If
        Return ROPP2
    End Function
    ''' <summary>
    ''' Total paid amount, rounded and shown positive; AddTPP does the same for the pending amount.
    ''' </summary>
    Public Function AddTPR() As Double
        Return Math.Abs(RoundD(Datos.ImportePagos(0), 2))
    End Function
    Public Function AddTPR2() As Double
        Return Math.Abs(RoundD(DATOS2.ImportePagos(0), 2))
    End Function
    Public Function AddTPP() As Double
        Return Math.Abs(RoundD(Datos.ImportePagos(1), 2))
    End Function
    Public Function AddTPP2() As Double
        Return Math.Abs(RoundD(DATOS2.ImportePagos(1), 2))
    End Function
    ''' <summary>
    ''' Same PMPP as AddPMPP, returned together with the operands that produced it for the breakdown
    ''' section of the report.
    ''' </summary>
    Public Function PMPPInfo() As String
        Dim RatioA, RatioP As Double
        If Datos.RatioTotal(0) <> 0 And Datos.ImportePagos(0) <> 0 Then
            RatioA = Datos.RatioTotal(0) / Datos.ImportePagos(0)
        Else
            RatioA = 0
        End If
        If Datos.RatioTotal(1) <> 0 And Datos.ImportePagos(1) <> 0 Then
            RatioP = Datos.RatioTotal(1) / Datos.ImportePagos(1)
        Else
            RatioP = 0
        End If
        Dim PMPP As Double
        If RatioA * Datos.ImportePagos(0) + RatioP * Math.Abs(Datos.ImportePagos(1)) <> 0 Then
            PMPP = ((RatioA * Datos.ImportePagos(0)) + (RatioP * Math.Abs(Datos.ImportePagos(1)))) / (Datos.ImportePagos(0) + Math.Abs(Datos.ImportePagos(1)))
        Else
            PMPP = 0
        End If

        PMPP = RoundD(PMPP, 2)
        Return PMPP & " = (" & RatioA & " * " & Datos.ImportePagos(0) & ") + (" & RatioP & "*" & Math.Abs(Datos.ImportePagos(1)) & ") / (" & Datos.ImportePagos(0) & " + " & Math.Abs(Datos.ImportePagos(1)) & ")"
    End Function
    ''' <summary>
    ''' ROP followed by the numerator and denominator it came from.
    ''' </summary>
    Public Function ROPInfo() As String
        Dim ROP As Double
        If Datos.RatioTotal(0) <> 0 And Datos.ImportePagos(0) <> 0 Then
            ROP = RoundD(Datos.RatioTotal(0) / Datos.ImportePagos(0), 2)
        Else
            ROP = 0
        End If
        Return ROP & " = " & Datos.RatioTotal(0) & "/" & Datos.ImportePagos(0)
    End Function
    ''' <summary>
    ''' ROPP followed by the numerator and denominator it came from.
    ''' </summary>
    Public Function ROPPInfo() As String
        Dim ROPP As Double
        If Datos.RatioTotal(1) <> 0 And Datos.ImportePagos(1) <> 0 Then
            ROPP = RoundD(Datos.RatioTotal(1) / Datos.ImportePagos(1), 2)
        Else
            ROPP = 0
        End If
        Return ROPP & " = " & Datos.RatioTotal(1) & " / " & Datos.ImportePagos(1)
    End Function

    ''' <summary>
    ''' Runs CheckCta on every PlanPA account under the prefix, adding a heading and the account's
    ''' Datos text when that text is not empty. The figures reach Datos and the counters as a side
    ''' effect. A blank prefix does nothing, and a day limit of 0 becomes 30.
    ''' </summary>
    Public Function DoMorosos(Cuenta As String, AcreedorDeudor As String, Dias As Double) As String
        Dim SB As New StringBuilder, CT As New CtrlCuentas
        If Dias = 0 Then Dias = 30
        With PlanPA
            If Trim(Cuenta) <> "" Then
                ' The filter keeps accounts that start with the prefix at Nivel 0; KField(1) is
                ' passed on as the account code and KField(2) is printed beside it in the heading.
                .Filter("CUENTA LIKE " & Cuenta & "*" & " and Nivel=0")

                .MoveFirst()
                Do Until .Eof
                    CT = New CtrlCuentas
                    CT = CheckCta(.KField(1), AcreedorDeudor, Dias)
                    If CT.Datos <> "" Then
                        SB.Append("_" & .KField(1) & "  " & .KField(2) & vbNewLine)
                        SB.Append(CT.Datos)
                    End If
                    .MoveNext()
                Loop
            End If
        End With
        Return SB.ToString

    End Function

    ''' <summary>
    ''' Previous-company counterpart over Plan2PA using CheckCtapasado, which takes no day argument
    ''' because it compares with NumDiasPago.
    ''' </summary>
    Public Function DoMorosos2(Cuenta As String, AcreedorDeudor As String) As String
        Dim SB As New StringBuilder, CT As New CtrlCuentas
        With Plan2PA
            If Trim(Cuenta) <> "" Then
                .Filter("CUENTA LIKE " & Cuenta & "*" & " and Nivel=0")

                .MoveFirst()
                Do Until .Eof
                    CT = CheckCtapasado(.KField(1), AcreedorDeudor)
                    If CT.Datos <> "" Then
                        SB.Append("_" & .KField(1) & "  " & .KField(2) & vbNewLine)
                        SB.Append(CT.Datos)
                    End If
                    .MoveNext()
                Loop
            End If
        End With
        Return SB.ToString

    End Function
    ''' <summary>
    ''' Result of one account check; callers append Datos to their text only when it is not empty.
    ''' </summary>
    Public Class CtrlCuentas
        Public Datos As String, ImporteTotal As Double, ImporteAtrasado As Double
    End Class
    ''' <summary>
    ''' Matches one account's payments to its invoices for the current company and adds the outcome
    ''' to Datos and the on-time counters. A match needs invoice plus payment to round to 0, so an
    ''' invoice pairs with a payment of opposite sign. Each payment first seeks one exact invoice,
    ''' and otherwise is spread over unpaid invoices in list order. Paid invoices go to slot 0 with
    ''' their days to payment; unpaid ones go to slot 1 with their days to 31 December.
    ''' </summary>
    Public Function CheckCta(Cuenta As String, AcreedorDeudor As String, Dias As Double) As CtrlCuentas
        Dim FechaActual As Date, Facturas As New Collection, Devoluciones As New Collection, Pagos As New Collection,
            ImporteP As Double, ImporteF As Double, Info As String = "", Pagado As Boolean, CTRL As Long,
            Resultados As CtrlCuentas
        If Dias = 0 Then Dias = 30
        LoadFras(Cuenta, AcreedorDeudor, Facturas, Devoluciones, Pagos, True)
        ' The count is taken before the loop, so it includes refunds LoadFras already closed but
        ' not remainder copies appended during matching.
        NumTotalFras += Facturas.Count

        ' Payments come in the order LoadFras stored them: accepted entries sorted by date and
        ' entry, followed by refunds that found no payment.
        For Each Fra As Facturaspa In Pagos
            ImporteP = 0
            ImporteP += Fra.Importe
            FechaActual = Fra.Fecha
            Dim AsientoPPAL As String = Fra.AsientoPago
            Pagado = False
            ' First pass: the first unpaid invoice of exactly the payment's size is closed. Dias
            ' is the whole days from invoice to payment, and fewer than NumDiasPago counts as on
            ' time. A refund that LoadFras pre-closed can also take this payment when no unpaid
            ' invoice before it matched.
            For Each Factura As Facturaspa In Facturas
                If Not Factura.Pagado Then
                    If Main1.RoundD(Factura.Importe + ImporteP, 2) = 0 Then
                        Pagado = True
                        Factura.ImportePagado = ImporteP
                        Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                        If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo += 1
                        Factura.FechaPago = FechaActual
                        Factura.Pagado = True
                        Factura.AsientoPago = AsientoPPAL

                        Fra.Pagado = True
                        Exit For
                    End If
                End If
                If Factura.Pagado And Factura.Devolucion Then
                    If Not Pagado Then
                        If Main1.RoundD(Factura.Importe + ImporteP, 2) = 0 Then
                            Pagado = True
                            Factura.ImportePagado = ImporteP
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo += 1
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            Factura.AsientoPago = AsientoPPAL

                            Fra.Pagado = True
                            Exit For
                        End If
                    End If
                End If
            Next
            ' Second pass, used when no exact match exists: the payment is consumed across unpaid
            ' invoices in order. A payment larger than the invoice closes it in full and carries
            ' the rest to the next invoice. A smaller one closes it for the part paid and appends
            ' a remainder copy. Example: invoice -1000 and payment 600 close 600 and add a -400
            ' copy; payment 1500 closes the -1000 invoice and carries 500.
            If Not Pagado Then

                CTRL = 0
                For Each Factura As Facturaspa In Facturas
                    CTRL += 1
                    If Not Factura.Pagado Then
                        If Main1.RoundD(Factura.Importe + ImporteP, 2) = 0 Then
                            Factura.ImportePagado = ImporteP
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo += 1
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            ImporteP = 0
                            Exit For
                        ElseIf Main1.RoundD(Factura.Importe + ImporteP, 2) > 0 Then
                            Factura.ImportePagado = -Factura.Importe
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo += 1
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            ImporteP = Main1.RoundD(ImporteP + Factura.Importe, 2)
                        Else
                            Factura.ImportePagado = ImporteP
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            Factura.Description = Trim(Factura.Description)
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            ' The copy keeps the original invoice date, so a later payment of the
                            ' remainder still counts its days from that date; FechaReinicio
                            ' records the payment that split it.
                            Facturas.Add(AddFra(Factura.Description, Factura.Fecha, Main1.RoundD(Factura.Importe + ImporteP, 2), Factura.Inmovilizado, FechaActual))
                            ImporteP = 0
                            Exit For
                        End If
                    End If
                    If ImporteP = 0 Then Exit For
                Next
            End If
        Next
        ' Tally: each paid invoice adds its paid amount to slot 0 and Dias times its absolute
        ' amount to the ratio, with Math.Abs keeping the running sums positive. Invoices paid in
        ' fewer than NumDiasPago days also add to ImportePagadoATiempo.
        CTRL = 1
        For Each Factura As Facturaspa In Facturas
            CTRL += 1
            If Factura.Pagado Then
                Dim INMOVILIZADO As Integer = 0
                Dim DiasRetraso As Long = Factura.Dias
                If Factura.Dias < NumDiasPago Then ImportePagadoATiempo += Factura.ImportePagado
                Datos.ImportePagos(INMOVILIZADO) = Math.Abs(Datos.ImportePagos(INMOVILIZADO) + Factura.ImportePagado)
                Datos.RatioTotal(INMOVILIZADO) = Math.Abs(Datos.RatioTotal(INMOVILIZADO) + (Factura.Dias) * Math.Abs(Factura.Importe))
                Datos.NumeroPagos(INMOVILIZADO) = Math.Abs(Datos.NumeroPagos(INMOVILIZADO) + 1)
                ' Advanced line per paid invoice: account, description, paid amount, invoice date
                ' and entry, payment date and entry, and days. When the payment date is before the
                ' invoice date, the invoice date and entry are repeated and the days shown as 0.
                If SacarInformeAvanzado Then ''rellena la informacion de ultima hora
                    If Factura.FechaPago > Factura.Fecha Then
                        SBInforme0.Append(Cuenta & vbTab & Factura.Description & vbTab & Factura.ImportePagado & vbTab & Factura.Fecha & vbTab & Factura.AsientoFra & vbTab &
                                          Factura.FechaPago & vbTab & Factura.AsientoPago & vbTab & Math.Abs(Factura.Dias) & vbNewLine)
                    ElseIf Factura.FechaPago = Factura.Fecha Then
                        SBInforme0.Append(Cuenta & vbTab & Factura.Description & vbTab & Factura.ImportePagado & vbTab & Factura.Fecha & vbTab & Factura.AsientoFra & vbTab &
                              Factura.FechaPago & vbTab & Factura.AsientoPago & vbTab & Math.Abs(Factura.Dias) & vbNewLine)
                    Else
                        SBInforme0.Append(Cuenta & vbTab & Factura.Description & vbTab & Factura.ImportePagado & vbTab & Factura.Fecha & vbTab & Factura.AsientoFra & vbTab &
                              Factura.Fecha & vbTab & Factura.AsientoFra & vbTab & "0" & vbNewLine)
                    End If
                End If
            Else
                ' Unpaid invoices count from their date to 31 December of their own year; the text
                ' is in day/month/year order and is read with the current culture. Example: an
                ' invoice of 01/10 gives 91 days, so -200 adds -18200 to the ratio.
                Dim Ultimadia As Date = "31/12/" & Year(Factura.Fecha)
                Dim INMOVILIZADO As Integer = 1
                Dim DiasRetraso As Long = Ultimadia.Subtract(Factura.Fecha).TotalDays
                Datos.ImportePagos(INMOVILIZADO) = Datos.ImportePagos(INMOVILIZADO) + Factura.Importe
                Datos.RatioTotal(INMOVILIZADO) = Datos.RatioTotal(INMOVILIZADO) + (DiasRetraso) * Factura.Importe
                Datos.NumeroPagos(INMOVILIZADO) = Datos.NumeroPagos(INMOVILIZADO) + 1
                If SacarInformeAvanzado Then ''rellena la informacion de ultima hora
                    SBInforme1.Append(Cuenta & vbTab & Factura.Description & vbTab & RoundD((Factura.Importe * -1), 2) & vbTab & Factura.Fecha & vbTab & Factura.AsientoFra & vbTab & "SIN P" & vbTab & vbTab & vbNewLine)
                End If
            End If
        Next
        ' The current lines of SBInforme0 and SBInforme1 are appended to SBInforme2, which the
        ' caller reads as the advanced report.
        If SacarInformeAvanzado Then
            SBInforme2.Append(SBInforme0.ToString & SBInforme1.ToString)
            SBInforme1.Clear()
            SBInforme1.Clear()
        End If
        ' The figures leave through the shared totals; the returned object carries Info and
        ' ImporteF as they stand here.
        Resultados = New CtrlCuentas
        Resultados.Datos = Info
        Resultados.ImporteAtrasado = 0
        Resultados.ImporteTotal = ImporteF
        Return Resultados
    End Function

    ''' <summary>
    ''' Loads one account's entries from ExtraPA_0 into invoices, refunds and payments. With
    ''' AcreedorDeudor 'A', rows whose field 5 is '2' become invoices and '1' payments, with amounts
    ''' as stored; any other value swaps the two codes and negates amounts. Only rows that
    ''' CheckApertura accepts are read, and sorting by FECHA+ASIENTO keeps each collection in date
    ''' order.
    ''' </summary>
    Public Sub LoadFras(Cuenta As String, AcreedorDeudor As String, Fras As Collection, Devoluciones As Collection, Pagos As Collection, Apertura As Boolean)
        Dim Importe As Double,
            Multiplicador As Integer, LADV As String, NADV As String ''LADV=FacturaAcreedor/deudor
        Dim F As New Facturaspa, F2 As New Facturaspa, ExisteDevolucion As Boolean
        If AcreedorDeudor = "A" Then
            Multiplicador = 1
            LADV = "2" 'cta facturacion
            NADV = "1" 'cta pago
        Else
            Multiplicador = -1
            LADV = "1"
            NADV = "2"
        End If
        With ExtraPA_0
            .Filter("CUENTA=" & Cuenta)
            .Sort("FECHA+ASIENTO")
            .MoveFirst()

            Do Until .Eof
                ' Field 1 is read as the date, 3 as the entry, 4 as the description, 6 as the
                ' amount, and 8 is the journal code handed to CheckApertura.
                If .KField(5) = LADV AndAlso CheckApertura(Apertura, .KField(8)) Then
                    Importe = Main1.RoundD(.KField(6) * Multiplicador, 2)
                    F = New Facturaspa
                    F.Fecha = CDate(.KField(1))
                    F.Importe = Main1.RoundD(Importe, 2)
                    F.Description = Trim(.KField(4))
                    F.ImportePagado = 0
                    F.Pagado = False
                    F.AsientoFra = Trim(.KField(3))

                    ' ImporteTotal gathers the negated invoice amounts for the printed invoice
                    ' total.
                    If Importe <> 0 Then ImporteTotal += Main1.RoundD(Importe * -1, 2)
                    Fras.Add(F)
                End If
                .MoveNext()
            Loop

            'Marca las facturas con importe positivo como devoluciones
            For Each Factura As Facturaspa In Fras
                ' A positive invoice is closed at once with 0 days and paid amount minus itself. A
                ' copy goes to Devoluciones so it can be matched to a later payment or offered as
                ' a payment itself.
                If Not Factura.Pagado And Factura.Importe > 0 Then
                    ExisteDevolucion = True
                    F2 = New Facturaspa
                    F2.AsientoFra = Factura.AsientoFra
                    F2.Importe = Factura.Importe
                    F2.Fecha = Factura.Fecha
                    F2.Pagado = False
                    Devoluciones.Add(F2)
                    Factura.ImportePagado = -Factura.Importe
                    Factura.Dias = 0
                    Factura.FechaPago = Factura.Fecha
                    Factura.Pagado = True
                    Factura.Devolucion = True
                End If
            Next
            If ExisteDevolucion Then
                For Each Factura As Facturaspa In Devoluciones
                    Factura.Pagado = False
                    Factura.Devolucion = True
                Next
            End If

            .MoveFirst()

            Dim PagoDevolucion As Boolean, Ctrl As Long
            ' Payment scan. A payment that exactly cancels an unpaid refund dated earlier is
            ' stored flagged Devolucion and closes that refund; PagoDevolucion then keeps the
            ' plain copy out and is reset for the next row. Every other accepted payment is stored
            ' as read.
            Do Until .Eof
                If .KField(5) = NADV AndAlso CheckApertura(Apertura, .KField(8)) Then
                    If ExisteDevolucion Then
                        For Each Factura As Facturaspa In Devoluciones
                            If Factura.Fecha < CDate(.KField(1)) Then
                                If Not Factura.Pagado Then
                                    If Factura.Importe + Main1.RoundD(.KField(6), 2) = 0 Then
                                        F = New Facturaspa
                                        F.Fecha = CDate(.KField(1))
                                        F.Importe = Main1.RoundD(.KField(6) * Multiplicador, 2)
                                        F.Pagado = False
                                        F.Devolucion = True
                                        F.AsientoPago = Trim(.KField(3))
                                        Pagos.Add(F)
                                        Factura.FechaPago = CDate(.KField(1))
                                        Factura.Pagado = True
                                        PagoDevolucion = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If Not PagoDevolucion Then
                        F = New Facturaspa
                        F.Fecha = CDate(.KField(1))
                        F.Importe = Main1.RoundD(.KField(6) * Multiplicador, 2)
                        F.Pagado = False
                        F.AsientoPago = Trim(.KField(3))
                        Pagos.Add(F)
                    Else
                        PagoDevolucion = False
                    End If
                End If
                Ctrl += 1
                .MoveNext()
            Loop

            ' Refunds that found no payment are added as payments with their own date and amount,
            ' so CheckCta can set them against invoices. Example: an unmatched refund of 200 can
            ' pay part of a -1000 invoice, leaving a -800 copy.
            For Each Factura As Facturaspa In Devoluciones
                If Not Factura.Pagado Then
                    F2 = New Facturaspa
                    F2.Fecha = Factura.Fecha
                    F2.Importe = Factura.Importe
                    F2.Pagado = False
                    F2.Devolucion = True
                    Pagos.Add(F2)
                    Factura.Pagado = True
                End If
            Next

        End With

    End Sub

    ''' <summary>
    ''' Working record for one invoice or payment in the normal calculation. Importe is signed,
    ''' Pagado marks it settled, and Dias and FechaPago are set when it is matched. Copia and
    ''' FechaReinicio mark remainders made by AddFra, and Devolucion marks refunds.
    ''' </summary>
    Public Class Facturaspa
        Public Importe As Double, Fecha As Date, ImportePagado As Double, Dias As Long, Description As String,
            FechaPago As Date, Pagado As Boolean, Copia As Boolean, Devolucion As Boolean, Inmovilizado As Long, FechaReinicio As Date
        Public AsientoFra As String
        Public AsientoPago As String
        Public FrasParcialPDT As Integer
    End Class

    ''' <summary>
    ''' Previous-company counterpart of CheckCta, reading through LoadFras2 and writing DATOS2 and
    ''' the counters ending in 2. Its first pass considers only unpaid invoices, it records no
    ''' payment entries, and it writes no advanced report lines.
    ''' </summary>
    Public Function CheckCtapasado(Cuenta As String, AcreedorDeudor As String) As CtrlCuentas
        Dim FechaActual As Date, Facturas As New Collection, Devoluciones As New Collection, Pagos As New Collection,
            ImporteP As Double, ImporteF As Double, Info As String = "", Pagado As Boolean, CTRL As Long
        Dim Resultados As CtrlCuentas
        LoadFras2(Cuenta, AcreedorDeudor, Facturas, Devoluciones, Pagos, True)
        ' Counted before matching, so remainder copies appended later are not included.
        NumTotalFras2 += Facturas.Count

        For Each Fra As Facturaspa In Pagos
            ImporteP = 0
            ImporteP += Fra.Importe
            FechaActual = Fra.Fecha
            Pagado = False
            For Each Factura As Facturaspa In Facturas
                If Not Factura.Pagado Then
                    If Main1.RoundD((Factura.Importe + ImporteP), 2) = 0 Then
                        Pagado = True
                        Factura.ImportePagado = ImporteP
                        Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                        If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo2 += 1
                        Factura.FechaPago = FechaActual
                        Factura.Pagado = True
                        Fra.Pagado = True
                        Exit For
                    End If
                End If
            Next
            If Not Pagado Then
                CTRL = 0
                For Each Factura As Facturaspa In Facturas
                    CTRL += 1
                    If Not Factura.Pagado Then
                        If Main1.RoundD((Factura.Importe + ImporteP), 2) = 0 Then
                            Factura.ImportePagado = ImporteP
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo2 += 1
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            ImporteP = 0
                            Exit For
                        ElseIf Main1.RoundD(Factura.Importe + ImporteP, 2) > 0 Then
                            Factura.ImportePagado = -Factura.Importe
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            If Factura.Dias < NumDiasPago Then NumFrasPagadasATiempo2 += 1
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            ImporteP = Main1.RoundD(ImporteP + Factura.Importe, 2)
                        Else
                            Factura.ImportePagado = ImporteP
                            Factura.Dias = FechaActual.Subtract(Factura.Fecha).TotalDays
                            Factura.Description = Trim(Factura.Description)
                            Factura.FechaPago = FechaActual
                            Factura.Pagado = True
                            Facturas.Add(AddFra(Factura.Description, Factura.Fecha, Main1.RoundD(Factura.Importe + ImporteP, 2), Factura.Inmovilizado, FechaActual))
                            ImporteP = 0
                            Exit For
                        End If
                    End If
                    If ImporteP = 0 Then Exit For
                Next
            End If
        Next
        ' Same tally as CheckCta into DATOS2: paid invoices go to slot 0 with their days to
        ' payment, unpaid ones to slot 1 with their days to 31 December of their year.
        For Each Factura As Facturaspa In Facturas
            If Factura.Pagado Then
                Dim INMOVILIZADO As Integer = 0
                Dim DiasRetraso As Long = Factura.Dias
                If Factura.Dias < NumDiasPago Then ImportePagadoATiempo2 += Factura.ImportePagado
                DATOS2.ImportePagos(INMOVILIZADO) = Math.Abs(DATOS2.ImportePagos(INMOVILIZADO) + Factura.ImportePagado)
                DATOS2.RatioTotal(INMOVILIZADO) = Math.Abs(DATOS2.RatioTotal(INMOVILIZADO) + (Factura.Dias) * Math.Abs(Factura.Importe))
                DATOS2.NumeroPagos(INMOVILIZADO) = Math.Abs(DATOS2.NumeroPagos(INMOVILIZADO) + 1)
            Else
                Dim Ultimadia As Date = "31/12/" & Year(Factura.Fecha)
                Dim INMOVILIZADO As Integer = 1
                Dim DiasRetraso As Long = Ultimadia.Subtract(Factura.Fecha).TotalDays
                DATOS2.ImportePagos(INMOVILIZADO) = DATOS2.ImportePagos(INMOVILIZADO) + Factura.Importe
                DATOS2.RatioTotal(INMOVILIZADO) = DATOS2.RatioTotal(INMOVILIZADO) + (DiasRetraso) * Factura.Importe
                DATOS2.NumeroPagos(INMOVILIZADO) = DATOS2.NumeroPagos(INMOVILIZADO) + 1
            End If
        Next
        Resultados = New CtrlCuentas
        Resultados.Datos = Info
        Resultados.ImporteAtrasado = 0
        Resultados.ImporteTotal = ImporteF
        Return Resultados
    End Function
    ' Lee todas las facturas y pagos
    Public Sub LoadFras2(Cuenta As String, AcreedorDeudor As String, Fras2 As Collection, Devoluciones2 As Collection, Pagos2 As Collection, Apertura As Boolean)
        ' Counterpart of LoadFras over ExtraPA_1 that keeps no entry numbers. On each accepted
        ' payment row it moves every unpaid refund dated earlier into Pagos2, whatever its amount,
        ' and then stores the payment as well.
        Dim Importe As Double, Multiplicador As Integer, LADV As String, NADV As String
        Dim F As New Facturaspa, F2 As New Facturaspa
        If AcreedorDeudor = "A" Then
            Multiplicador = 1
            LADV = "2" 'cta facturacion
            NADV = "1" 'cta pago
        Else
            Multiplicador = -1
            LADV = "1"
            NADV = "2"
        End If
        Dim ExisteDevolucion As Boolean
        With ExtraPA_1
            .Filter("CUENTA=" & Cuenta)
            .Sort("FECHA+ASIENTO")
            .MoveFirst()

            Do Until .Eof
                If .KField(5) = LADV AndAlso CheckApertura(Apertura, .KField(8)) Then
                    Importe = Main1.RoundD(.KField(6) * Multiplicador, 2)
                    F = New Facturaspa
                    F.Fecha = CDate(.KField(1))
                    F.Importe = Main1.RoundD(Importe, 2)
                    F.Description = Trim(.KField(4))
                    F.ImportePagado = 0
                    F.Pagado = False
                    If Importe <> 0 Then ImporteTotal2 += Main1.RoundD(Importe * -1, 2)
                    Fras2.Add(F)
                End If
                .MoveNext()
            Loop
            ' Positive invoices are pre-closed and copied to Devoluciones2, as in LoadFras.
            For Each Factura As Facturaspa In Fras2
                If Not Factura.Pagado And Factura.Importe > 0 Then
                    ExisteDevolucion = True
                    F2 = New Facturaspa
                    F2.Importe = Factura.Importe
                    F2.Fecha = Factura.Fecha
                    F2.Pagado = False
                    Devoluciones2.Add(F2)
                    Factura.ImportePagado = -Factura.Importe
                    Factura.Dias = 0
                    Factura.FechaPago = Factura.Fecha
                    Factura.Pagado = True
                End If
            Next
            If ExisteDevolucion Then
                For Each Factura As Facturaspa In Devoluciones2
                    Factura.Pagado = False
                    Factura.Devolucion = True
                Next
            End If

            .MoveFirst()
            Do Until .Eof
                If .KField(5) = NADV AndAlso CheckApertura(Apertura, .KField(8)) Then
                    If ExisteDevolucion Then
                        For Each Factura As Facturaspa In Devoluciones2
                            If Factura.Fecha < CDate(.KField(1)) Then
                                If Not Factura.Pagado Then
                                    F2 = New Facturaspa
                                    F2.Fecha = Factura.Fecha
                                    F2.Importe = Factura.Importe
                                    F2.Pagado = False
                                    F2.Devolucion = True
                                    Pagos2.Add(F2)
                                    Factura.Pagado = True
                                End If
                            End If
                        Next
                    End If

                    F2 = New Facturaspa
                    F2.Fecha = CDate(.KField(1))
                    F2.Importe = Main1.RoundD(.KField(6) * Multiplicador, 2)
                    F2.Pagado = False
                    Pagos2.Add(F2)
                End If

                .MoveNext()
            Loop

            ' Refunds still unused after the scan are added as payments too.
            For Each Factura As Facturaspa In Devoluciones2
                If Not Factura.Pagado Then
                    F2 = New Facturaspa
                    F2.Fecha = Factura.Fecha
                    F2.Importe = Factura.Importe
                    F2.Pagado = False
                    F2.Devolucion = True
                    Pagos2.Add(F2)
                    Factura.Pagado = True
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Journal filter: a code starting with a digit is accepted, one starting with 'A' only when
    ''' Apertura is true, and anything else is rejected. Only the first character counts, and an
    ''' empty string makes Asc raise an error.
    ''' </summary>
    Private Function CheckApertura(Apertura As Boolean, DIARIO As String) As Boolean
        Dim Codigo As Integer = Asc(DIARIO) 'ABCDEFGHIJKLMNOPQRSTUVWXYZ 0123456789
        Select Case Codigo
            Case 48 To 57
                Return True
            Case 65
                If Apertura Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Builds a remainder copy: unpaid, Copia set, and FechaReinicio recording the payment that
    ''' split it; the optional default is the earliest Date value.
    ''' </summary>
    Private Function AddFra(Descripcion As String, Fecha As Date, Importe As Double, Inmovilizado As Long,
           Optional FechaReinicio As Date = #12:00:00 AM#) As Facturaspa
        Dim FRAL As New Facturaspa With {.Description = Descripcion, .Fecha = Fecha, .Importe = Importe, .Pagado = False, .Copia = True,
            .Inmovilizado = Inmovilizado, .FechaReinicio = FechaReinicio}
        Return FRAL
    End Function

    ''' <summary>
    ''' Working record of the administrations calculation; otrosdatos keeps the source fields joined
    ''' with '|' so later steps can read the date, account and entry from it.
    ''' </summary>
    Public Class Facturas
        Public Importe As Double, Fecha As Date, ImportePagado As Double, Dias As Long, Description As String,
            FechaPago As Date, Pagado As Boolean, Copia As Boolean, Devolucion As Boolean, Inmovilizado As Long, FechaReinicio As Date
        Public otrosdatos As String
    End Class
    ''' <summary>
    ''' SACA EL PMP ABREVIADO PARA EMPRESAS DE MENOS DE 50 TRABAJADORES
    ''' </summary>
    ''' <param name="Losdatos">funcion|cuentas de costes|cuentas de inmovilizado|||1 para calculo por meses</param>
    ''' <returns>el año y el PMP del ejercicio y del ejercicio anterior</returns>
    ''' <remarks></remarks>
    Public Function Calculo_PMP_Abreviado(Losdatos As String) As String
        ' Abbreviated PMP: the average balance of the first account list divided by the balance of
        ' the second list, times 365. It is computed for the current company and for the previous
        ' one when EMPRESA ANTERIOR names it. Each record's total sums thirteen fields starting at
        ' index 11, each with the field 15 positions further on.
        Dim SumaMedias As Double
        Dim El_Array_Cuentas_Costes() As String, El_Array_Cuentas_Activo() As String
        Dim Ma As Double, Cuenta1 As Double, SumaCostes As Double, Cuenta2 As Double, control2 As Double, Media As Double, PMP As Double
        Dim Resultado As String = "", Resultado2 As String = ""
        Dim Cadena As New System.Text.StringBuilder
        Dim Planc As New NSFileControl4.NSFile("", "", False), Planc2 As New NSFileControl4.NSFile("", "", False)
        Dim Año As String = "", Año2 As String = ""
        Dim Ct As Integer, a As Integer, b As Integer, Ct2 As Integer, Mes As Integer
        'carga los datos pasados por web
        Dim Datos As String() = Split(Losdatos, "|")
        Try
            El_Array_Cuentas_Costes = Split(Datos(1), ",") ''aqui se recojen las cuentas para calcular todas las de costes *********
            El_Array_Cuentas_Activo = Split(Datos(2), ",") ''aqui se recojen las cuentas de Inmovilizado ******************

            SumaCostes = 0
            Cuenta2 = 0
            control2 = 0
            Media = 0
            PMP = 0

            Año = "20" & GetTotal("Año", DatosDir, Empresa)
            Dim EmpresaAnterior As String = GetTotal("EMPRESA ANTERIOR", DatosDir, Empresa)
            OpenTable(Planc, Empresa, "Planc", DatosDir)
            If Trim(EmpresaAnterior) <> "" Then
                OpenTable(Planc2, EmpresaAnterior, "Planc", DatosDir)
            End If

            '>>>>>>>>> Datos meses ********************************************************
            If Datos(5) = "1" Then
                ' Month mode: each record keeps a running total over the thirteen field pairs and
                ' adds one thirteenth of its absolute value at each non-zero step, giving the mean
                ' of the thirteen running totals. Example: 130 in the first pair and nothing after
                ' gives 13 × 130 / 13 = 130. The filter matches the exact account at the level
                ' equal to its length.
                For Ct = 0 To UBound(El_Array_Cuentas_Costes)
                    Planc.Filter("cuenta =" & El_Array_Cuentas_Costes(Ct) &
                                        " and nivel =" & Len(El_Array_Cuentas_Costes(Ct)))
                    Planc.MoveFirst()
                    For a = 1 To Planc.RecordCount ''para recorrer los registros que hay en aquella cuenta
                        Ma = 0
                        SumaCostes = 0
                        For Mes = 11 To 11 + 12
                            Ma = Ma + Planc.Fields(Mes) + Planc.Fields(Mes + 15)

                            If Val(Ma) <> 0 Then
                                SumaCostes += Math.Abs(Ma) / 13 ''Para calcular la media
                            End If
                        Next
                        SumaMedias += SumaCostes
                        Planc.MoveNext()
                    Next
                Next
            Else
                '>>>>>>>>>>>>>>> Calculo sin meses
                For Ct = 0 To UBound(El_Array_Cuentas_Costes)
                    ' Without months the filter takes the prefix followed by seven '?' at nivel 0.
                    ' Each record's thirteen-pair total is added to SumaCostes, and control2 ends
                    ' up counting only records with a non-zero total.
                    Planc.Filter("cuenta =" & El_Array_Cuentas_Costes(Ct) & "???????" &
                                        " and nivel = 0")
                    Planc.MoveFirst()
                    control2 += Val(Planc.RecordCount)
                    For a = 1 To Planc.RecordCount ''para recorrer los registros que hay en aquella cuenta
                        Ma = 0
                        For Mes = 11 To 11 + 12
                            Ma = Ma + Planc.Fields(Mes) + Planc.Fields(Mes + 15)
                        Next
                        If Ma = 0 Then
                            control2 -= 1
                        Else
                            SumaCostes += Ma
                        End If
                        Planc.MoveNext()
                    Next
                Next
            End If
            ''calculo de media
            If Datos(5) = "1" Then
                ' Media is the sum of the record means in month mode, or the average per non-zero
                ' record otherwise. Example: totals 1200, 0 and 600 give control2 2 and Media 900.
                If SumaMedias <> 0 Then
                    Media = SumaMedias
                End If
            ElseIf SumaCostes <> 0 Then
                Media = SumaCostes / control2
            End If

            ''lo saca de la tabla de sumas y saldos
            For Ct2 = 0 To UBound(El_Array_Cuentas_Activo)
                ' Second account list: Cuenta2 is the sum of the thirteen-pair totals of every
                ' record with that exact account.
                Planc.Filter("cuenta =" & El_Array_Cuentas_Activo(Ct2))
                Planc.MoveFirst()
                For b = 1 To Planc.RecordCount ''para recorrer los registros que hay en aquella cuenta
                    Cuenta1 = 0
                    For Mes = 11 To 11 + 12
                        Cuenta1 = Cuenta1 + Planc.Fields(Mes) + Planc.Fields(Mes + 15)
                    Next
                    Cuenta2 += Cuenta1
                    Planc.MoveNext()
                Next
            Next
            ' Example: Media 900 and Cuenta2 9000 give 900 / 9000 × 365 = 36.5. The result is
            ' shown positive with two decimals, and stays 0 while Media is 0.
            If Media <> 0 Then
                PMP = Val(Media) / Val(Cuenta2) * 365
            End If
            Resultado = RoundD(Math.Abs(PMP), 2)

            ' Accumulators are cleared so the previous company is computed from zero.
            SumaCostes = 0
            Cuenta2 = 0
            control2 = 0
            Media = 0
            SumaMedias = 0
            PMP = 0

            '>>>>>>>>> Datos meses Año anterior********************************************************
            If EmpresaAnterior.Trim <> "" Then
                ' The previous company repeats the same steps on Planc2 to give Resultado2;
                ' without a previous company, Año2 and Resultado2 stay empty.
                Año2 = "20" & GetTotal("Año", DatosDir, EmpresaAnterior)
                If Datos(5) = "1" Then
                    For Ct = 0 To UBound(El_Array_Cuentas_Costes)
                        Planc2.Filter("cuenta =" & El_Array_Cuentas_Costes(Ct) &
                                            " and nivel =" & Len(El_Array_Cuentas_Costes(Ct)))
                        Planc2.MoveFirst()
                        For a = 1 To Planc2.RecordCount ''para recorrer los registros que hay en aquella cuenta
                            Ma = 0
                            SumaCostes = 0
                            For Mes = 11 To 11 + 12
                                Ma = Ma + Planc2.Fields(Mes) + Planc2.Fields(Mes + 15)

                                If Val(Ma) <> 0 Then
                                    SumaCostes += Math.Abs(Ma) / 13 ''Para calcular la media
                                End If
                            Next
                            SumaMedias += SumaCostes
                            Planc2.MoveNext()
                        Next
                    Next
                Else
                    '>>>>>>>>>>>>>>> Calculo sin meses
                    For Ct = 0 To UBound(El_Array_Cuentas_Costes)
                        Planc2.Filter("cuenta =" & El_Array_Cuentas_Costes(Ct) & "???????" &
                                            " and nivel = 0")
                        Planc2.MoveFirst()
                        control2 += Val(Planc2.RecordCount)
                        For a = 1 To Planc2.RecordCount ''para recorrer los registros que hay en aquella cuenta
                            Ma = 0
                            For Mes = 11 To 11 + 12
                                Ma = Ma + Planc2.Fields(Mes) + Planc2.Fields(Mes + 15)
                            Next
                            If Ma = 0 Then
                                control2 -= 1
                            Else
                                SumaCostes += Ma
                            End If
                            Planc2.MoveNext()
                        Next
                    Next
                End If
                ''calculo de media
                If Datos(5) = "1" Then
                    If SumaMedias <> 0 Then
                        Media = SumaMedias
                    End If
                ElseIf SumaCostes <> 0 Then
                    Media = SumaCostes / control2
                End If

                ''lo saca de la tabla de sumas y saldos
                For Ct2 = 0 To UBound(El_Array_Cuentas_Activo)
                    Planc2.Filter("cuenta =" & El_Array_Cuentas_Activo(Ct2))
                    Planc2.MoveFirst()
                    For b = 1 To Planc2.RecordCount ''para recorrer los registros que hay en aquella cuenta
                        Cuenta1 = 0
                        For Mes = 11 To 11 + 12
                            Cuenta1 = Cuenta1 + Planc2.Fields(Mes) + Planc2.Fields(Mes + 15)
                        Next
                        Cuenta2 += Cuenta1
                        Planc2.MoveNext()
                    Next
                Next
                If Media <> 0 Then
                    PMP = Val(Media) / Val(Cuenta2) * 365
                End If
                Resultado2 = RoundD(Math.Abs(PMP), 2)
            End If

            ' Output: year, tab and result, one line for the current exercise and one for the
            ' previous.
            Cadena.Clear()
            Cadena.Append(Año)
            Cadena.Append(ControlChars.Tab)
            Cadena.Append(Resultado)
            Cadena.Append(vbNewLine)
            Cadena.Append(Año2)
            Cadena.Append(ControlChars.Tab)
            Cadena.Append(Resultado2)
            Cadena.Append(vbNewLine)
            Return Cadena.ToString

        Catch ex As Exception
            ' Any exception returns 'ERROR: ' plus its message; Finally closes both handles either
            ' way.
            Return "ERROR: " & ex.Message
        Finally
            Planc.CloseDB()
            Planc2.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Runs CheckCtaAdministracion on every Plan account under the prefix at NIVEL 0, passing Días
    ''' as the day limit; the tallies land in TRI or Meses.
    ''' </summary>
    Public Function DoMorososAdministracion(Cuenta As String, Días As Long) As String
        Dim SB As New StringBuilder, CT As New CtrlCuentas
        With Plan
            .Filter("CUENTA LIKE " & Cuenta & "*" & " and NIVEL =0")
            .MoveFirst()
            Do Until .Eof
                CT = CheckCtaAdministracion(.KField(1), Días)
                If CT.Datos <> "" Then
                    SB.Append("_" & .KField(1) & "  " & .KField(2) & vbNewLine)
                    SB.Append(CT.Datos)
                End If
                .MoveNext()
            Loop
        End With
        Return SB.ToString
    End Function

    ''' <summary>
    ''' Loads one account from Extra(Ejercicio), so the caller picks the company by setting
    ''' Ejercicio first. Rows with field 5 '2' become invoices and '1' payments, with amounts as
    ''' stored, and each invoice gets its category from IsInmovilizado. Double.Parse reads amounts
    ''' in the current culture. The collections are appended to, so two calls gather both exercises
    ''' into one list.
    ''' </summary>
    Public Sub LoadFrasAdministracion(Cuenta As String, Fras As Collection, Devoluciones As Collection, Pagos As Collection, Apertura As Boolean)
        Dim Importe As Double, Factura As New Facturas, PAGO As New Facturas, OTROS As Integer = 0
        With Extra(Ejercicio)
            .Filter("CUENTA=" & Cuenta)
            .Sort("FECHA+ASIENTO")
            .MoveFirst()

            Do Until .Eof
                If .KField(5) = "2" AndAlso CheckApertura(Apertura, .KField(8)) Then
                    OTROS += 1
                    Importe = Main1.RoundD(Double.Parse(.KField(6)), 2)
                    Factura = New Facturas
                    Factura.Fecha = CDate(.KField(1))
                    Factura.Importe = Main1.RoundD(Importe, 2)
                    Factura.Description = Trim(.KField(4))
                    Factura.ImportePagado = 0
                    Factura.Pagado = False
                    Factura.Inmovilizado = IsInmovilizado(.KField(1), .KField(3), .KField(8))
                    'Fecha|Cuenta|Diario|Asiento|Ampliación|Concepto
                    Factura.otrosdatos = .KField(1) & "|" & .KField(2) & "|" & .KField(8) & "|" & .KField(3) & "|" & .KField(16) & "|" & .KField(4)
                    Fras.Add(Factura)
                End If
                .MoveNext()
            Loop
            .MoveFirst()
            Do Until .Eof
                If .KField(5) = "1" AndAlso CheckApertura(Apertura, .KField(8)) Then
                    PAGO = New Facturas
                    PAGO.Description = Trim(.KField(4))
                    PAGO.Fecha = CDate(.KField(1))
                    PAGO.Importe = Main1.RoundD(Double.Parse(.KField(6)), 2)
                    PAGO.Pagado = False
                    PAGO.otrosdatos = .KField(1) & "|" & .KField(2) & "|" & .KField(8) & "|" & .KField(3) & "|" & .KField(16) & "|" & .KField(4)
                    Pagos.Add(PAGO)
                End If
                .MoveNext()
            Loop
        End With
        ' OTROS counts only this call's invoices, while Fras.Count may also include those added by
        ' an earlier call for the other exercise.
        If Fras.Count > 0 Then
            If Ejercicio = 1 Then
                CUENTASFACTURAS.Append("AÑO ANTERIOR CUENTA: " & Trim(Cuenta) & ". Nº DE FRAS: " & Trim(OTROS.ToString) & vbNewLine)
            Else
                CUENTASFACTURAS.Append("AÑO ACTUAL CUENTA: " & Trim(Cuenta) & ". Nº DE FRAS: " & Trim(OTROS.ToString) & vbNewLine)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches one account's invoices and payments across both exercises in several passes, then
    ''' adds the results to the quarter or month tallies. Each pass treats items as settled when
    ''' their rounded sum is 0, marks what it uses as paid, and leaves the rest to later passes.
    ''' Earlier passes take the simpler matches, so reordering the passes changes which items pair
    ''' up.
    ''' </summary>
    Public Function CheckCtaAdministracion(Cuenta As String, Dias As Long) As CtrlCuentas
        Dim ImporteF As Double, ImportePagosCruzados As Double, ImportePendiente As Double, ImporteAcumulado As Double
        Dim IdxMes As Integer, IdxMesAnterior As Integer
        Dim INMOVILIZADO As Long, DiasRetraso As Long
        Dim Resultados As CtrlCuentas
        Dim Info As String = "", Pagado As Boolean
        Dim Fras As New Collection, Devoluciones As New Collection, Pagos As New Collection
        Dim SB As New StringBuilder
        ' With a previous exercise, its entries are loaded first including opening-journal rows,
        ' then the current ones without them; a single exercise is loaded including them.
        ' Ejercicio ends at 0.
        If Empresas(1) <> "" Then
            Ejercicio = 1
            LoadFrasAdministracion(Cuenta, Fras, Devoluciones, Pagos, True)
            Ejercicio = 0
            LoadFrasAdministracion(Cuenta, Fras, Devoluciones, Pagos, False)
        Else ''Si solo hay un ejercicio
            Ejercicio = 0
            LoadFrasAdministracion(Cuenta, Fras, Devoluciones, Pagos, True)
        End If
        Dim F1 As Facturas, F2 As Facturas, FRA As Facturas, FRA2 As Facturas
        Dim ImporteLinea As Double, ImporteLineaFras As Double, ImporteFrasCruzadas As Double, ImporteObjetivo As Double
        Dim DatosFRA As String()
        Dim InmovilizadoFra As Long, Trimestre As Long, Mes As Long

        'Nivel 1 Las facturas y los pagos con el mismo importe se cruzan y marcan como pagados
        For Each F1 In Fras
            ' Pass 1: an invoice takes the first unpaid payment of the exact opposite amount dated
            ' on or after it. Otherwise, unpaid payments whose entry field is not '000000' are
            ' summed in list order until they cancel the invoice, and that many are marked from
            ' the front. Example: invoice -300 with payments 100 and 200 closes at the second and
            ' marks both; the invoice keeps the last payment's amount and date.
            Pagado = False
            If Not F1.Pagado Then
                For Each F2 In Pagos
                    If Not F2.Pagado Then
                        If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(F2.Importe, 2), 2) = 0 AndAlso F1.Fecha <= F2.Fecha Then
                            F1.ImportePagado = F2.Importe
                            F1.Dias = F2.Fecha.Subtract(F1.Fecha).TotalDays
                            F1.FechaPago = F2.Fecha
                            F1.Pagado = True
                            F2.Pagado = True
                            Pagado = True
                            Exit For
                        End If
                    End If
                Next
            End If
            If Not Pagado Then
                ImporteLinea = 0
                ImportePagosCruzados = 0
                For Each F2 In Pagos
                    If Not F2.Pagado Then
                        If InStr(F2.otrosdatos, "|") <> 0 AndAlso Split(F2.otrosdatos, "|")(3) <> "000000" Then
                            ImporteLinea += F2.Importe
                            If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImporteLinea, 2), 2) = 0 AndAlso F1.Fecha <= F2.Fecha Then
                                For Each FRA In Pagos
                                    If InStr(F2.otrosdatos, "|") <> 0 AndAlso Split(FRA.otrosdatos, "|")(3) <> "000000" AndAlso Not FRA.Pagado Then
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                        FRA.Pagado = True
                                        ImportePagosCruzados += FRA.Importe
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                    End If
                                Next
                                F1.ImportePagado = F2.Importe
                                F1.Dias = F2.Fecha.Subtract(F1.Fecha).TotalDays
                                F1.FechaPago = F2.Fecha
                                F1.Pagado = True
                                ImporteLinea = 0 : ImportePagosCruzados = 0
                                Pagado = True : Exit For
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' Pass 2 groups consecutive unpaid payments the same way, without the entry filter.
        For Each F1 In Fras
            ImporteLinea = 0 : ImportePagosCruzados = 0
            If Not F1.Pagado Then
                For Each F2 In Pagos
                    If Not F2.Pagado Then
                        ImporteLinea += F2.Importe
                        If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImporteLinea, 2), 2) = 0 AndAlso F1.Fecha <= F2.Fecha Then
                            For Each FRA In Pagos
                                If Not FRA.Pagado Then
                                    If ImportePagosCruzados = ImporteLinea Then Exit For
                                    FRA.Pagado = True
                                    ImportePagosCruzados += FRA.Importe
                                    If ImportePagosCruzados = ImporteLinea Then Exit For
                                End If
                            Next
                            F1.ImportePagado = F2.Importe
                            F1.Dias = F2.Fecha.Subtract(F1.Fecha).TotalDays
                            F1.FechaPago = F2.Fecha
                            F1.Pagado = True
                            ImporteLinea = 0 : ImportePagosCruzados = 0
                            Pagado = True : Exit For
                        End If
                    End If
                Next
            End If
        Next

        ' Pass 3 works from the payment side: unpaid invoices are summed in order until they
        ' cancel one unpaid payment, then each is closed at that payment's date with its own
        ' amount as paid. No date order is required here.
        For Each F2 In Pagos
            ImporteLineaFras = 0 : ImporteFrasCruzadas = 0
            If Not F2.Pagado Then
                For Each F1 In Fras
                    If Not F1.Pagado Then
                        ImporteLineaFras += F1.Importe
                        If Main1.RoundD(Main1.RoundD(F2.Importe, 2) + Main1.RoundD(ImporteLineaFras, 2), 2) = 0 Then
                            For Each FRA2 In Fras
                                If Not FRA2.Pagado Then
                                    If ImporteFrasCruzadas = ImporteLineaFras Then Exit For
                                    FRA2.ImportePagado = FRA2.Importe
                                    FRA2.Dias = F2.Fecha.Subtract(FRA2.Fecha).TotalDays
                                    FRA2.FechaPago = F2.Fecha
                                    FRA2.Pagado = True
                                    ImporteFrasCruzadas += FRA2.Importe
                                End If
                            Next
                            Pagado = True
                            F2.Pagado = True
                            ImporteLineaFras = 0 : ImporteFrasCruzadas = 0
                        End If
                    End If
                    If F2.Pagado Then Exit For
                Next
            End If
        Next

        ' Pass 4 repeats pass 2 on what passes 1 to 3 left.
        ImporteLinea = 0
        For Each F1 In Fras
            If Not F1.Pagado Then
                For Each F2 In Pagos
                    If Not F2.Pagado Then
                        ImporteLinea += F2.Importe
                        If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImporteLinea, 2), 2) = 0 Then
                            Dim DatosPago As String() = Split(F2.otrosdatos, "|")
                            If F1.Fecha <= F2.Fecha Then
                                For Each FRA In Pagos
                                    If Not FRA.Pagado Then
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                        FRA.Pagado = True
                                        ImportePagosCruzados += FRA.Importe
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                    End If
                                Next
                                F1.ImportePagado = F2.Importe
                                F1.Dias = F2.Fecha.Subtract(F1.Fecha).TotalDays
                                F1.FechaPago = F2.Fecha
                                F1.Pagado = True
                                ImporteLinea = 0 : ImportePagosCruzados = 0
                                Pagado = True : Exit For
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' Pass 5 repeats pass 3 on what is left.
        ImporteLineaFras = 0 : ImporteFrasCruzadas = 0
        For Each F2 In Pagos
            ImporteLineaFras = 0 : ImporteFrasCruzadas = 0
            If Not F2.Pagado Then
                For Each F1 In Fras
                    If Not F1.Pagado Then
                        ImporteLineaFras += F1.Importe
                        If Main1.RoundD(Main1.RoundD(F2.Importe, 2) + Main1.RoundD(ImporteLineaFras, 2), 2) = 0 Then
                            For Each FRA2 In Fras
                                If Not FRA2.Pagado Then
                                    If ImporteFrasCruzadas = ImporteLineaFras Then Exit For
                                    FRA2.ImportePagado = FRA2.Importe
                                    FRA2.Dias = F2.Fecha.Subtract(FRA2.Fecha).TotalDays
                                    FRA2.FechaPago = F2.Fecha
                                    FRA2.Pagado = True
                                    ImporteFrasCruzadas += FRA2.Importe
                                End If
                            Next
                            Pagado = True
                            F2.Pagado = True
                            ImporteLineaFras = 0 : ImporteFrasCruzadas = 0
                        End If
                    End If
                    If F2.Pagado Then Exit For
                Next
            End If
        Next

        'Facturas pendientes que se cruzan con un grupo de pagos, sin contar las de apertura
        ImporteLinea = 0 : ImportePagosCruzados = 0
        ' ImportePendiente carries the sum of unmatched invoices since the last matched one, so a
        ' group of payments can settle the current invoice together with those before it. Example:
        ' unmatched -100 then -200 with a payment of 300: at -200 the target is -300, and invoices
        ' are marked in order until their sum reaches it.
        For Each F1 In Fras
            ImporteLinea = 0 : ImportePagosCruzados = 0
            If InStr(UCase(F1.Description), "APERTURA") = 0 Then
                If Not F1.Pagado Then
                    For Each F2 In Pagos
                        If Not F2.Pagado Then
                            ImporteLinea += F2.Importe
                            If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImportePendiente, 2) + Main1.RoundD(ImporteLinea, 2), 2) = 0 AndAlso F1.Fecha <= F2.Fecha Then
                                ImporteObjetivo = Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImportePendiente, 2)
                                For Each FRA2 In Fras
                                    If Not FRA2.Pagado Then
                                        If ImporteObjetivo = ImporteAcumulado Then Exit For
                                        If InStr(UCase(F1.Description), "APERTURA") = 0 Then
                                            FRA2.ImportePagado = FRA2.Importe
                                            FRA2.Dias = F2.Fecha.Subtract(FRA2.Fecha).TotalDays
                                            FRA2.FechaPago = F2.Fecha
                                            FRA2.Pagado = True
                                            ImporteAcumulado += Main1.RoundD(FRA2.Importe, 2)
                                        End If
                                    End If
                                Next
                                For Each FRA In Pagos
                                    If Not FRA.Pagado Then
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                        FRA.Pagado = True
                                        ImportePagosCruzados += FRA.Importe
                                        If ImportePagosCruzados = ImporteLinea Then Exit For
                                    End If
                                Next
                                ImporteLinea = 0 : ImportePagosCruzados = 0
                                Pagado = True : Exit For
                            End If
                        End If
                    Next
                End If
                ' The first unmatched invoice starts the carried sum, a matched one clears it with
                ' the target and the marked sum, and each further unmatched one adds to it.
                If ImportePendiente = 0 And Not F1.Pagado Then
                    ImportePendiente = Main1.RoundD(F1.Importe, 2)
                ElseIf F1.Pagado Then
                    ImportePendiente = 0 : ImporteObjetivo = 0 : ImporteAcumulado = 0
                Else
                    ImportePendiente += Main1.RoundD(F1.Importe, 2)
                End If
            End If
        Next

        ' Pass 7 repeats pass 6 for every invoice, including those that mention APERTURA.
        ImporteLinea = 0 : ImportePagosCruzados = 0
        For Each F1 In Fras
            ImporteLinea = 0 : ImportePagosCruzados = 0
            If Not F1.Pagado Then
                For Each F2 In Pagos
                    If Not F2.Pagado Then
                        ImporteLinea += F2.Importe
                        If Main1.RoundD(Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImportePendiente, 2) + Main1.RoundD(ImporteLinea, 2), 2) = 0 AndAlso F1.Fecha <= F2.Fecha Then
                            ImporteObjetivo = Main1.RoundD(F1.Importe, 2) + Main1.RoundD(ImportePendiente, 2)
                            For Each FRA2 In Fras
                                If Not FRA2.Pagado Then
                                    If ImporteObjetivo = ImporteAcumulado Then Exit For
                                    FRA2.ImportePagado = FRA2.Importe
                                    FRA2.Dias = F2.Fecha.Subtract(FRA2.Fecha).TotalDays
                                    FRA2.FechaPago = F2.Fecha
                                    FRA2.Pagado = True
                                    ImporteAcumulado += Main1.RoundD(FRA2.Importe, 2)
                                End If
                            Next
                            For Each FRA In Pagos
                                If Not FRA.Pagado Then
                                    If ImportePagosCruzados = ImporteLinea Then Exit For
                                    FRA.Pagado = True
                                    ImportePagosCruzados += FRA.Importe
                                    If ImportePagosCruzados = ImporteLinea Then Exit For
                                End If
                            Next
                            ImporteLinea = 0 : ImportePagosCruzados = 0
                            Pagado = True : Exit For
                        End If
                    End If
                Next
            End If
            If ImportePendiente = 0 And Not F1.Pagado Then
                ImportePendiente = Main1.RoundD(F1.Importe, 2)
            ElseIf F1.Pagado Then
                ImportePendiente = 0 : ImporteObjetivo = 0 : ImporteAcumulado = 0
            Else
                ImportePendiente += Main1.RoundD(F1.Importe, 2)
            End If
        Next

        'Facturas que se anulan entre si
        For Each F1 In Fras
            ' Pass 8: an unpaid invoice is closed against an unpaid invoice of the opposite
            ' amount, at that invoice's date; the other one is marked paid and flagged Devolucion.
            If Not F1.Pagado Then
                For Each FRA2 In Fras
                    If Not FRA2.Pagado Then
                        If Main1.RoundD(F1.Importe, 2) + Main1.RoundD(FRA2.Importe, 2) = 0 Then
                            F1.ImportePagado = FRA2.Importe
                            F1.Dias = FRA2.Fecha.Subtract(F1.Fecha).TotalDays
                            F1.FechaPago = FRA2.Fecha
                            F1.Pagado = True
                            FRA2.Pagado = True
                            FRA2.Devolucion = True
                            Pagado = True
                        End If
                    End If
                Next
            End If
        Next

        '*********************************************************************

        If InformeDetallado Then
            'Si es trimestral
            If EsTrimestral Then
                ' Detailed report, quarter mode. Each invoice still unpaid goes by its own date
                ' into its calendar quarter's bucket: 0 to 3 for the exercise year, 5 to 8 for
                ' other years. Records with no date or no source fields go to bucket 4. ReDim
                ' Preserve guarantees six fields, so indexes 1 and 3 exist even for short records.
                For Each F1 In Fras
                    If Not F1.Pagado Then
                        If InStr(F1.otrosdatos, "|") <> 0 Then
                            DatosFRA = Split(F1.otrosdatos, "|")
                            ReDim Preserve DatosFRA(5)
                            If IsDate(DatosFRA(0)) Then
                                If CDate(DatosFRA(0)) < CDate("01/04/" & Year(CDate(DatosFRA(0)))) Then
                                    If Val(Year(CDate(DatosFRA(0)))) <> YearEmpresaPrincipal Then
                                        SBFraNoPagadas(5).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    Else
                                        SBFraNoPagadas(0).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    End If
                                ElseIf CDate(DatosFRA(0)) < CDate("01/07/" & Year(CDate(DatosFRA(0)))) Then
                                    If Val(Year(CDate(DatosFRA(0)))) <> YearEmpresaPrincipal Then
                                        SBFraNoPagadas(6).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    Else
                                        SBFraNoPagadas(1).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    End If
                                ElseIf CDate(DatosFRA(0)) < CDate("01/10/" & Year(CDate(DatosFRA(0)))) Then
                                    If Val(Year(CDate(DatosFRA(0)))) <> YearEmpresaPrincipal Then
                                        SBFraNoPagadas(7).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    Else
                                        SBFraNoPagadas(2).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    End If
                                ElseIf CDate(DatosFRA(0)) <= CDate("31/12/" & Year(CDate(DatosFRA(0)))) Then
                                    If Val(Year(CDate(DatosFRA(0)))) <> YearEmpresaPrincipal Then
                                        SBFraNoPagadas(8).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    Else
                                        SBFraNoPagadas(3).Append(DatosFRA(1) & vbTab & DatosFRA(0) & vbTab & DatosFRA(3) & vbTab & F1.Description & vbTab & F1.Importe & vbNewLine)
                                    End If
                                Else
                                    SBFraNoPagadas(4).Append("No se encontró el pago para la factura : " & F1.Description & " del asiento " & DatosFRA(3) & " de la cuenta " & DatosFRA(1) & " con fecha " & DatosFRA(0) & vbNewLine)
                                End If
                            Else
                                SBFraNoPagadas(4).Append("_Descripción: " & F1.Description & ". Importe:" & F1.Importe & vbNewLine)
                            End If
                        Else
                            SBFraNoPagadas(4).Append("_Descripción: " & F1.Description & ". Importe:" & F1.Importe & vbNewLine)
                        End If
                    End If
                Next
            Else
                ' Month mode files each unpaid invoice under its month, 1 to 12, or month plus 12
                ' when its year differs from the exercise year. Records without source fields go
                ' to bucket 12, and those with an unreadable date are not listed.
                For Each F1 In Fras
                    If Not F1.Pagado Then
                        If InStr(F1.otrosdatos, "|") <> 0 Then
                            DatosFRA = Split(F1.otrosdatos, "|")
                            ReDim Preserve DatosFRA(5)
                            If IsDate(DatosFRA(0)) Then
                                Select Case Month(CDate(DatosFRA(0)))
                                    Case 1
                                        IdxMes = 1
                                        IdxMesAnterior = 13
                                    Case 2
                                        IdxMes = 2
                                        IdxMesAnterior = 14
                                    Case 3
                                        IdxMes = 3
                                        IdxMesAnterior = 15
                                    Case 4
                                        IdxMes = 4
                                        IdxMesAnterior = 16
                                    Case 5
                                        IdxMes = 5
                                        IdxMesAnterior = 17
                                    Case 6
                                        IdxMes = 6
                                        IdxMesAnterior = 18
                                    Case 7
                                        IdxMes = 7
                                        IdxMesAnterior = 19
                                    Case 8
                                        IdxMes = 8
                                        IdxMesAnterior = 20
                                    Case 9
                                        IdxMes = 9
                                        IdxMesAnterior = 21
                                    Case 10
                                        IdxMes = 10
                                        IdxMesAnterior = 22
                                    Case 11
                                        IdxMes = 11
                                        IdxMesAnterior = 23
                                    Case 12
                                        IdxMes = 12
                                        IdxMesAnterior = 24
                                End Select
                                If Val(Year(CDate(DatosFRA(0)))) <> YearEmpresaPrincipal Then
                                    SBFraNoPagadas(IdxMesAnterior).Append(Trim(DatosFRA(1)) & vbTab & Trim(DatosFRA(0)) & vbTab & Trim(DatosFRA(3)) & vbTab & Trim(F1.Description) & vbTab & F1.Importe & vbNewLine)
                                Else
                                    SBFraNoPagadas(IdxMes).Append(Trim(DatosFRA(1)) & vbTab & Trim(DatosFRA(0)) & vbTab & Trim(DatosFRA(3)) & vbTab & Trim(F1.Description) & vbTab & F1.Importe & vbNewLine)
                                End If
                            End If
                        Else
                            SBFraNoPagadas(12).Append("_Descripción: " & Trim(F1.Description) & ". Importe:" & F1.Importe & vbNewLine)
                        End If
                    End If
                Next
            End If
        End If

        '****************************************************************************
        'Añade o resta las facturas y pagos no cruzadas que corresponden al año
        If EsTrimestral Then
            ' Each quarter looks at every invoice dated on or before its end and not paid before
            ' its start. An invoice paid within the quarter counts as paid there, and one still
            ' unpaid at the quarter end counts as pending. So a first-quarter invoice paid in the
            ' third quarter is pending in quarters 1 and 2 and paid in 3. Category 2 invoices are
            ' skipped when NoDesagregar is set.
            For Trimestre = 0 To 3
                For Each F1 In Fras
                    InmovilizadoFra = F1.Inmovilizado
                    If F1.Fecha <= Ft(Trimestre).Fin Then
                        If Not (F1.Pagado And F1.FechaPago < Ft(Trimestre).Inicio) Then
                            If Not (NoDesagregar And INMOVILIZADO = 5) Then
                                If Not (NoDesagregar And INMOVILIZADO = 2) Then
                                    If Not (NoDesagregar And InmovilizadoFra = 2) Then
                                        ' Paid branch, with the category from IsInmovilizado. Paid
                                        ' in fewer days than the limit: the amount and days times
                                        ' amount are added, and RatioAdelantado gets the days left
                                        ' before the limit times the amount. Example: limit 30 and
                                        ' -1000 paid after 20 days add 20000 to RatioTotal and
                                        ' 10000 to RatioAdelantado.
                                        If F1.Pagado And F1.FechaPago <= Ft(Trimestre).Fin Then
                                            INMOVILIZADO = InmovilizadoFra
                                            DiasRetraso = F1.Dias
                                            If DiasRetraso < Dias Then
                                                TRI(Trimestre).ImportePagos(INMOVILIZADO) = TRI(Trimestre).ImportePagos(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                TRI(Trimestre).RatioTotal(INMOVILIZADO) = TRI(Trimestre).RatioTotal(INMOVILIZADO) + (Math.Abs(F1.Dias) * Math.Abs(F1.Importe))
                                                SB.Append(Cuenta & " - " & Trimestre & " ~ " & INMOVILIZADO & " ~ " & F1.Importe & " - " & TRI(Trimestre).RatioTotal(INMOVILIZADO) & vbNewLine)
                                                TRI(Trimestre).RatioAdelantado(INMOVILIZADO) = TRI(Trimestre).RatioAdelantado(INMOVILIZADO) + ((Dias - Math.Abs(F1.Dias)) * Math.Abs(F1.Importe))
                                                TRI(Trimestre).NumeroPagos(INMOVILIZADO) = TRI(Trimestre).NumeroPagos(INMOVILIZADO) + 1
                                                ' Detail line in bucket q for invoices of the
                                                ' exercise year, or q + 4 for other years.
                                                Select Case Trimestre
                                                    Case 0
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPAV(4).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPAV(0).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 1
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPAV(5).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPAV(1).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 2
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPAV(6).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPAV(2).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 3
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPAV(7).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPAV(3).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case Else
                                                        'NADA
                                                End Select
                                                TRI(Trimestre).ImporteLegal(INMOVILIZADO) = TRI(Trimestre).ImporteLegal(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                TRI(Trimestre).NumeroLegal(INMOVILIZADO) = TRI(Trimestre).NumeroLegal(INMOVILIZADO) + 1
                                            Else
                                                ' Paid at or past the limit counts as late, and
                                                ' RatioAtrasos gets the days past the limit times
                                                ' the signed amount. Example: limit 30 and -1000
                                                ' paid after 45 days add -15000, which AddLinea
                                                ' shows as 15 days through the absolute quotient.
                                                TRI(Trimestre).ImportePagos(INMOVILIZADO) = Math.Abs(TRI(Trimestre).ImportePagos(INMOVILIZADO) + F1.ImportePagado)
                                                TRI(Trimestre).RatioAdelantado(INMOVILIZADO) = Math.Abs(TRI(Trimestre).RatioAdelantado(INMOVILIZADO) + F1.Dias * Math.Abs(F1.Importe))
                                                TRI(Trimestre).RatioTotal(INMOVILIZADO) = Math.Abs(TRI(Trimestre).RatioTotal(INMOVILIZADO) + F1.Dias * Math.Abs(F1.Importe))
                                                SB.Append(Cuenta & " - " & Trimestre & " ~ " & INMOVILIZADO & " ~ " & F1.Importe & " - " & TRI(Trimestre).RatioTotal(INMOVILIZADO) & vbNewLine)
                                                TRI(Trimestre).NumeroPagos(INMOVILIZADO) = Math.Abs(TRI(Trimestre).NumeroPagos(INMOVILIZADO) + 1)
                                                TRI(Trimestre).ImporteAtrasadoPagado(INMOVILIZADO) = TRI(Trimestre).ImporteAtrasadoPagado(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                TRI(Trimestre).RatioAtrasos(INMOVILIZADO) = TRI(Trimestre).RatioAtrasos(INMOVILIZADO) + ((DiasRetraso - Dias) * F1.Importe)
                                                TRI(Trimestre).ImporteAtrasos(INMOVILIZADO) = TRI(Trimestre).ImporteAtrasos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                TRI(Trimestre).NumeroAtrasos(INMOVILIZADO) = TRI(Trimestre).NumeroAtrasos(INMOVILIZADO) + 1
                                                Select Case Trimestre
                                                    Case 0
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPCA(4).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPCA(0).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 1
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPCA(5).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPCA(1).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 2
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPCA(6).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPCA(2).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case 3
                                                        If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                            SBPCA(7).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        Else
                                                            SBPCA(3).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                        End If
                                                    Case Else
                                                        'NADA
                                                End Select
                                            End If
                                        ElseIf F1.FechaReinicio <= Ft(Trimestre).Fin Then
                                            ' Pending branch, moved to slots 3 to 5.
                                            ' LoadFrasAdministracion leaves FechaReinicio at the
                                            ' earliest Date, so the condition holds for its
                                            ' invoices. With no payment date, the days run from
                                            ' the invoice to the quarter end when that exceeds the
                                            ' limit; otherwise DiasRetraso comes from Dias and the
                                            ' value it already holds. Example: invoice 15/02,
                                            ' quarter end 31/03, limit 30: 44 days, 14 over.
                                            INMOVILIZADO = InmovilizadoFra + 3
                                            If Not (NoDesagregar And INMOVILIZADO = 5) AndAlso Not (NoDesagregar And INMOVILIZADO = 2) Then
                                                If F1.FechaPago = Nothing Then
                                                    If (Ft(Trimestre).Fin - F1.Fecha).TotalDays > Dias Then
                                                        DiasRetraso = (Ft(Trimestre).Fin - F1.Fecha).TotalDays
                                                    Else
                                                        DiasRetraso = Dias - DiasRetraso
                                                    End If
                                                ElseIf F1.FechaPago < Ft(Trimestre).Fin Then
                                                    DiasRetraso = (F1.FechaPago - F1.Fecha).TotalDays
                                                Else
                                                    DiasRetraso = Dias - DiasRetraso
                                                End If
                                                TRI(Trimestre).ImportePagos(INMOVILIZADO) = TRI(Trimestre).ImportePagos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                TRI(Trimestre).RatioTotal(INMOVILIZADO) = TRI(Trimestre).RatioTotal(INMOVILIZADO) + DiasRetraso * F1.Importe
                                                SB.Append(Cuenta & " - " & Trimestre & " ~ " & INMOVILIZADO & " ~ " & F1.Importe & " - " & TRI(Trimestre).RatioTotal(INMOVILIZADO) & vbNewLine)
                                                TRI(Trimestre).NumeroPagos(INMOVILIZADO) = TRI(Trimestre).NumeroPagos(INMOVILIZADO) + 1
                                                ' Overdue pending items add to the late tallies with
                                                ' the days past the limit times the signed amount;
                                                ' the rest count as pending in term.
                                                If DiasRetraso > Dias Then
                                                    TRI(Trimestre).ImporteAtrasadoPagado(INMOVILIZADO) = TRI(Trimestre).ImporteAtrasadoPagado(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    TRI(Trimestre).RatioAtrasos(INMOVILIZADO) = TRI(Trimestre).RatioAtrasos(INMOVILIZADO) + ((DiasRetraso - Dias) * F1.Importe)
                                                    TRI(Trimestre).ImporteAtrasos(INMOVILIZADO) = TRI(Trimestre).ImporteAtrasos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    TRI(Trimestre).NumeroAtrasos(INMOVILIZADO) = TRI(Trimestre).NumeroAtrasos(INMOVILIZADO) + 1
                                                    Select Case Trimestre
                                                        Case 0
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPFP(4).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPFP(0).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 1
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPFP(5).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPFP(1).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 2
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPFP(6).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPFP(2).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 3
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPFP(7).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPFP(3).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case Else
                                                            'NADA
                                                    End Select
                                                Else
                                                    TRI(Trimestre).ImporteLegal(INMOVILIZADO) = TRI(Trimestre).ImporteLegal(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    TRI(Trimestre).NumeroLegal(INMOVILIZADO) = TRI(Trimestre).NumeroLegal(INMOVILIZADO) + 1
                                                    Select Case Trimestre
                                                        Case 0
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPP(4).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPP(0).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 1
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPP(5).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPP(1).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 2
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPP(6).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPP(2).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case 3
                                                            If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                                SBPPP(7).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            Else
                                                                SBPPP(3).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                            End If
                                                        Case Else
                                                            'NADA
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Else

            ' Month tallies follow the quarter rules with MS(Mes) and Meses(Mes); detail lines go
            ' to bucket Mes, or Mes + 12 for invoices dated in another year.
            For Mes = 1 To 12 ''para recorrer cada mes
                For Each F1 In Fras
                    InmovilizadoFra = F1.Inmovilizado
                    If F1.Fecha <= Me.MS(Mes).Fin Then
                        If Not (F1.Pagado And F1.FechaPago < Me.MS(Mes).Inicio) Then
                            If Not (NoDesagregar And INMOVILIZADO = 5) Then
                                If Not (NoDesagregar And INMOVILIZADO = 2) Then
                                    If Not (NoDesagregar And InmovilizadoFra = 2) Then
                                        ' IdxMes ends up equal to Mes and IdxMesAnterior to Mes +
                                        ' 12.
                                        Select Case Mes - 1
                                            Case 0
                                                IdxMes = 1
                                                IdxMesAnterior = 13
                                            Case 1
                                                IdxMes = 2
                                                IdxMesAnterior = 14
                                            Case 2
                                                IdxMes = 3
                                                IdxMesAnterior = 15
                                            Case 3
                                                IdxMes = 4
                                                IdxMesAnterior = 16
                                            Case 4
                                                IdxMes = 5
                                                IdxMesAnterior = 17
                                            Case 5
                                                IdxMes = 6
                                                IdxMesAnterior = 18
                                            Case 6
                                                IdxMes = 7
                                                IdxMesAnterior = 19
                                            Case 7
                                                IdxMes = 8
                                                IdxMesAnterior = 20
                                            Case 8
                                                IdxMes = 9
                                                IdxMesAnterior = 21
                                            Case 9
                                                IdxMes = 10
                                                IdxMesAnterior = 22
                                            Case 10
                                                IdxMes = 11
                                                IdxMesAnterior = 23
                                            Case 11
                                                IdxMes = 12
                                                IdxMesAnterior = 24
                                        End Select
                                        If F1.Pagado And F1.FechaPago <= Me.MS(Mes).Fin Then
                                            INMOVILIZADO = InmovilizadoFra
                                            DiasRetraso = F1.Dias
                                            If DiasRetraso < Dias Then
                                                Meses(Mes).ImportePagos(INMOVILIZADO) = Meses(Mes).ImportePagos(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                Meses(Mes).RatioTotal(INMOVILIZADO) = Meses(Mes).RatioTotal(INMOVILIZADO) + (Math.Abs(F1.Dias) * Math.Abs(F1.Importe))
                                                Meses(Mes).RatioAdelantado(INMOVILIZADO) = Meses(Mes).RatioAdelantado(INMOVILIZADO) + ((Dias - Math.Abs(F1.Dias)) * Math.Abs(F1.Importe))
                                                Meses(Mes).NumeroPagos(INMOVILIZADO) = Meses(Mes).NumeroPagos(INMOVILIZADO) + 1
                                                Meses(Mes).ImporteLegal(INMOVILIZADO) = Meses(Mes).ImporteLegal(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                Meses(Mes).NumeroLegal(INMOVILIZADO) = Meses(Mes).NumeroLegal(INMOVILIZADO) + 1
                                                If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                    SBPAV(IdxMesAnterior).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & CInt(INMOVILIZADO) & vbNewLine)
                                                Else
                                                    SBPAV(IdxMes).Append("Pagado Antes Vencimiento" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & CInt(INMOVILIZADO) & vbNewLine)
                                                End If
                                            Else
                                                Meses(Mes).ImportePagos(INMOVILIZADO) = Math.Abs(Meses(Mes).ImportePagos(INMOVILIZADO) + F1.ImportePagado)
                                                Meses(Mes).RatioAdelantado(INMOVILIZADO) = Math.Abs(Meses(Mes).RatioAdelantado(INMOVILIZADO) + F1.Dias * Math.Abs(F1.Importe))
                                                Meses(Mes).RatioTotal(INMOVILIZADO) = Math.Abs(Meses(Mes).RatioTotal(INMOVILIZADO) + F1.Dias * Math.Abs(F1.Importe))
                                                Meses(Mes).NumeroPagos(INMOVILIZADO) = Math.Abs(Meses(Mes).NumeroPagos(INMOVILIZADO) + 1)
                                                Meses(Mes).ImporteAtrasadoPagado(INMOVILIZADO) = Meses(Mes).ImporteAtrasadoPagado(INMOVILIZADO) + Math.Abs(F1.ImportePagado)
                                                Meses(Mes).RatioAtrasos(INMOVILIZADO) = Meses(Mes).RatioAtrasos(INMOVILIZADO) + ((DiasRetraso - Dias) * F1.Importe)
                                                Meses(Mes).ImporteAtrasos(INMOVILIZADO) = Meses(Mes).ImporteAtrasos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                Meses(Mes).NumeroAtrasos(INMOVILIZADO) = Meses(Mes).NumeroAtrasos(INMOVILIZADO) + 1

                                                If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                    SBPCA(IdxMesAnterior).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                Else
                                                    SBPCA(IdxMes).Append("Pagado Con Atraso" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                End If
                                            End If
                                        ElseIf F1.FechaReinicio <= Me.MS(Mes).Fin Then
                                            INMOVILIZADO = InmovilizadoFra + 3
                                            If Not (NoDesagregar And INMOVILIZADO = 5) AndAlso Not (NoDesagregar And INMOVILIZADO = 2) Then

                                                ' Same pending-days rule as the quarter branch,
                                                ' measured against the month end.
                                                If F1.FechaPago = Nothing Then
                                                    If (Me.MS(Mes).Fin - F1.Fecha).TotalDays > Dias Then
                                                        DiasRetraso = CInt((Me.MS(Mes).Fin - F1.Fecha).TotalDays)
                                                    Else
                                                        DiasRetraso = Dias - DiasRetraso
                                                    End If
                                                ElseIf F1.FechaPago < Me.MS(Mes).Fin Then
                                                    DiasRetraso = CInt((F1.FechaPago - F1.Fecha).TotalDays)
                                                Else
                                                    DiasRetraso = Dias - DiasRetraso
                                                End If
                                                Meses(Mes).ImportePagos(INMOVILIZADO) = Meses(Mes).ImportePagos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                Meses(Mes).RatioTotal(INMOVILIZADO) = Meses(Mes).RatioTotal(INMOVILIZADO) + DiasRetraso * F1.Importe
                                                Meses(Mes).NumeroPagos(INMOVILIZADO) = Meses(Mes).NumeroPagos(INMOVILIZADO) + 1
                                                If DiasRetraso > Dias Then
                                                    Meses(Mes).ImporteAtrasadoPagado(INMOVILIZADO) = Meses(Mes).ImporteAtrasadoPagado(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    Meses(Mes).RatioAtrasos(INMOVILIZADO) = Meses(Mes).RatioAtrasos(INMOVILIZADO) + ((DiasRetraso - Dias) * F1.Importe)
                                                    Meses(Mes).ImporteAtrasos(INMOVILIZADO) = Meses(Mes).ImporteAtrasos(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    Meses(Mes).NumeroAtrasos(INMOVILIZADO) = Meses(Mes).NumeroAtrasos(INMOVILIZADO) + 1
                                                    If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                        SBPPFP(IdxMesAnterior).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                    Else
                                                        SBPPFP(IdxMes).Append("Pendiente de pago fuera de plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                    End If
                                                Else
                                                    Meses(Mes).ImporteLegal(INMOVILIZADO) = Meses(Mes).ImporteLegal(INMOVILIZADO) + Math.Abs(F1.Importe)
                                                    Meses(Mes).NumeroLegal(INMOVILIZADO) = Meses(Mes).NumeroLegal(INMOVILIZADO) + 1
                                                    If Year(F1.Fecha) <> YearEmpresaPrincipal Then
                                                        SBPPP(IdxMesAnterior).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                    Else
                                                        SBPPP(IdxMes).Append("Pendiente de pago en plazo" & vbTab & F1.Description & vbTab & F1.Fecha & vbTab & Math.Abs(F1.Importe) & vbTab & INMOVILIZADO & vbNewLine)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' The tallies are the real result; the returned object carries Info and ImporteF as they
        ' stand.
        Resultados = New CtrlCuentas
        Resultados.Datos = Info
        Resultados.ImporteAtrasado = 0
        Resultados.ImporteTotal = ImporteF
        Return Resultados
    End Function
    ''' <summary>
    ''' ADD/SUBSTRACT the days to get the last day of trimestre
    ''' </summary>
    ''' <param name="Inicio">first day of the trimestre</param>
    ''' <returns>sends back the date of the las day of the trimestre</returns>
    Private Function EndTrimestre(Inicio As Date) As Date
        ' Moving 80 days from the first of a month lands in the quarter's third month; in a
        ' non-leap year 1 January becomes 22 March. The day part of 'dd/MM/yy' is then replaced
        ' with what GetLastDay returns for that month and two-digit year, and CDate reads the text
        ' in the current culture.
        Inicio = Inicio.AddDays(80)
        Dim Mes As String = Main5.GetLastDay(Format(Inicio, "MM"), Format(Inicio, "yy"))
        Dim Buf As String = Format(Inicio, "dd/MM/yy")
        Mid(Buf, 1, 2) = Mes
        Return CDate(Buf)
    End Function
    Private Function EndMes(Inicio As Date) As Date
        Return DateSerial(Year(Inicio), Month(Inicio), GetLastDayOfMonth(Inicio))
    End Function
    ''' <summary>
    ''' DateSerial with day 0 of the next month rolls back to the last day of this one, and month 13
    ''' rolls into January of the next year. Example: February 2024 gives 29.
    ''' </summary>
    Private Function GetLastDayOfMonth(pDate As Date) As Integer
        GetLastDayOfMonth = Day(DateSerial(Year(pDate), Month(pDate) + 1, 0))
    End Function
    ''' <summary>
    ''' Gives an invoice's category from its journal and entry. A journal whose first character code
    ''' is above 64, which covers every letter, gives 2. Otherwise Extra2(Ejercicio) is searched for
    ''' rows with the same date and entry and an account starting with 2, then 6, then 572. The
    ''' first search with a hit returns 1, 0 or 0 in that order, and no hit returns 2. These values
    ''' index slots 0 to 2 of TRI and Meses.
    ''' </summary>
    Public Function IsInmovilizado(Fecha As String, Asiento As String, Diario As String) As Long
        If Asc(Diario) > 64 Then
            Return 2
        Else
            Dim CTAX() As String = {"2*", "6*", "572*"}
            Dim CTAX2() As Integer = {1, 0, 0}
            For I As Integer = 0 To CTAX.Length - 1
                Extra2(Ejercicio).Filter(String.Format("FECHA={0} AND ASIENTO={1} AND CUENTA LIKE {2}", Fecha, Asiento, CTAX(I)))
                If Extra2(Ejercicio).RecordCount > 0 Then Return CTAX2(I)
            Next
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Tallies of one quarter: slots 0 to 2 hold paid invoices by category and 3 to 5 pending ones.
    ''' RatioTotal, RatioAdelantado and RatioAtrasos sum days times amount, the Legal fields count
    ''' in-term items and the Atrasos fields late ones.
    ''' </summary>
    Public Class DatosTrimestreA
        Public NumeroPagos(5) As Long
        Public ImportePagos(5) As Double
        Public RatioTotal(5) As Double
        Public RatioAdelantado(5) As Double
        Public NumeroLegal(5) As Long
        Public ImporteLegal(5) As Double
        Public NumeroAtrasos(5) As Long
        Public ImporteAtrasos(5) As Double
        Public ImporteAtrasadoPagado(5) As Double
        Public RatioAtrasos(5) As Double
    End Class
    ''' <summary>
    ''' Same layout as DatosTrimestreA, for one month.
    ''' </summary>
    Public Class DatosMeses
        Public NumeroPagos(5) As Long
        Public ImportePagos(5) As Double
        Public RatioTotal(5) As Double
        Public RatioAdelantado(5) As Double
        Public NumeroLegal(5) As Long
        Public ImporteLegal(5) As Double
        Public NumeroAtrasos(5) As Long
        Public ImporteAtrasos(5) As Double
        Public ImporteAtrasadoPagado(5) As Double
        Public RatioAtrasos(5) As Double
    End Class
    ''' <summary>
    ''' Totals of the normal calculation, where only slot 0 for paid and slot 1 for unpaid invoices
    ''' are written.
    ''' </summary>
    Public Class DatosTrimestre
        Public NumeroPagos(5) As Long
        Public ImportePagos(5) As Double
        Public RatioTotal(5) As Double
        Public NumeroLegal(5) As Long
        Public ImporteLegal(5) As Double
        Public NumeroAtrasos(5) As Long
        Public ImporteAtrasos(5) As Double
        Public ImporteAtrasadoPagado(5) As Double
        Public RatioAtrasos(5) As Double
    End Class
    ''' <summary>
    ''' Bounds of a month; both dates are inclusive in the tallies, which test invoice date on or
    ''' before Fin and exclude payments before Inicio.
    ''' </summary>
    Public Structure FechaMes
        Dim Inicio As Date
        Dim Fin As Date
    End Structure
    Public Structure FechaTrimestre
        Dim Inicio As Date
        Dim Fin As Date
    End Structure
End Class
