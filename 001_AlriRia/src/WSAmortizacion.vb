' Manages fixed-asset records and their ledger accounts for one company. The constructor reads a
' two-character code from the company file and uses it to build the paths of the company's asset
' file and chart-of-accounts file; the other methods open these as needed and close them before
' returning. Nuevo turns menu input into a new asset record: it takes codes from GetNewCtas, sets
' the useful life through SetVidaUtil and adds any missing accounts to the chart. The remaining
' methods answer list queries, report assets whose amortization ends within a date range, build
' journal lines for disposals and rewrite asset codes in bulk.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports NSFileControl4
Imports System.Web.UI
Imports Newtonsoft.Json
Imports System.Text.Json.Serialization
Imports System.Text.Json
Imports Infragistics.Excel.Serialization
Imports System.Web.Script.Serialization
Public Class WSAmortizacion
    Public User$ = "", AppPath$ = ""
    Public Menu As Menu
    ''' <summary>
    ''' GC equal to "1" makes GetNewCtas read the amortization configuration from the data folder
    ''' with the company code instead of from the configuration folder.
    ''' </summary>
    Public ID$ = "", UserName$ = "", GC$ = ""
    Private Empresa$ = ""
    Private ConfigDir$ = ""
    Private DatosDir$ = ""
    ''' <summary>
    ''' Preset to two spaces because FileGet reads as many characters as the string already holds,
    ''' so the constructor reads exactly two characters from the company file.
    ''' </summary>
    Private comun$ = Space(2)
    ''' <summary>
    ''' Full paths of the chart-of-accounts and asset files, both built in the constructor from
    ''' DatosDir and comun.
    ''' </summary>
    Private PlanC$ = ""
    Private Inmo$ = ""
    Private Emp$ = ""
    Private GrafDir$ = ""

    Public Sub New(ConfigDir1$, DatosDir1$, Empresa1$)
        ConfigDir = ConfigDir1$
        DatosDir = DatosDir1$
        Empresa = Empresa1$
        ' A name containing a backslash is taken as a full path; otherwise the file is looked up
        ' in the data folder with the .nst extension.
        If Empresa1.Contains("\") Then
            Emp = Empresa
        Else
            Emp = DatosDir & Empresa & ".nst"
        End If
        ' Stops construction with error 50500 when the company file is absent, so the remaining
        ' methods can assume PlanC and Inmo were built.
        If Not File.Exists(Emp) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        Dim lArchEmp As Integer = FreeFile()
        FileOpen(lArchEmp, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(lArchEmp, comun, 1, False)
        FileClose(lArchEmp)
        PlanC = DatosDir & "PLANC" & comun & ".NSD"
        Inmo = DatosDir & "INMO3" & comun & ".NSD"
    End Sub

    ''' <summary>
    ''' Arch "1" reads the "Material 07" concept list and any other value reads "Intangible". It
    ''' returns the first two characters of the first tab-separated entry that contains Concepto, or
    ''' "00" when no entry matches.
    ''' </summary>
    Public Function GetConNum$(Arch$, Concepto$)
        Dim t$() = MainMenu.SharedSubs.LeerConcepto2(IIf(Arch = "1", "Material 07", "Intangible").ToString, ConfigDir, "").Split(vbTab)
        For i% = 0 To t.GetUpperBound(0)
            If t(i).Contains(Concepto) Then
                Return t(i).Substring(0, 2)
            End If
        Next
        Return "00"
    End Function

    ''' <summary>
    ''' The menu supplies the description (value 0), the material flag (1), a "text, account" key
    ''' (3) and values 4 and 5; HiddenData field 4 holds the amortization percentage. It returns the
    ''' new asset code.
    ''' </summary>
    Public Function Nuevo$()
        Dim P3Key$ = Menu.GetValue(3)
        Dim DescInmo$ = Menu.GetValue(0)
        ' Keeps the text after the first comma and appends "00"; with no comma, IndexOf gives -1,
        ' so the whole key is used.
        P3Key = P3Key.Substring(P3Key.IndexOf(",") + 1).Trim & "00"
        ' The GetNewCtas result is split on "|": t(0) is the asset code, and t(1) to t(3) are the
        ' asset, accumulated-amortization and expense accounts.
        Dim t$() = GetNewCtas(P3Key).Split("|")
        Dim t1$() = Menu.HiddenData.Split(vbTab)

        Dim Inmov As New NSFile
        With Inmov
            .OpenFile(Inmo, Reflection.Assembly.GetExecutingAssembly())
            .AddNew()
            .KField(1) = t(0)
            .KField(2) = DescInmo
            .KField(5) = t(1)
            .KField(6) = t(2)
            .KField(7) = t(3)
            .KField(8) = "01"
            .KField(10) = IIf(Menu.GetValue(1) = "1", "M", "I").ToString
            .KField(11) = GetConNum(Menu.GetValue(1), Menu.GetValue(3))
            .KField(13) = Menu.GetValue(4)
            ' Writes years, months and end-of-amortization date into fields 14, 15 and 25 of the
            ' record being added, so it has to run between AddNew and Update.
            SetVidaUtil(Inmov, t1(4), Format(Now, "dd/MM/yy"))
            .KField(16) = t1(4)
            .KField(17) = "1"
            .KField(18) = Menu.GetValue(5)
            .KField(22) = Format(Now, "dd/MM/yy")
            .KField(23) = Format(Now, "dd/MM/yy")
            .Update()
            .CloseDB()
        End With

        Dim Cta As New NSFile
        With Cta
            .OpenFile(PlanC, Reflection.Assembly.GetExecutingAssembly())
            For i% = 1 To 3
                ' A chart account is created only when the exact key is not found. Existing
                ' accounts keep their description; new ones take the asset description and 0 in
                ' field 3.
                If .SeekKey(t(i), NSFile.SeekEnum.adSeekFirstEQ) = 0 Then
                    .AddNew()
                    .KField(1) = t(i)
                    .KField(2) = DescInmo
                    .KField(3) = "0"
                    .Update()
                End If
            Next
            .CloseDB()
        End With
        Cta = Nothing
        Return t(0)
    End Function

    ''' <summary>
    ''' Does nothing when the percentage is not numeric. CInt rounds a decimal percentage to the
    ''' nearest integer before the life is worked out.
    ''' </summary>
    Public Sub SetVidaUtil(Inmov As NSFile, Porcien$, FechaEntradaFuncion$)
        If IsNumeric(Porcien) Then
            Dim Porcent% = CInt(Porcien)
            Dim Meses% = 0, Ano% = 0
            ' Guards the integer division against zero; a zero or negative percentage still writes
            ' 0 years and 0 months.
            If Val(Porcent) > 0 AndAlso Val(Porcent) > 0 Then
                ' The life is 100 divided by the percentage. For 8%, 100 \ 8 gives 12 years, and the
                ' remaining 4 of 8 give (4 * 12 / 8) + 0.5 = 6.5, so 6 months. The months round
                ' halves to even.
                Ano = 100 \ Porcent
                Meses = ((100 Mod Porcent) * 12 / Porcent) + 0.5
            End If


            Inmov.KField(14) = CStr(Ano)
            Inmov.KField(15) = CStr(Meses)

            ' The end date is derived by FechaFinAmort from the entry date and the life just
            ' computed.
            Inmov.KField(25) = FechaFinAmort(FechaEntradaFuncion, CStr(Ano), CStr(Meses))
        End If
    End Sub

    ''' <summary>
    ''' "LIST|text" returns the asset listing, "GETNEWCTAS|account" returns the proposed codes, and
    ''' any other option returns an empty string.
    ''' </summary>
    Public Function Consultar$(Opcion$)
        Dim res$ = ""
        Select Case True
            Case Opcion.StartsWith("LIST") : res = List(Opcion)
            Case Opcion.StartsWith("GETNEWCTAS")
                Dim t$() = Opcion.Split("|")
                Return GetNewCtas(t(1))
            Case Else : Return ""
        End Select

        Return res
    End Function

    ''' <summary>
    ''' Expects at least "LIST|" in Opcion. Each line is the asset code, a tab and the trimmed
    ''' description, and lines end with CRLF.
    ''' </summary>
    Public Function List$(Opcion$)
        Dim tOpciones$() = Opcion.Split("|")
        Dim lista As New StringBuilder
        Dim Inmov As New NSFile
        With Inmov
            .OpenFile(Inmo, Reflection.Assembly.GetExecutingAssembly())
            ' The string comparison with "" is true only for non-empty text, so an empty filter
            ' lists every record.
            If tOpciones(1) > "" Then .Filter("Descripcion LIKE *" & tOpciones(1) & "*") 'Filtrar por la descripcion si se indico.
            .MoveFirst()
            While Not .Eof
                lista.Append(.KField(1) & vbTab & .KField(2).Trim & vbCrLf)
                .MoveNext(True)
            End While
            .CloseDB()
        End With
        Inmov = Nothing
        Return lista.ToString
    End Function

    ''' <summary>
    ''' Returns the asset code, then "|" and the asset, accumulated-amortization and expense
    ''' accounts in that order. Each account is followed by a tab and its chart description when the
    ''' final seek leaves a current record.
    ''' </summary>
    Public Function GetNewCtas$(Cuenta$)
        ' DigitosCta is the full account length from the auxiliary-digits setting, while
        ' ConfigAmort.DigitosSubtotal is the length of the group prefix.
        Dim Longitud% = GetMaxAux(GetTotal("AUX", DatosDir, Empresa))
        Dim DigitosCta% = Longitud%
        Dim Salida$(10)
        Dim Cuenta1$, NumCuenta$, CuentaActivoI$, c1$
        Dim DigitoActual% = 0, CA$, CG$, CtaGasto$, t$, i%
        Dim ConfigAmort As New ConfigAmortX

        Dim Sufijo$ = ConfigDir
        If GC = "1" Then Sufijo = DatosDir
        If Sufijo = ConfigDir Then
            ConfigAmort = GetConfigAmort1(Sufijo, ConfigDir)
        Else
            ConfigAmort = GetConfigAmort1(Sufijo, ConfigDir, comun)
        End If

        Dim Ctas$ = ""
        ' Pads the given account with zeros and cuts it to the subtotal length. For example,
        ' "213100" with 4 subtotal digits gives "2131".
        Cuenta1 = Left(Trim(Cuenta) & "0000000000", ConfigAmort.DigitosSubtotal)
        Dim Cta As New NSFile
        Dim FileRead As New NSFile
        FileRead.OpenFile(Inmo, Reflection.Assembly.GetExecutingAssembly())
        With Cta
            .OpenFile(PlanC, Reflection.Assembly.GetExecutingAssembly())
            If ConfigAmort.CodigoAutomatico = 1 Then
                ' Seeks just before the highest possible code in the group. With Cuenta1 "2131"
                ' and 10 digits, the key is "2131009999", so the record found is the last asset
                ' code below it.
                Ctas = (Cuenta1 & "0099999").Substring(0, DigitosCta)
                FileRead.SeekKey(Ctas, NSFile.SeekEnum.adSeekBefore)
                If FileRead.BookMark = 0 Then 'Esta vacio el archivo
                    ' The first code of a group ends in 1. For example, "2131" with 10 digits
                    ' gives "2131" plus "000001", that is "2131000001".
                    NumCuenta = Cuenta1 & Right("0000001", DigitosCta - ConfigAmort.DigitosSubtotal)
                ElseIf FileRead.KField(1).Substring(0, Len(Cuenta1)) <> Cuenta1 Then 'Si no hay nada con esa cuenta
                    NumCuenta = Cuenta1 & Right("0000001", DigitosCta - ConfigAmort.DigitosSubtotal)
                Else
                    Ctas = FileRead.KField(1)
                    If Left(Ctas, ConfigAmort.DigitosSubtotal) <> Left(Cuenta1, ConfigAmort.DigitosSubtotal) Then
                        NumCuenta = Left(Cuenta1 & "0000000000", DigitosCta)
                        Mid(NumCuenta, DigitosCta, 1) = "1"
                    ElseIf Len(Trim(Ctas)) = DigitosCta Then
                        ' A full-length last code is incremented numerically; "2131000005" becomes
                        ' "2131000006". Trim removes the leading space that Str adds to positive
                        ' numbers.
                        NumCuenta = Trim(Str(Val(Ctas) + 1))
                    Else
                        NumCuenta = Left(Cuenta1 & "0000000000", DigitosCta)
                        Mid(NumCuenta, DigitosCta, 1) = "1"
                    End If
                End If
                ' When the proposed code already exists as a chart account, GetNextCuenta supplies
                ' another one in the group.
                If .SeekKey(NumCuenta, NSFile.SeekEnum.adSeekFirstEQ) Then NumCuenta = GetNextCuenta(Cta, Cuenta1, DigitosCta)
                Salida(1) = NumCuenta
            End If

            If ConfigAmort.Contabilizar = 0 Then 'Si no se va a contabilizar la venta de inmovilizado
                CuentaActivoI = Left(Trim(Cuenta1) & Trim(ConfigAmort.DatosCuentaActivo), DigitosCta)
                Salida(8) = CuentaActivoI
                c1 = ConfigAmort.DatosCuentaAmortizacion
                ' Each letter A to K in the template (ASCII 65 to 75) is replaced by the character
                ' of Cuenta1 at that letter's position, where A is 1. For example, "28BCD0" with
                ' Cuenta1 "2131" becomes "281310".
                For i = 1 To Len(ConfigAmort.DatosCuentaAmortizacion)
                    DigitoActual = Asc(Mid(ConfigAmort.DatosCuentaAmortizacion, i, 1))
                    Select Case DigitoActual
                        Case Is > 64
                            If DigitoActual < 76 Then Mid(c1, i, 1) = Mid(Cuenta1, DigitoActual - 64)
                    End Select
                Next
                Salida(9) = Left(c1, DigitosCta)

                CA = ConfigAmort.DatosCuentaGastos
                For i = 1 To Len(ConfigAmort.DatosCuentaGastos)
                    DigitoActual = Asc(Mid(ConfigAmort.DatosCuentaGastos, i, 1))
                    Select Case DigitoActual
                        Case Is > 64
                            If DigitoActual < 76 Then Mid(CA, i, 1) = Mid(Cuenta1, DigitoActual - 64)
                    End Select
                Next
                Salida(10) = Left(CA, DigitosCta)
            Else
                ' Mode 0 reuses the asset code, mode 1 asks GetNextCuenta for a free account, and
                ' mode 2 appends the configured digits to the group prefix.
                Select Case ConfigAmort.CuentaActivo
                    Case 0 'Igual que el Inmovilizado del coste
                        Salida(8) = Salida(1)
                    Case 1
                        Salida(8) = GetNextCuenta(Cta, Cuenta1, DigitosCta)
                    Case 2
                        Salida(8) = Left(Cuenta1 & Trim(ConfigAmort.DatosCuentaActivo), DigitosCta)

                End Select

                Select Case ConfigAmort.CuentaAmortizacion
                    Case 0
                        Salida(9) = Process(Cuenta1, ConfigAmort.DatosCuentaAmortizacion, DigitosCta)
                    Case 1
                        t = Process(Cuenta1, ConfigAmort.DatosCuentaAmortizacion, DigitosCta)
                        Salida(9) = GetNextCuenta(Cta, t, DigitosCta)
                End Select

                Select Case ConfigAmort.CuentaGastos
                    Case 0
                        Salida(10) = Process(Cuenta1, ConfigAmort.DatosCuentaGastos, DigitosCta)
                    Case 1

                        t = Process(Cuenta1, ConfigAmort.DatosCuentaGastos, DigitosCta)
                        Salida(10) = GetNextCuenta(Cta, t, DigitosCta)
                End Select
            End If

            ' Aligns the last four digits of the code and the three accounts to the highest of
            ' them, compared as text. For example, endings "0006" and "0012" both become "0012";
            ' an account already above the code is left as it is.
            If ConfigAmort.Contabilizar = 1 Then
                Cuenta1 = Right(Salida(1), 4)
                For i = 8 To 10
                    If Right(Salida(i), 4) > Cuenta1 Then Cuenta1 = Right(Salida(i), 4)
                Next
                Mid(Salida(1), Len(Salida(1)) - 3, 4) = Cuenta1
                For i = 8 To 10
                    If Right(Salida(i), 4) < Cuenta1 Then Mid(Salida(i), Len(Salida(i)) - 3, 4) = Cuenta1
                Next
            End If

            Dim s$ = Salida(1)
            For i = 8 To 10
                s &= "|" & Salida(i)
                ' The seek result is not tested; BookMark decides whether a description is
                ' appended.
                .SeekKey(Salida(i), NSFile.SeekEnum.adSeekFirstEQ)

                If .BookMark > 0 Then
                    s &= vbTab & .KField(2)
                End If
            Next

            .CloseDB()
            FileRead.CloseDB()
            Return s
        End With
    End Function
    Public Function RevisarBajasyFinalizacion(Parametros$) As String
        ' ================================================================
        ' PASO 1 - Generar informe de elementos a dar de baja o finalizar
        ' Recorre el archivo INMO#n.nsd y busca elementos con fecha de
        ' finalización de amortización dentro del rango
        ' de fechas indicado en Parametros "dd/mm/yy|dd/mm/yy".
        ' Devuelve las líneas de informe.
        ' ================================================================
        Dim partes$() = Parametros.Split("|"c)
        ' Parametros must hold the two dates separated by "|". Both are parsed with the current
        ' culture, and the range includes both ends.
        If partes.Length < 2 Then
            Return "ERROR: Debe indicar las fechas inicial y final."
        End If

        Dim fechaIni As DateTime, fechaFin As DateTime
        Dim strFechaIni$ = partes(0).Trim()
        Dim strFechaFin$ = partes(1).Trim()
        If Not DateTime.TryParse(strFechaIni, fechaIni) OrElse
           Not DateTime.TryParse(strFechaFin, fechaFin) Then
            Return "ERROR: Las fechas del informe no son validas."
        End If
        If fechaIni > fechaFin Then
            Return "ERROR: La fecha inicial no puede ser posterior a la fecha final."
        End If
        Dim M201 As Integer = Year(CDate("01/01/" & GetTotal("Año", DatosDir, Empresa)))

        Dim salida As New System.Text.StringBuilder
        Dim Cont As New System.Text.StringBuilder
        Dim Inmov As New NSFile
        Dim Cta As New NSFile

        Try
            With Inmov
                .OpenFile(Inmo, Reflection.Assembly.GetExecutingAssembly())
                Cta.OpenFile(PlanC, Reflection.Assembly.GetExecutingAssembly())

                With Inmov
                    .MoveFirst()
                    While Not .Eof
                        ' Skips records whose field 54 equals 1, records whose field 26 does not
                        ' parse as a date, and records whose date falls outside the range.
                        If Val(.KField(54)) = 1 Then
                            .MoveNext(True)
                            Continue While
                        End If
                        Dim fechaPercepa As DateTime
                        If Not DateTime.TryParse(.KField(26).Trim(), fechaPercepa) Then
                            .MoveNext(True)
                            Continue While
                        End If
                        If fechaPercepa < fechaIni OrElse fechaPercepa > fechaFin Then
                            .MoveNext(True)
                            Continue While
                        End If
                        Dim dbPercepa As Double = cCDbl(.KField(18))
                        Dim dbPercepaA As Double = cCDbl(.KField(28))
                        Dim dbVida As Double = cCDbl(.KField(19))
                        ' The pending amount is field 18 minus field 28, and the last column
                        ' subtracts field 19 from it. For example, 5000, 3000 and 1500 give 2000
                        ' and 500.
                        Dim percepaPendiente As Double = dbPercepa - dbPercepaA
                        Dim vidaPendiente As Double = dbVida
                        Dim vidaAmortizada As Double = percepaPendiente - vidaPendiente
                        ' Each report line has ten tab-separated columns, with the third and
                        ' fourth empty. Amounts use "###,###,##0.00", so 1234.5 prints as 1,234.50
                        ' with the culture's separators.
                        salida.Append(String.Join(vbTab, {.KField(1).Trim(), .KField(2).Trim(), "", "", .KField(5).Trim(), Format(percepaPendiente, "###,###,##0.00"), .KField(6).Trim(), Format(vidaPendiente, "###,###,##0.00"), Format(vidaAmortizada, "###,###,##0.00"), .KField(26).Trim()}))
                        salida.Append(vbCrLf)
                        .MoveNext(True)
                    End While
                End With

                ' The report lines are followed by "/@" and the text in Cont. The Finally block
                ' still closes both files after this Return.
                Return salida.ToString() & "/@" & Cont.ToString()

            End With

        Catch ex As Exception
            Return "ERROR al revisar bajas y finalizaciones: " & ex.Message
        Finally
            Cta.CloseDB()
            Inmov.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Each CRLF-separated line holds 15 tab-separated fields, from the element code up to the
    ''' reference. Lines with an empty first field, such as a trailing blank line, are skipped.
    ''' Journal lines for all elements are joined into one string.
    ''' </summary>
    Public Function ContabilizarBajas(Parametros$) As String

        Dim listaBaja() As String = Split(Parametros, vbCrLf)
        Dim partstring() As String = {}
        Dim TextoBaja As String = ""
        Dim DescripcionBaja As String = ""
        Dim CodigoBaja As String = ""
        Dim Tipo As String = ""
        Dim TipoBaja As String = ""
        Dim CtaResultado As String = ""
        Dim TipoIvaBaja As String = ""
        Dim PrecioVenta As String = ""
        Dim CtaAmortAcum As String = ""
        Dim CtaActivo As String = ""
        Dim CtaCliente As String = ""
        Dim CtaIva As String = ""
        Dim ValorAmortuzacion As String = ""
        Dim ValorAdquisicion As String = ""
        Dim ValorNeto As String = ""
        Dim Referencia As String = ""
        Dim TipoIva As TipoIva
        Dim TotalFacturado As Double
        Dim ValorIVA As Double
        Dim suma As Double = 0
        Dim Cabecera As New StringBuilder
        Dim Lineas As New StringBuilder
        Dim Bajas As New StringBuilder

        Try
            For fila As Integer = 0 To listaBaja.Length - 1
                ' A non-empty line with fewer than 15 fields raises an index error, and the catch
                ' then returns only the error text, dropping the lines already built.
                partstring = Split(listaBaja(fila), vbTab)

                If partstring(0) <> "" Then
                    CodigoBaja = Trim(partstring(0))
                    DescripcionBaja = Trim(partstring(1))
                    Tipo = Trim(partstring(2))
                    TipoBaja = Trim(partstring(3))
                    CtaResultado = Trim(partstring(4))
                    CtaCliente = Trim(partstring(5))
                    CtaIva = Trim(partstring(6))
                    PrecioVenta = Trim(partstring(7))
                    TipoIvaBaja = Trim(partstring(8))
                    CtaActivo = Trim(partstring(9))
                    ValorAdquisicion = Trim(partstring(10))
                    CtaAmortAcum = Trim(partstring(11))
                    ValorAmortuzacion = Trim(partstring(12))
                    ValorNeto = Trim(partstring(13))
                    Referencia = Trim(partstring(14))

                    suma = 0.0
                    TotalFacturado = 0.0
                    ValorIVA = 0.0
                    ' The comparison uses the upper-case accented word, so "enajenación" matches
                    ' as well.
                    Select Case TipoBaja.ToUpper
                        Case "ENAJENACIÓN"
                            TextoBaja = "Venta de Inmovilizado"

                            TipoIva = GetTipoIva(TipoIvaBaja.ToString, ConfigDir, Empresa, DatosDir)
                            ' VAT is the price times the rate from GetTipoIva divided by 100. For
                            ' example, 1000 at 21 gives 210 and a total of 1210.
                            ValorIVA = CDbl(PrecioVenta) * CDbl(TipoIva.Iva) / 100
                            TotalFacturado = CDbl(PrecioVenta) + ValorIVA

                            ' Lineas holds the middle of each journal line (reference, an empty
                            ' field and the text), and Cabecera holds the tail ("1", an empty
                            ' field, the code and CRLF). Every line therefore reads account,
                            ' reference, empty, text, side, amount, 1, empty, code.
                            Lineas.Clear()
                            Lineas.Append(",")
                            Lineas.Append(Referencia)
                            Lineas.Append(",")
                            Lineas.Append("")
                            Lineas.Append(",")
                            Lineas.Append(TextoBaja.Trim)
                            Lineas.Append(",")

                            Cabecera.Clear()
                            Cabecera.Append(",")
                            Cabecera.Append("1")
                            Cabecera.Append(",")
                            Cabecera.Append("")
                            Cabecera.Append(",")
                            Cabecera.Append(CodigoBaja)
                            Cabecera.Append(vbCrLf)

                            Bajas.Append(CtaCliente)
                            Bajas.Append(Lineas.ToString)
                            Bajas.Append("1")
                            Bajas.Append(",")
                            ' Side 1 lines carry positive amounts and side 2 lines carry negated
                            ' ones. Str writes a leading space or a minus sign and always uses a
                            ' period for decimals.
                            Bajas.Append(Str(TotalFacturado))
                            Bajas.Append(Cabecera.ToString)
                            suma = TotalFacturado

                            Bajas.Append(CtaAmortAcum)
                            Bajas.Append(Lineas.ToString)
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append(Str(ValorAmortuzacion))
                            Bajas.Append(Cabecera.ToString)
                            suma += CDbl(ValorAmortuzacion)

                            Bajas.Append(CtaActivo)
                            Bajas.Append(Lineas.ToString)
                            Bajas.Append("2")
                            Bajas.Append(",")
                            Bajas.Append(Str(-CDbl(ValorAdquisicion)))
                            Bajas.Append(Cabecera.ToString)
                            suma -= CDbl(ValorAdquisicion)

                            Bajas.Append(CtaIva)
                            Bajas.Append(Lineas.ToString)
                            Bajas.Append("2")
                            Bajas.Append(",")
                            Bajas.Append(Str(-ValorIVA))
                            Bajas.Append(Cabecera.ToString)
                            suma -= ValorIVA

                            Bajas.Append(CtaResultado)
                            Bajas.Append(Lineas.ToString)
                            ' suma adds the customer and accumulated depreciation amounts and
                            ' subtracts the asset and VAT amounts. A positive balance is written
                            ' on side 2 with its sign flipped; zero or negative (a loss) goes on
                            ' side 1, flipped too. For example, price 1000 at 21% VAT (1210 total),
                            ' 3000 depreciated and 5000 cost give -1000, a debit of 1000.
                            If suma > 0 Then
                                Bajas.Append("2")
                                Bajas.Append(",")
                                Bajas.Append(Str(-suma))
                            Else
                                Bajas.Append("1")
                                Bajas.Append(",")
                                Bajas.Append(Str(-suma))
                            End If
                            Bajas.Append(Cabecera.ToString)
                        Case Else
                            ' Any type other than a sale produces three lines without VAT or
                            ' customer: the cost is credited to the asset, and the accumulated
                            ' amortization and the net value are put on side 1 of their accounts.
                            ' Types other than "DETERIORO" are labelled as destruction.
                            If TipoBaja.ToUpper = "DETERIORO" Then
                                TextoBaja = "Baja por deterioro del elemento"
                            Else
                                TextoBaja = "Baja por destrucción del elemento"
                            End If

                            Bajas.Append(CtaActivo)
                            Bajas.Append(",")
                            Bajas.Append(Referencia)
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(TextoBaja.Trim)
                            Bajas.Append(",")
                            Bajas.Append("2")
                            Bajas.Append(",")
                            Bajas.Append(Str(-CDbl(ValorAdquisicion)))
                            Bajas.Append(",")
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(CodigoBaja)
                            Bajas.Append(vbCrLf)

                            Bajas.Append(CtaAmortAcum)
                            Bajas.Append(",")
                            Bajas.Append(Referencia)
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(TextoBaja.Trim)
                            Bajas.Append(",")
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append(Str(CDbl(ValorAmortuzacion)))
                            Bajas.Append(",")
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(CodigoBaja)
                            Bajas.Append(vbCrLf)

                            Bajas.Append(CtaResultado)
                            Bajas.Append(",")
                            Bajas.Append(Referencia)
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(TextoBaja.Trim)
                            Bajas.Append(",")
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append(Str(CDbl(ValorNeto)))
                            Bajas.Append(",")
                            Bajas.Append("1")
                            Bajas.Append(",")
                            Bajas.Append("")
                            Bajas.Append(",")
                            Bajas.Append(CodigoBaja)
                            Bajas.Append(vbCrLf)

                    End Select
                End If
            Next fila
            Return Bajas.ToString
        Catch ex As Exception
            Return "ERROR al contabilizar bajas: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every asset code from its asset account in field 5. Codes of 7 to 9 characters are
    ''' widened to 10 by inserting zeros after the first zero found from the fourth character on, so
    ''' "2130005" becomes "2130000005".
    ''' </summary>
    Function IgualarCuentaActivoConCodigo() As String
        Dim INMOFile = New NSFile("", "", False)
        Try
            INMOFile.OpenFile(Me.Inmo, Reflection.Assembly.GetExecutingAssembly())
            INMOFile.MoveFirst()
            While Not INMOFile.Eof
                Dim cta As String = INMOFile.KField(5).Trim
                ' Accounts of other lengths, or ones with no zero from the fourth character on,
                ' are copied into the code unchanged.
                If cta.Length >= 7 AndAlso cta.Length < 10 Then
                    Dim primerCero = cta.IndexOf("0"c, 3)
                    If primerCero >= 0 Then
                        cta = cta.Insert(primerCero + 1, New String("0"c, 10 - cta.Length))
                    End If
                End If
                INMOFile.Edit()
                INMOFile.KField(1) = cta
                INMOFile.Update()
                INMOFile.MoveNext(True)
            End While
            Return "OK"
        Catch ex As Exception
            Return "Error al igualar cuenta de Activo con Código de elemento"
        Finally
            INMOFile.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' CantDig "8", "9" or "10" adds 5, 6 or 7 zeros after the three-digit group, giving codes of
    ''' that length. Any other value leaves cad empty, so the first code of a group is just the
    ''' group number.
    ''' </summary>
    Function RENUMERARCODIGOELEMENTOAMORTIZACION(CantDig As String) As String
        Dim Inmov As New NSFile
        Dim cad As String = ""
        Dim InmovEj(299) As Long

        ' The file is opened before the Try, so a failure to open reaches the caller instead of
        ' returning the ERROR text.
        Inmov.OpenFile(Inmo, Reflection.Assembly.GetExecutingAssembly())
        With Inmov
            .MoveFirst()
            Select Case CantDig
                Case "8"
                    cad = "00000"
                Case "9"
                    cad = "000000"
                Case "10"
                    cad = "0000000"
            End Select
            Try
                While Not .Eof
                    Dim grupo As String = Left(.KField(1).Trim, 3)
                    ' Codes whose first three digits fall outside 201 to 299 are numbered together
                    ' under group 200, which keeps every index within the array bounds.
                    If Val(grupo) < 201 Or Val(grupo) > 299 Then grupo = "200"
                    ' A counter of zero means the group has not been seen yet. Its first element
                    ' gets the group followed by zeros, for example "213" with "00000" gives
                    ' 21300000, and each later element in file order gets the next number.
                    If InmovEj(grupo) = 0 Then
                        InmovEj(grupo) = grupo & cad
                    Else
                        InmovEj(grupo) += 1
                    End If
                    .Edit()
                    .KField(1) = CStr(InmovEj(grupo))
                    .Update()
                    .MoveNext(True)
                End While
                Return "OK"
            Catch ex As Exception
                Return "ERROR: No se han podido renumerar los elementos"
            Finally
                .CloseDB()
            End Try
        End With
    End Function
End Class
