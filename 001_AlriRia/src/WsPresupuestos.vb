Option Strict Off
Option Explicit On

Imports NSFileControl4

''' <summary>
''' WsPresupuestos reads and writes budget records in the PRESU file and compares them with amounts
''' from the PLANC or COSTO account file. It returns its results as tab-separated text with CR line
''' ends, not as objects. Setup must run first, and both constructors call it, because every data
''' method opens files through the paths it builds. Each method opens its own NSFile objects and
''' closes them before returning, so calls share no file handle.
''' </summary>
Public Class WsPresupuestos

    ''' <summary>
    ''' Assigned only by the constructor that takes a Menu; VisualizaPresupuesto is the only method
    ''' here that reads it.
    ''' </summary>
    Private M As Menu
    ''' <summary>
    ''' Full path of the PLANC file, built in Setup; LoadPresupuestos and VisualizaPresupuesto2 open
    ''' it when budgets are not analytic.
    ''' </summary>
    Private Planc1 As String = ""
    ''' <summary>
    ''' Full path of the PRESU file that holds the budget records; every data method opens it.
    ''' VisualizaPresupuesto2 declares a local NSFile with the same name, so inside that method this
    ''' path must be reached as Me.Presu1.
    ''' </summary>
    Private Presu1 As String = ""
    ''' <summary>
    ''' Full path of the COSTO file, opened instead of PLANC when the "presupuestoanalitico" setting
    ''' is "1".
    ''' </summary>
    Private Costo1 As String = ""
    Private Cartera As String = ""
    Private Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Private DatosDir As String = ""
    ''' <summary>
    ''' Passes empty strings for the configuration folder and the option list, so Opcion ends up as
    ''' a one-element array holding an empty string.
    ''' </summary>
    Public Sub New(ByVal M1 As Menu, ByVal DatosDir1 As String, ByVal Empresa1 As String)

        M = M1
        Setup("", DatosDir1, "", Empresa1)

    End Sub

    ''' <summary>
    ''' Takes the option list as one "|"-separated string, which Setup splits into Opcion; no Menu
    ''' is stored by this constructor.
    ''' </summary>
    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String)

        Setup(Configdir1, DatosDir1, Opcion1, Empresa1)

    End Sub

    ''' <summary>
    ''' Builds the three data-file paths by plain concatenation, so DatosDir1 must already end with
    ''' a path separator. The middle part comes from GetComun for the company: if GetComun returned
    ''' "01", the budget path would be DatosDir &amp; "PRESU01.NSD". Opcion1 is split on "|", and an
    ''' empty value still yields one empty element.
    ''' </summary>
    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String)

        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|"c)
        Empresa = Empresa1
        Dim Comun As String = GetComun(Empresa1, DatosDir)
        Planc1 = DatosDir & "PLANC" & Comun & ".NSD"
        Presu1 = DatosDir & "PRESU" & Comun & ".NSD"
        Costo1 = DatosDir & "COSTO" & Comun & ".NSD"

    End Sub

    ''' <summary>
    ''' Dispatches a request of the form "NAME|argument" and passes only the second segment on, so
    ''' "guardapresupuesto|a~b~..." calls GuardaPresupuesto with "a~b~...". The name is upper-cased,
    ''' so matching ignores case. Further "|" segments are dropped, and an unknown name returns an
    ''' empty string. A known name with no "|" raises an IndexOutOfRangeException here, because
    ''' partes(1) does not exist.
    ''' </summary>
    Public Function EjecutaFunction(ByVal lafunction As String) As String

        Dim partes() As String = lafunction.Split("|"c)
        Dim funcion As String
        Dim ret As String
        funcion = partes(0).ToUpper
        Select Case funcion
            Case "VISUALIZAPRESUPUESTO"
                ' Display requests go to VisualizaPresupuesto2, not VisualizaPresupuesto, so this
                ' path does not read the Menu field.
                ret = VisualizaPresupuesto2(partes(1).ToString)
            Case "GUARDAPRESUPUESTO"
                ret = GuardaPresupuesto(partes(1).ToString)
            Case Else
                ret = ""
        End Select
        EjecutaFunction = ret

    End Function

    ''' <summary>
    ''' Inserts or updates one PRESU record from a "~"-separated list and returns an empty string on
    ''' success, or "Error" followed by the exception message. Element 0 is the key and element 1 is
    ''' used only for a new record. Elements 3 through 14 fill the twelve slots of field 3 in order,
    ''' so the list needs at least 15 elements. A shorter list fails at the first missing index and
    ''' is reported through the Catch.
    ''' </summary>
    Public Function GuardaPresupuesto(ByVal Losdatos As String) As String

        Dim Planc As New NSFile("", "", False)
        Dim ParDatos() As String
        Dim errores As String

        ParDatos = Split(Losdatos, "~")
        With Planc
            Try
                .OpenFile(Presu1, System.Reflection.Assembly.GetExecutingAssembly())
                .MoveFirst()
                .SeekKey(ParDatos(0), NSFile.SeekEnum.adseekfirsteq)
                ' After the seek, a BookMark that is not positive is treated as "key not found"
                ' and a record is created; otherwise the existing record is edited in place.
                If Not .BookMark > 0 Then
                    ' Fields 1, 2, 4 and 5 are written only for a new record, so updating an
                    ' existing key keeps its stored description and its fields 4 and 5.
                    .AddNew()
                    .KField(1, 0) = ParDatos(0)
                    .KField(2, 0) = ParDatos(1)
                    .KField(4, 0) = "0"
                    .KField(5, 0) = ""
                Else
                    .Edit()
                End If
                ' The twelve slots are written for both new and edited records; ParDatos(3) lands
                ' in slot 0 and ParDatos(14) in slot 11.
                .KField(3, 0) = ParDatos(3)
                .KField(3, 1) = ParDatos(4)
                .KField(3, 2) = ParDatos(5)
                .KField(3, 3) = ParDatos(6)
                .KField(3, 4) = ParDatos(7)
                .KField(3, 5) = ParDatos(8)
                .KField(3, 6) = ParDatos(9)
                .KField(3, 7) = ParDatos(10)
                .KField(3, 8) = ParDatos(11)
                .KField(3, 9) = ParDatos(12)
                .KField(3, 10) = ParDatos(13)
                .KField(3, 11) = ParDatos(14)
                .Update()
                errores = ""
            Catch ex As Exception
                errores = "Error" & ex.Message
            Finally
                ' Closing in Finally releases the file after a successful Update and after any
                ' failure, including a failed OpenFile.
                Planc.CloseDB()
            End Try
        End With
        GuardaPresupuesto = errores

    End Function

    ''' <summary>
    ''' Lists PRESU records one line each: account, description, the sum of the twelve slots of
    ''' field 3, then the twelve slots, tab-separated with a CR after the last slot. The account
    ''' pattern, the level choice and the zero filter all come from M. Returns "MSG:No hay datos"
    ''' when no line was written, and "ERROR:" plus the full exception text on failure.
    ''' </summary>
    Public Function VisualizaPresupuesto(ByVal Losdatos As String) As String

        Dim hayreg As Boolean = False
        Dim varios1 As New H_varios
        Dim filtraratres As Boolean = False
        Dim ok As String = varios1.GetTotal2("presupuestoanalitico", "")
        Dim Salida As New System.Text.StringBuilder
        Dim Presu As New NSFile("", "", False)
        Dim aTotal As Double
        Dim aTotalGeneral As Double
        Dim i, k As Integer
        Dim Filtro As String = ""

        ' When M.GetValue(4) is "1", records whose twelve slots add up to zero are left out of the
        ' listing.
        If M.GetValue(4) = "1" Then filtraratres = True

        With Presu
            Try
                .OpenFile(Me.Presu1, System.Reflection.Assembly.GetExecutingAssembly())
                Filtro &= "Cuenta Like " & varios1.Lik(Trim(M.GetValue(0)))
                ' Option 1 keeps only level-0 records and option 2 only records above level 0; any
                ' other value adds no level clause.
                If M.GetOption = 1 Then
                    Filtro &= " and nivel = 0"
                ElseIf M.GetOption = 2 Then
                    Filtro &= " and nivel > 0"
                End If
                ' 0 and 2000000000 are passed as the bounds of the filtered range, so in practice
                ' every matching record is kept.
                .Filter(Filtro, 0, 2000000000, "", "")
                .MoveFirst()
                aTotalGeneral = 0
                While Not .Eof
                    ' The sum starts at slot 0 and adds slots 1 to 11, so slots holding 10 and 20
                    ' with the rest zero give 30.
                    aTotal = .KField(3, 0)
                    For i = 1 To 11
                        aTotal += .KField(3, i)
                    Next
                    ' The test is on the sum, not on each slot, so a record with 5 in one slot and
                    ' -5 in another totals 0 and is dropped while filtering is on.
                    If filtraratres Then
                        If Not aTotal = 0 Then
                            Salida.Append(Trim(.KField(1, 0)) & vbTab)
                            Salida.Append(.KField(2, 0) & vbTab)  ' Descripcion de la cuenta
                            Salida.Append(aTotal & vbTab)   ' Total de las columnas
                            ' k = 11 is the last slot, so it gets a CR instead of a tab to end the
                            ' line.
                            For k = 0 To 11
                                If k < 11 Then
                                    Salida.Append(.KField(3, k) & vbTab)
                                Else
                                    Salida.Append(.KField(3, k) & vbCr)
                                End If
                            Next
                            hayreg = True
                            aTotalGeneral += aTotal
                        End If
                    Else
                        Salida.Append(Trim(.KField(1, 0)) & vbTab)
                        Salida.Append(.KField(2, 0) & vbTab)  ' Descripcion de la cuenta
                        Salida.Append(aTotal & vbTab)   ' Total de las columnas
                        For k = 0 To 11
                            If k < 11 Then
                                Salida.Append(.KField(3, k) & vbTab)
                            Else
                                Salida.Append(.KField(3, k) & vbCr)
                            End If
                        Next
                        hayreg = True
                        aTotalGeneral += aTotal
                    End If
                    .MoveNext(True)
                End While
                ' The file is closed here on success and in the Catch on failure, so it is
                ' released on both paths before the result is returned.
                .CloseDB()
                If hayreg Then
                    VisualizaPresupuesto = Salida.ToString
                Else
                    VisualizaPresupuesto = "MSG:No hay datos"
                End If
            Catch ex As Exception
                .CloseDB()
                VisualizaPresupuesto = "ERROR:" & ex.ToString
            End Try
        End With

    End Function

    ''' <summary>
    ''' Builds the budget comparison report from opc, which is Losdatos split on "~". The elements
    ''' are: 0 from month, 1 to month, 2 first account, 3 last account, 4 the account length used
    ''' when SoloSaldos is "1", 5 the SoloSaldos flag, 6 a Like pattern, 7 the level choice, 8 the
    ''' zero filter. PRESU rows are read in account order and matched by key in PLANC or COSTO. They
    ''' are grouped by their leading Longitud characters, with a total after each group and a
    ''' general total at the end. Blank cells hold a non-breaking space, ChrW(160).
    ''' </summary>
    Public Function VisualizaPresupuesto2(ByVal Losdatos As String) As String

        Dim Longitud As Integer

        'MÉTODO CON FILTRO COMPARATIVO PARA MOSTRAR LAS PALABRAS CLAVE QUE TIENE LA COLUMNA DESCRIPCIÓN.
        If Trim(Losdatos) = "" Then
            ' An empty request falls back to months 1 to 12, accounts 0 to 9999999999, account
            ' length 1, SoloSaldos off, a pattern of ten "?" characters, level-0 records only, and
            ' the zero filter on.
            Losdatos = "1~12~0~9999999999~1~0~??????????~Solo Auxiliares~1"
        End If
        Dim opc As String() = Split(Losdatos, "~")
        Dim Varios1 As New H_varios
        Dim Cuantos As Integer = 0
        Dim i As Integer = 0
        Dim Resta As Double
        Dim Dif(3) As Double
        Dim TotalDeudor As String = GetTotal("PresuDeudor", DatosDir, Empresa)
        Dim TotalAcreedor As String = GetTotal("Presuacreedor", DatosDir, Empresa)
        Dim Apertura As String = ""
        Dim nix As String = ""
        Dim schar As String = ""
        Dim DeudorA() As String = Trim(TotalDeudor).Split(" "c, ","c, "."c, ":"c)
        Dim Planc As String
        Dim CuentaDesde As String
        Dim CuentaHasta As String
        Dim Digitos As String
        Dim Mayores As String
        Dim FiltroNivel As String
        Dim Filtrar0 As String
        Dim SoloSaldos As String
        Dim DesdeP As Integer
        Dim HastaP As Integer
        Dim j As Integer
        Dim Excede As Boolean = False
        ' Two files are used at once: Presu1 walks the filtered PRESU records, while Plan1 serves
        ' only key lookups, so each SeekKey moves Plan1's position and leaves Presu1's alone.
        Dim Presu1 As New NSFile("", "", False)
        Dim Plan1 As New NSFile("", "", False)
        Dim Salida As New System.Text.StringBuilder

        With Plan1
            Try
                Dim AcreedorA() As String
                Dim CuerpoP As Double
                Dim CuerpoR As Double
                Dim Porcentaje As Double
                Dim Total As Integer
                Dim Cuenta As String
                Dim keyword As String
                Dim EsAcreedor As Boolean
                Dim Mostrar As Boolean
                Dim Cumple As Boolean
                Dim Existe As Boolean
                Dim UltimoGrupo As String
                Dim Totalcp As Double
                Dim Totalrp As Double
                Dim TotalCuentasP As Double
                Dim TotalCuentasR As Double

                For Each nix In DeudorA
                    If nix.Trim = "" Then
                        'Ignoramos.
                    End If
                Next
                Array.Sort(DeudorA)

                ' The creditor prefixes come from splitting the "Presuacreedor" setting on spaces,
                ' commas, periods and colons with empty entries dropped, so "2, 3" becomes {"2",
                ' "3"}. An account counts as creditor when it starts with any of these prefixes.
                ' With an empty setting the array is empty, UBound is -1, and no account is ever
                ' creditor.
                AcreedorA = Trim(TotalAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each nix In AcreedorA
                    If nix.Trim = "" Then
                        'Ignoramos
                    End If
                Next
                Array.Sort(AcreedorA)

                FiltroNivel = ""
                ' CInt throws on a non-numeric month, and the Catch turns that into an "ERROR: "
                ' result.
                DesdeP = CInt(opc(0))
                HastaP = CInt(opc(1))
                Apertura = GetTotal("Apertura", DatosDir, Empresa)
                ' The from-after-to check applies only when Apertura is "01"; with any other
                ' Apertura value a range such as from 10 to 3 is accepted.
                If DesdeP > HastaP And Apertura = "01" Then
                    Return "ERROR Verifique bien los meses de consulta"
                End If
                'Valores por defecto
                CuentaDesde = opc(2)
                CuentaHasta = opc(3)
                Digitos = opc(4)
                SoloSaldos = opc(5)
                Mayores = opc(7)
                Filtrar0 = opc(8)
                ' Analytic budgets are compared against COSTO with ANALITICA = 1, all others
                ' against PLANC with ANALITICA = 0. Longitud, the number of leading account
                ' characters that define a group, comes from the cost levels in the first case and
                ' from the account mask in the second.
                If GetTotal("presupuestoanalitico", DatosDir, Empresa) = "1" Then
                    'Filtrando por costo
                    Planc = "COSTO"
                    FiltroNivel &= " and ANALITICA = 1"
                    Dim niveles As String = GetTotal("NivelesCosto", DatosDir, Empresa)
                    Dim Nivel1 As String = Mid(niveles, 1, 1)
                    Dim Nivel2 As String = Mid(niveles, 2, 1)
                    Dim Nivel3 As String = Mid(niveles, 3, 1)
                    Dim Nivel4 As String = Mid(niveles, 4, 2)
                    ' The first non-zero of the first three characters of NivelesCosto gives
                    ' Longitud, so "20300" gives 2 and "03000" gives 3. If all three are "0",
                    ' Longitud keeps its default of 0. Left(..., 0) is then empty for every
                    ' account, so all rows fall into a single group.
                    If Nivel1 <> "0" Then
                        Longitud = CInt(Nivel1)
                    ElseIf Nivel2 <> "0" Then
                        Longitud = CInt(Nivel2)
                    ElseIf Nivel3 <> "0" Then
                        Longitud = CInt(Nivel3)
                    End If
                Else
                    'Filtrando por planc
                    Planc = "PLANC"
                    FiltroNivel &= " and ANALITICA = 0"
                    ' The first five characters of NIVEL followed by AUX are scanned for non-zero
                    ' digits. Then the first two characters of AUX are scanned again, and
                    ' characters 3-4 of AUX are taken as one two-digit value unless they are "00".
                    ' For example, NIVEL "1230" and AUX "0012" give "12300012", so schar becomes
                    ' "1,2,3," and then "1,2,3,12". Repeated digits do no harm because only the
                    ' smallest value is used.
                    Dim caracteristicas As String = GetTotal("NIVEL", DatosDir, Empresa) & GetTotal("AUX", DatosDir, Empresa)
                    Dim Auxiliar As String = GetTotal("AUX", DatosDir, Empresa)
                    For i = 1 To 5
                        If IsNumeric(Mid(caracteristicas, i, 1)) And Not Mid(caracteristicas, i, 1) = "0" Then
                            schar &= Mid(caracteristicas, i, 1) & ","
                        End If
                    Next
                    For i = 1 To 2
                        If IsNumeric(Mid(Auxiliar, i, 1)) And Not Mid(Auxiliar, i, 1) = "0" Then
                            schar &= Mid(Auxiliar, i, 1) & ","
                        End If
                    Next
                    'Analizando los últimos dos dígitos del auxiliar
                    If IsNumeric(Mid(Auxiliar, 3, 2)) And Not Mid(Auxiliar, 3, 2) = "00" Then
                        schar &= Mid(Auxiliar, 3, 2)
                    End If

                    'Aquí obtenemos la posición donde debe cortar cada grupo tipo incial de cada conjunto de cuentas de la máscara
                    Dim Clases() As String = schar.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    ' The parts are sorted as numbers, not as text, so "12" sorts after "3", and
                    ' the smallest becomes Longitud: 1 in the example above. If no non-zero digit
                    ' was found, the array is empty, Clases(0) throws, and the Catch returns an
                    ' "ERROR: " result.
                    Array.Sort(Clases, Function(a As String, b As String) CInt(a).CompareTo(CInt(b)))
                    Longitud = CInt(Clases(0))
                End If

                Presu1.OpenFile(Me.Presu1, System.Reflection.Assembly.GetExecutingAssembly())
                'Sub-Filtro por nivel
                Select Case Mayores.ToUpper
                    Case "SOLO MAYORES"
                        FiltroNivel &= " and NIVEL > 0"
                    Case "SOLO AUXILIARES"
                        FiltroNivel &= " and NIVEL = 0"
                    Case "NIVEL 1"
                        FiltroNivel &= " and NIVEL = 1"
                    Case "NIVEL 2"
                        FiltroNivel &= " and NIVEL = 2"
                    Case "NIVEL 3"
                        FiltroNivel &= " and NIVEL = 3"
                    Case "NIVEL 4"
                        FiltroNivel &= " and NIVEL = 4"
                    Case "NIVEL 5"
                        FiltroNivel &= " and NIVEL = 5"
                End Select
                ' Every clause so far was added with a leading " and ", so dropping the first five
                ' characters turns " and ANALITICA = 0 and NIVEL = 0" into "ANALITICA = 0 and
                ' NIVEL = 0". FiltroNivel always holds the ANALITICA clause by this point, so the
                ' cut always applies.
                If FiltroNivel <> "" Then
                    FiltroNivel = Mid(FiltroNivel, 6, Len(FiltroNivel))
                End If
                ' The pattern and the account range are appended after the cut, so they keep their
                ' own " and " joiners.
                FiltroNivel &= " and Cuenta Like " & Varios1.Lik(Trim(opc(6)))
                FiltroNivel &= " and cuenta >= " & CuentaDesde
                FiltroNivel &= " and cuenta <= " & CuentaHasta
                If Planc = "PLANC" Then
                    ' PLANC or COSTO is opened according to the branch chosen above, matching the
                    ' ANALITICA clause in the filter.
                    Plan1.OpenFile(Me.Planc1, System.Reflection.Assembly.GetExecutingAssembly())
                Else
                    Plan1.OpenFile(Me.Costo1, System.Reflection.Assembly.GetExecutingAssembly())
                End If
                Plan1.MoveFirst()
                'Realizamos un sub-filtro para ver qué cuentas mostraremos
                If Not SoloSaldos = "1" Then
                    Presu1.Filter(FiltroNivel, 0, 2000000000, "", "")
                Else
                    If Planc = "COSTO" Then
                        FiltroNivel = "ANALITICA = 1"
                    Else
                        FiltroNivel = "ANALITICA = 0"
                    End If
                    Presu1.Filter(FiltroNivel, 0, 2000000000, "", "")
                End If
                'Ordenamos la tabla por el número de cuenta
                Presu1.MoveFirst()
                ' Sorting by account is needed for the grouping below, which only compares each
                ' account with the current group's prefix. Without it, one prefix could be split
                ' into several group totals.
                Presu1.Sort("cuenta")

                ' Total is the record count after filtering; it is used only at the end, to choose
                ' between the report and "MSG:No hay datos".
                Total = Presu1.RecordCount
                ' Two non-breaking spaces mark that no group has started yet; the first listed row
                ' replaces this value.
                UltimoGrupo = ChrW(160) & ChrW(160)
                Totalcp = 0
                Totalrp = 0
                TotalCuentasP = 0
                TotalCuentasR = 0
                ' For PLANC reports, month 0 becomes the Apertura month, and months 13 and 14
                ' become Varios1.UltimoMes of it, before either month reaches the amount lookups.
                ' COSTO reports use the months as given.
                If Planc = "PLANC" Then
                    Select Case DesdeP
                        Case 0
                            DesdeP = CInt(Apertura)
                        Case 13, 14
                            DesdeP = Varios1.UltimoMes(CInt(Apertura))
                    End Select
                    Select Case HastaP
                        Case 0
                            HastaP = CInt(Apertura)
                        Case 13, 14
                            HastaP = Varios1.UltimoMes(CInt(Apertura))
                    End Select
                End If
                While Not Presu1.Eof
                    Existe = True
                    EsAcreedor = False
                    Mostrar = False
                    Cumple = False
                    Cuenta = Trim(Presu1.KField(1, 0))
                    CuerpoP = 0
                    ' CuerpoP is the PRESU amount for the month range, as returned by
                    ' Varios1.GetDHSPresu for the current record.
                    CuerpoP += Varios1.GetDHSPresu(Presu1, DesdeP, HastaP, Apertura)
                    ' Only PLANC records whose field 5 is "0" are tested against the creditor
                    ' prefixes; with prefixes {"2","3"}, account "21001" is creditor and "11001"
                    ' is not.
                    If Planc = "PLANC" AndAlso Presu1.KField(5, 0) = "0" Then
                        For j = 0 To UBound(AcreedorA)
                            keyword = AcreedorA(j)
                            If Left(Cuenta, Len(keyword)) = keyword Then
                                EsAcreedor = True
                                Exit For
                            End If
                        Next
                    End If
                    ' The account is looked up by exact key in PLANC or COSTO. When it is found,
                    ' CuerpoR is the sum of the first two values GetDHS writes into Dif, rounded
                    ' to 2 decimals. When it is missing, CuerpoR is 0 and Existe is False, which
                    ' later marks the row with "*".
                    Plan1.SeekKey(Cuenta, NSFile.SeekEnum.adseekfirsteq)
                    If Plan1.BookMark > 0 Then
                        Varios1.GetDHS(Plan1, DesdeP, HastaP, Dif, Apertura)
                        CuerpoR = RoundD(Dif(0) + Dif(1), 2)
                        Existe = True
                    Else
                        CuerpoR = 0
                        Existe = False
                    End If
                    ' With Filtrar0 = "1", a row is hidden only when both amounts round to 0.00;
                    ' "0" or any other value shows every row.
                    If Filtrar0 = "0" Then
                        Mostrar = True
                    ElseIf Filtrar0 = "1" Then
                        If Not RoundD(CuerpoP, 2) = 0 Or Not RoundD(CuerpoR, 2) = 0 Then
                            Mostrar = True
                        Else
                            Mostrar = False
                        End If
                    Else
                        Mostrar = True
                    End If
                    If Planc = "COSTO" Then
                        EsAcreedor = False
                    End If
                    If Mostrar Then
                        ' With SoloSaldos = "1", only accounts whose trimmed length equals Digitos
                        ' are listed, so Digitos "5" keeps "11001" and drops "110". A non-numeric
                        ' Digitos makes CInt fail and ends in the Catch.
                        If SoloSaldos = "1" Then
                            If Len(Trim(Cuenta)) = CInt(Trim(Digitos)) Then
                                Cumple = True
                            End If
                        Else
                            Cumple = True
                        End If
                        ' Cuantos counts listed rows. A group total is written when this account's
                        ' first Longitud characters differ from those of the group's first
                        ' account. With Longitud 1, rows 1101, 1102 and 2101 produce a "Total
                        ' Grupo 1" line just before 2101, carrying the sums of 1101 and 1102.
                        If Cumple Then
                            Cuantos += 1
                            If Cuantos = 1 Then
                                UltimoGrupo = Trim(Cuenta)
                            ElseIf Left(UltimoGrupo, Longitud) <> Left(Trim(Cuenta), Longitud) Then
                                If UltimoGrupo <> ChrW(160) & ChrW(160) Then
                                    ' The group percentage is the absolute deviation of the
                                    ' account-file total from the PRESU total. Totalcp 200 and
                                    ' Totalrp 250 give |250/200*100 - 100| = 25. A zero PRESU
                                    ' total gives 0 instead of dividing.
                                    If Totalcp <> 0 Then Porcentaje = Totalrp / Totalcp * 100 - 100 Else Porcentaje = 0
                                    If Porcentaje < 0 Then
                                        Porcentaje *= -1
                                    End If
                                    ' The group line holds a blank, "Total Grupo" with the prefix,
                                    ' both totals, then the percentage and absolute difference.
                                    ' These last two go either in the next two cells or two cells
                                    ' further right. For PLANC, the choice depends on which total
                                    ' is larger and on whether the group's first account starts
                                    ' with a creditor prefix.
                                    If Planc = "PLANC" Then
                                        Dim Grupo As String = Left(UltimoGrupo, Longitud)
                                        Dim GrupoEsAcreedor As Boolean = False
                                        For j = 0 To UBound(AcreedorA)
                                            keyword = AcreedorA(j)
                                            If Left(UltimoGrupo, Len(keyword)) = keyword Then
                                                GrupoEsAcreedor = True
                                                Exit For
                                            End If
                                        Next
                                        ' For creditor groups the two values shift right when the
                                        ' account-file total is larger; for other groups, when the
                                        ' PRESU total is larger. A non-creditor group with 200 and
                                        ' 250 gets 25 and 50 in the next two cells.
                                        keyword = Left(UltimoGrupo, Longitud)
                                        Salida.Append(ChrW(160) & vbTab)
                                        Salida.Append("Total Grupo" & ChrW(160) & keyword & vbTab)
                                        Salida.Append(Totalcp & vbTab)
                                        Salida.Append(Totalrp & vbTab)
                                        If GrupoEsAcreedor Then
                                            Resta = Totalcp - Totalrp
                                            If Resta < 0 Then
                                                Resta *= -1
                                            End If
                                            If Totalrp > Totalcp Then
                                                Salida.Append(ChrW(160) & vbTab)
                                                Salida.Append(ChrW(160) & vbTab)
                                                Salida.Append(Porcentaje & vbTab)
                                                Salida.Append(Resta & vbCr)
                                            Else
                                                Salida.Append(Porcentaje & vbTab)
                                                Salida.Append(Resta & vbCr)
                                            End If
                                        Else
                                            Resta = Totalrp - Totalcp
                                            If Resta < 0 Then
                                                Resta *= -1
                                            End If
                                            If Totalcp > Totalrp Then
                                                Salida.Append(ChrW(160) & vbTab)
                                                Salida.Append(ChrW(160) & vbTab)
                                                Salida.Append(Porcentaje & vbTab)
                                                Salida.Append(Resta & vbCr)
                                            Else
                                                Salida.Append(Porcentaje & vbTab)
                                                Salida.Append(Resta & vbCr)
                                            End If
                                        End If
                                        ' Group totals are added to the general totals and reset
                                        ' only at a break, so each row's amounts count in exactly
                                        ' one group.
                                        TotalCuentasP += Totalcp
                                        TotalCuentasR += Totalrp
                                        Salida.Append("_" & ChrW(160) & vbCr)
                                        Totalcp = 0
                                        Totalrp = 0
                                    Else
                                        ' COSTO groups use the same layout and shift right when
                                        ' the account-file total is larger, as creditor groups do.
                                        keyword = Left(UltimoGrupo, Longitud)
                                        Salida.Append(ChrW(160) & vbTab)
                                        Salida.Append("Total Grupo" & ChrW(160) & keyword & vbTab)
                                        Salida.Append(Totalcp & vbTab)
                                        Salida.Append(Totalrp & vbTab)
                                        Resta = Totalcp - Totalrp
                                        If Resta < 0 Then
                                            Resta *= -1
                                        End If
                                        If Totalrp > Totalcp Then
                                            Salida.Append(ChrW(160) & vbTab)
                                            Salida.Append(ChrW(160) & vbTab)
                                            Salida.Append(Porcentaje & vbTab)
                                            Salida.Append(Resta & vbCr)
                                        Else
                                            Salida.Append(Porcentaje & vbTab)
                                            Salida.Append(Resta & vbCr)
                                        End If
                                        Salida.Append("_" & ChrW(160) & vbCr)
                                        TotalCuentasP += Totalcp
                                        TotalCuentasR += Totalrp
                                        Totalcp = 0
                                        Totalrp = 0
                                    End If
                                End If
                                ' The new group starts from this account, so its prefix is what
                                ' the following rows are compared with.
                                UltimoGrupo = Trim(Cuenta)
                            End If
                            ' Each detail line has nine cells: account, title from
                            ' LgVarios.GetTitulo, PRESU amount, account-file amount, four
                            ' comparison cells, and a marker that is "*" when the account was not
                            ' found in the account file.
                            Salida.Append(Cuenta & vbTab)
                            Salida.Append(LgVarios.GetTitulo(Cuenta, DatosDir, Empresa) & vbTab)
                            ' For creditor accounts the PRESU amount is shown with its sign
                            ' reversed, and that reversed value is also what Totalcp adds up.
                            If EsAcreedor Then
                                CuerpoP *= -1
                            End If
                            ' An amount that rounds to zero is shown as a non-breaking space, not
                            ' 0. The account-file amount is also blank when the account is
                            ' missing.
                            If RoundD(CuerpoP, 2) <> 0 Then
                                Salida.Append(CuerpoP & vbTab)
                            Else
                                Salida.Append(ChrW(160) & vbTab)
                            End If
                            If Existe Then
                                If EsAcreedor Then
                                    If CuerpoR <> 0 Then
                                        Salida.Append(CuerpoR & vbTab)
                                    Else
                                        Salida.Append(ChrW(160) & vbTab)
                                    End If
                                ElseIf CuerpoR <> 0 Then
                                    Salida.Append(CuerpoR & vbTab)
                                Else
                                    Salida.Append(ChrW(160) & vbTab)
                                End If
                            Else
                                Salida.Append(ChrW(160) & vbTab)
                            End If
                            Totalcp += CuerpoP
                            Totalrp += CuerpoR
                            ' Both values are negated here. CuerpoP was already negated above, so
                            ' this restores its stored sign while CuerpoR changes sign; the
                            ' percentage and the Excede test use these values. Totalcp and Totalrp
                            ' were updated before this step and are not affected.
                            If EsAcreedor Then
                                CuerpoR = -CuerpoR
                                CuerpoP = -CuerpoP
                            End If
                            ' The row percentage is |CuerpoR/CuerpoP*100 - 100|, or 0 when CuerpoP
                            ' is 0; for 400 and 300 it is 25.
                            If CuerpoP <> 0 Then
                                Porcentaje = CuerpoR / CuerpoP * 100 - 100
                            Else
                                Porcentaje = 0
                            End If
                            If Porcentaje < 0 Then
                                Porcentaje *= -1
                            End If
                            Excede = False
                            ' When the account-file amount is larger, the percentage and absolute
                            ' difference go in cells 7 and 8 after two blanks. Otherwise they go
                            ' in cells 5 and 6, followed by two blanks. A difference that rounds
                            ' to 0.00 leaves the percentage cell blank. CuerpoP 400 and CuerpoR
                            ' 300 give 25 and 100 in cells 5 and 6.
                            If CuerpoR > CuerpoP Then
                                Excede = True
                            End If
                            If Excede Then
                                Salida.Append(ChrW(160) & vbTab)
                                Salida.Append(ChrW(160) & vbTab)
                                If RoundD(CuerpoR - CuerpoP, 2) <> 0 Then
                                    Salida.Append(Porcentaje & vbTab)
                                Else
                                    Salida.Append(ChrW(160) & vbTab)
                                End If
                                ' An exact zero difference leaves a blank; the other two branches
                                ' both write the absolute difference.
                                If CuerpoR - CuerpoP < 0 Then
                                    Salida.Append((CuerpoR - CuerpoP) * -1 & vbTab)
                                ElseIf CuerpoR - CuerpoP > 0 Then
                                    Salida.Append(CuerpoR - CuerpoP & vbTab)
                                Else
                                    Salida.Append(ChrW(160) & vbTab)
                                End If
                            Else
                                If RoundD(CuerpoR - CuerpoP, 2) <> 0 Then
                                    Salida.Append(Porcentaje & vbTab)
                                Else
                                    Salida.Append(ChrW(160) & vbTab)
                                End If
                                If CuerpoR - CuerpoP < 0 Then
                                    Salida.Append((CuerpoR - CuerpoP) * -1 & vbTab)
                                ElseIf CuerpoR - CuerpoP > 0 Then
                                    Salida.Append(CuerpoR - CuerpoP & vbTab)
                                Else
                                    Salida.Append(ChrW(160) & vbTab)
                                End If
                                Salida.Append(ChrW(160) & vbTab)
                                Salida.Append(ChrW(160) & vbTab)
                            End If
                            If Existe Then
                                Salida.Append(ChrW(160) & vbCr)
                            Else
                                Salida.Append("*" & vbCr)
                            End If
                        End If
                    End If
                    Presu1.MoveNext(True)
                End While
                ' The last group never meets a break inside the loop, so its total line is written
                ' here, followed by the general total. Nothing is written when no row was listed.
                If Cuantos > 0 Then
                    Dim GrupoAcreedor As Boolean = False
                    If Planc = "PLANC" Then
                        ' Creditor status of the last group is decided as inside the loop, from a
                        ' prefix match on the group's first account.
                        Dim Grupo As String = Left(UltimoGrupo, Longitud)
                        For j = 0 To UBound(AcreedorA)
                            keyword = AcreedorA(j)
                            If Left(UltimoGrupo, Len(keyword)) = keyword Then
                                GrupoAcreedor = True
                                Exit For
                            End If
                        Next
                    End If
                    keyword = Left(UltimoGrupo, Longitud)
                    Salida.Append(ChrW(160) & vbTab)
                    Salida.Append("Total Grupo" & ChrW(160) & keyword & vbTab)
                    TotalCuentasP += Totalcp
                    TotalCuentasR += Totalrp
                    Salida.Append(Totalcp & vbTab)
                    Salida.Append(Totalrp & vbTab)
                    If Totalcp <> 0 Then Porcentaje = Totalrp / Totalcp * 100 - 100 Else Porcentaje = 0
                    If Porcentaje < 0 Then
                        Porcentaje = -Porcentaje
                    End If
                    ' In this final group line, COSTO shifts the two cells right when the
                    ' account-file total is larger. Creditor groups shift when it is smaller, and
                    ' other groups when the PRESU total is larger.
                    If Planc = "COSTO" Then
                        If Totalrp > Totalcp Then
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Totalrp - Totalcp & vbCr)
                        Else
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Totalcp - Totalrp & vbCr)
                        End If
                    ElseIf GrupoAcreedor Then
                        Resta = Totalcp - Totalrp
                        If Resta < 0 Then
                            Resta = -Resta
                        End If
                        If Totalrp < Totalcp Then
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Resta & vbCr)
                        Else
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Resta & vbCr)
                        End If
                    Else
                        Resta = Totalrp - Totalcp
                        If Resta < 0 Then
                            Resta = -Resta
                        End If
                        If Totalcp > Totalrp Then
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(ChrW(160) & vbTab)
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Resta & vbCr)
                        Else
                            Salida.Append(Porcentaje & vbTab)
                            Salida.Append(Resta & vbCr)
                        End If
                    End If
                    ' The general line compares the sums over all groups, and no percentage is
                    ' written either way. When the account-file sum is larger, the difference goes
                    ' in the eighth cell after two blanks and an empty cell. Otherwise the PRESU
                    ' excess goes in the sixth cell with blanks around it.
                    Salida.Append("_" & ChrW(160) & vbCr)
                    Salida.Append(ChrW(160) & vbTab)
                    Salida.Append("Total General" & ChrW(160) & vbTab)
                    Salida.Append(TotalCuentasP & vbTab)
                    Salida.Append(TotalCuentasR & vbTab)
                    If TotalCuentasR > TotalCuentasP Then
                        Salida.Append(ChrW(160) & vbTab)
                        Salida.Append(ChrW(160) & vbTab)
                        Salida.Append(vbTab)
                        Salida.Append(TotalCuentasR - TotalCuentasP & vbCr)
                    Else
                        Salida.Append(ChrW(160) & vbTab)
                        Salida.Append(TotalCuentasP - TotalCuentasR & vbTab)
                        Salida.Append(ChrW(160) & vbTab)
                        Salida.Append(ChrW(160) & vbCr)
                    End If
                End If
                ' Both files are closed before returning on the normal path, and in the Catch on
                ' the error path. The early return for bad months happens before either file is
                ' opened.
                Plan1.CloseDB()
                Presu1.CloseDB()
                If Total > 0 And Cuantos > 0 Then
                    Return Salida.ToString
                Else
                    Return "MSG:No hay datos"
                End If

            Catch ex As Exception
                Plan1.CloseDB()
                Presu1.CloseDB()
                Return "ERROR: " & ex.ToString
            End Try

        End With

    End Function
    ''' <summary>
    ''' Loads budget grid rows for the accounts named by the PresuDeudor and PresuAcreedor prefix
    ''' settings. The account list comes from COSTO when "presupuestoanalitico" is "1" and from
    ''' PLANC otherwise; the monthly amounts come from PRESU. The Empresa parameter shadows the
    ''' field and is the value the settings are read with. An error text is returned when the
    ''' analytic setting is "0" and both prefix lists are empty.
    ''' </summary>
    Public Function LoadPresupuestos(ByVal Empresa As String, ByVal GrdName As String) As String

        Dim strBuilder As New System.Text.StringBuilder
        Dim Costo As String = GetTotal("presupuestoanalitico", DatosDir, Empresa)
        Dim Deudor As String = GetTotal("PresuDeudor", DatosDir, Empresa)
        Dim Acreedor As String = GetTotal("PresuAcreedor", DatosDir, Empresa)
        If Costo = "0" And Deudor = "" And Acreedor = "" Then
            Return "ERROR: Los presupuestos no están configurados"
        End If
        ' The debtor list is split on spaces and the creditor list on commas, so "1 5" gives
        ' {"1","5"} and "2,3" gives {"2","3"}.
        Dim PresuDeudor() As String = Split(Deudor, " ")
        Dim PresuAcreedor() As String = Split(Acreedor, ",")

        'Debo saber si verificar la cuenta costo o planc
        Dim Cta As New NSFile("", "", False)
        Dim Presu As New NSFile("", "", False)

        With Cta
            Try
                If Costo = "1" Then
                    Cta.OpenFile(Me.Costo1, System.Reflection.Assembly.GetExecutingAssembly())
                Else
                    Cta.OpenFile(Me.Planc1, System.Reflection.Assembly.GetExecutingAssembly())
                End If
                Presu.OpenFile(Me.Presu1, System.Reflection.Assembly.GetExecutingAssembly())
                'Aquí iré llenando la información con la función LOAD PRESUPUESTOS2
                If Deudor = "" And Acreedor = "" Then
                    strBuilder.Append(LoadPresu2(PresuDeudor, Cta, Presu))
                Else
                    If Not Deudor = "" Then
                        strBuilder.Append(LoadPresu2(PresuDeudor, Cta, Presu))
                    End If
                    If Not Acreedor = "" Then
                        strBuilder.Append(LoadPresu2(PresuAcreedor, Cta, Presu))
                    End If
                End If
                Return strBuilder.ToString
            Catch ex As Exception
                Return ("Error" & ex.ToString)
            Finally
                ' Both files are closed in Finally, so they are released after the Return inside
                ' Try as well as after an error.
                Cta.CloseDB()
                Presu.CloseDB()
            End Try
        End With

        Return ""

    End Function

    ''' <summary>
    ''' Builds one text line per account for LoadPresupuestos; Presu1 receives the account file
    ''' (PLANC or COSTO) and Presu2 the PRESU file. PresuDeudor is whichever prefix list the caller
    ''' passes. For each prefix, accounts matching the prefix followed by "*" are walked, and those
    ''' whose field 3 slot 0 is "0" are listed.
    ''' </summary>
    Public Function LoadPresu2(ByVal PresuDeudor() As String, ByVal Presu1 As NSFile, ByVal Presu2 As NSFile) As String

        Dim StrBuilder As New System.Text.StringBuilder
        Dim p As Integer
        Dim mes As Integer
        Dim TotalMeses As Double = 0
        Dim Meses(11) As Double
        Dim obras As New System.Text.StringBuilder

        For p = 0 To UBound(PresuDeudor)
            ' Each prefix runs its own filter pass, so overlapping or repeated prefixes such as
            ' "1" and "11" list the same account more than once.
            Presu1.Filter("Cuenta like " & PresuDeudor(p) & "*", 0, 2000000000, "", "")
            Presu1.MoveFirst()
            While Not Presu1.Eof
                obras.Clear()
                If Presu1.KField(3, 0) = "0" Then
                    ' The total is reset for each account. Meses is reused, but all twelve entries
                    ' are overwritten whenever a PRESU record is found.
                    TotalMeses = 0
                    StrBuilder.Append(Presu1.KField(1, 0) & vbTab & Presu1.KField(2, 0))
                    obras.Append(Presu1.KField(1, 0) & "~" & Presu1.KField(2, 0))
                    ' When the account has a PRESU record, each month is rounded to 2 decimals
                    ' before being added, so the total is the sum of rounded values: twelve months
                    ' of 100 give 1200.
                    Presu2.SeekKey(Presu1.KField(1, 0), NSFile.SeekEnum.adseekfirsteq)
                    If Presu2.BookMark > 0 Then
                        'Recorro las columnas
                        For mes = 0 To 11
                            Meses(mes) = RoundD(Presu2.KField(3, mes), 2)
                            TotalMeses += Meses(mes)
                        Next
                        'Llenaré el total en la columna total
                        StrBuilder.Append(vbTab & TotalMeses)
                        ' obras repeats the same values joined with "~", as
                        ' account~name~total~month1...month12. It is appended as one final tab
                        ' cell, so each line carries its data twice.
                        obras.Append("~" & TotalMeses)
                        For mes = 0 To 11
                            StrBuilder.Append(vbTab & Meses(mes))
                            obras.Append("~" & Meses(mes))

                        Next
                    Else
                        ' Thirteen "0,00" cells stand in for the total and the twelve months,
                        ' keeping the column count the same as for accounts with a PRESU record.
                        For mes = 0 To 12
                            StrBuilder.Append(vbTab & "0,00")
                            obras.Append("~0,00")
                        Next
                    End If
                    StrBuilder.Append(vbTab & obras.ToString)
                    StrBuilder.Append(vbCrLf)
                End If
                Presu1.MoveNext(True)
            End While
        Next

        LoadPresu2 = StrBuilder.ToString

    End Function

End Class
