''' <summary>
''' Computes straight-line depreciation schedules for fixed-asset records of the INMO3 table. It
''' turns them into tab-separated report text, accounting entry lines and write-backs of accumulated
''' and net values, alongside helpers that validate, list, copy and attach files to those records.
''' Depreciation entry points open the shared Inmo3 cursor, call GetNatural for the fiscal-year
''' dates, set mode and option fields, then run calc_amort2 on each record. calc_amort2 drives
''' Calcular_amortizacion month by month, which hands each period to setupdata and, in listing mode,
''' to AddListData2, whose group totals DoSumas flushes. Almost every working value is a class
''' field, so results depend on what the starting entry point set.
''' </summary>
Public Class NsAmortizaciones
    ''' <summary>
    ''' Single table cursor shared by the entry points: each opens it through
    ''' MainMenu.SharedSubs.OpenTable, the calculation methods read and edit its current record, and
    ''' it is closed when the entry point finishes.
    ''' </summary>
    Dim Inmo3 As New NSFileControl4.NSFile()
    ''' <summary>
    ''' Main output buffer; the report-building entry points clear it first, then append
    ''' tab-separated rows and summary lines here and return its text.
    ''' </summary>
    Dim Sbinf As New Text.StringBuilder
    ''' <summary>
    ''' Holds the per-group total lines written by DoSumas; the listing reports append it after a
    ''' "---" marker once every record has been processed.
    ''' </summary>
    Dim SbInfTotal As New Text.StringBuilder
    ''' <summary>
    ''' Accounting entry lines appended by Grabar, two lines for each booked period, returned as the
    ''' result of ContabilizarAmortizacion.
    ''' </summary>
    Dim SbInfConta As New Text.StringBuilder
    Dim Direc As String
    Dim comun As String
    ''' <summary>
    ''' Fiscal-year start date text in the form "01/MM/yyyy", set by GetNatural; listings start from
    ''' it, and elements disposed before it are dropped unless IncluirBajas is True.
    ''' </summary>
    Dim Inicio As String
    ''' <summary>
    ''' Fiscal-year end date text set by GetNatural; AddListData2 compares a disposal date with it
    ''' before adding a disposed element's accumulated amount to the group total.
    ''' </summary>
    Dim Fecha_Fin As String
    Dim Sdate As String
    ''' <summary>
    ''' calc_amort2 sets this to 1, and AddListData2 writes the last-amortization date through
    ''' PutField only when it is 0.
    ''' </summary>
    Dim Contabilizar As Integer
    Dim sepmil As String
    Dim sepdec As String
    Public CuentaAlta As String
    Dim Alta As Boolean
    Dim Tablas(4) As String
    ''' <summary>
    ''' Running totals: row 1 holds the current account group and row 0 the grand totals. Columns 0
    ''' to 5 are initial value, month amount, year amount, accumulated amount, net value and element
    ''' count. DoSumas prints row 1, adds it into row 0 and zeroes it.
    ''' </summary>
    Dim TotalPorCuenta(1, 5) As Double
    ''' <summary>
    ''' Number of leading characters of field 1 that form the grouping key for totals and
    ''' separators: 9 in DoAmortizaciones and the accounting and single-element entry points, 3 in
    ''' DoAmortizaciones2.
    ''' </summary>
    Dim Control As Byte
    Dim Ubicaciones(200, 1) As String
    Dim ActiveNreg As Long
    Dim Loading As Boolean
    Dim adjustp As Integer
    Dim CField As Integer
    Dim Desde_Fecha As Date
    Dim Hasta_Fecha As Date
    Dim NumAsiento As String
    Dim DontAsk As Boolean
    Dim Modificado As Boolean
    Dim AnyBaja As Boolean
    Dim OldGrupo As String
    ''' <summary>
    ''' When nonzero, calc_amort2 uses this as the period length in months instead of the value in
    ''' field 8.
    ''' </summary>
    Dim MesoAño As Integer
    Dim ConfigAmort As ConfigAmortX
    ''' <summary>
    ''' Moratorium ranges paired by index with MoratoriaHasta. Index 0 is never read: calc_amort2
    ''' checks ranges only when the upper bound is above 0, and starts from index 1.
    ''' </summary>
    Dim MoratoriaDesde() As Date
    Dim MoratoriaHasta() As Date
    ''' <summary>
    ''' When True, AddListData2 adds the prior accumulated amount from field 28 back into the
    ''' accumulated column and into its group total.
    ''' </summary>
    Dim IncluirAnterior As Boolean
    Dim TempFiName As String
    Dim TempFiNum As Integer
    Dim CtaActiva As String
    ''' <summary>
    ''' When False, calc_amort2 skips elements disposed before Inicio, and AddListData2 prints a
    ''' disposed element only if it still has a month or year amount.
    ''' </summary>
    Dim IncluirBajas As Boolean
    ''' <summary>
    ''' When True, a disposed element's accumulated amount is shown in brackets, reset to zero and
    ''' kept out of the month, year and accumulated totals.
    ''' </summary>
    Dim NoSumarBajas As Boolean
    Dim IncluirCentros As Boolean
    Dim IncluirCanales As Boolean
    ''' <summary>
    ''' Index of the centre field; when 0, AddListData2 never calls AcumularCentros.
    ''' </summary>
    Dim CCField As Integer
    Dim TotalCentro(,) As Double
    Dim ControlCentro As String
    Dim MaxAuxAmort As Integer
    Dim TemMens() As String
    Dim dhdat1(,) As Integer
    Dim dhdat2(,) As String
    ''' <summary>
    ''' Opening month of the fiscal year as used by the schedule. calc_amort2 sets it to 1, and
    ''' GetNatural fills only a local variable of the same name.
    ''' </summary>
    Dim Apertura As Integer
    ''' <summary>
    ''' True when the fiscal year is the calendar year. GetNatural sets it, but calc_amort2 forces
    ''' it back to True before each element is computed.
    ''' </summary>
    Dim Natural As Boolean
    Dim Centro As String
    Dim Resto1 As Double
    Dim Valor2 As Double
    Dim Valor3 As Double
    Dim TEMPERIODO As Double
    Dim InicioDone As Boolean
    Dim y As Integer
    Dim valor As Double
    Dim SkipCheck As Boolean
    Dim ActiveAmortFecha As String
    Dim Ret1 As Integer
    Dim Ret2 As Integer
    Dim Final As Boolean
    Dim porcx As String
    Dim valorActual As Double
    Dim FechaFinal1 As Date
    Dim FechaUltAmort As Date
    ''' <summary>
    ''' Date of the last period booked by Grabar. calc_amort2 writes the totals back to the record
    ''' only when this is later than 1 January 1900, that is, only when Grabar ran for the element.
    ''' </summary>
    Dim lastamortdate As Date
    ''' <summary>
    ''' In accounting mode, ImportePrevio sums periods that were already booked or fall before the
    ''' range, and Impamortizado sums the periods booked in this run. calc_amort2 writes their total
    ''' to field 19.
    ''' </summary>
    Dim ImportePrevio As Double
    Dim Impamortizado As Double
    Dim newia As Double
    Dim vi As Double
    Dim vant As Double
    Dim Baja As Boolean
    Dim AFecha As Date
    Dim BFecha As Date
    Dim counter As Integer
    Dim cuenta As Integer
    Dim diff As Double
    Dim sep As String
    Dim ZZ As Integer
    Dim Sumar As Double
    Dim Tformat As String
    Dim spccounter As String
    Dim spcimport0 As Double
    Dim spcimport1 As Double
    Dim spcimport2 As Double
    Dim spcimport3 As Double
    Dim spcimport4 As Double
    Dim PerTotal As Double
    Dim ValorResidual As Double
    Dim FechaInicio As Date
    Dim ValorInicial As Double
    ''' <summary>
    ''' Depreciable base, the initial value less the residual value. Calcular_amortizacion trims any
    ''' month that would push AcumuladoTotal past it.
    ''' </summary>
    Dim Tamortizacion As Double
    ''' <summary>
    ''' Running total of the amounts passed through setupdata, seeded from field 28 and capped at
    ''' ValorFinal.
    ''' </summary>
    Dim ImpTotal As Double
    Dim Period As Integer
    Dim Aano As Integer
    Dim AMes As Integer
    Dim Parcial As Single
    Dim ValorFinal As Double
    Dim ControlMes As Integer
    Dim Resto As Double
    Dim Baja1 As Boolean
    Dim vida_util_digitos As Integer
    Dim TDigitos As Integer
    Dim Cuota_por_digito As Double
    Dim COEFICIENTE As Single
    Dim CuotaLineal As Double
    Dim FechaFinal As Date
    Dim Finished As Boolean
    ''' <summary>
    ''' Depreciation type from field 17. Only type 1 produces a schedule; the other cases compute
    ''' nothing.
    ''' </summary>
    Dim TipoAmort As Integer
    Dim DP As Boolean
    Dim X As Integer
    ''' <summary>
    ''' Index into the rate arrays currently in force. Slot 0 is the base rate, and
    ''' Calcular_amortizacion switches to slot 1 or 2 from the year and month of that revision
    ''' onward.
    ''' </summary>
    Dim ActiveMode As Integer
    ''' <summary>
    ''' Highest index of the per-rate arrays below. Slot 0 is the base rate from field 16; slots 1
    ''' and 2 are revisions with rates in fields 31 and 32 and dates in fields 29 and 30.
    ''' </summary>
    Dim NR As Integer = 2
    Dim PorCien(NR) As Single
    Dim FechaRevision(NR) As String
    Dim vida_util_a(NR) As Integer
    Dim v_util(NR) As Single
    Dim RAño(NR) As Integer
    Dim RMes(NR) As Integer
    Dim ImporteAnual(NR) As Double
    Dim ImportePeriodo(NR) As Double
    Dim VidaMasLarga As Integer
    ''' <summary>
    ''' Daily depreciation amount for each rate slot: the annual amount divided by 365, or by 366 in
    ''' a leap year.
    ''' </summary>
    Dim DayValue(NR) As Double
    Dim NumDays As Integer
    Dim TotalAño As Double
    Dim MesCounter As Integer
    Dim AcumuladoTotal As Double
    Dim AcumuladoAño As Double
    Dim AcumuladoMes As Double
    Dim FechaInicioEjercicio As Date
    Dim OldFechaInicioEjercicio As Date
    Dim ChangeOver As Boolean
    Dim CheckBaja As Boolean
    Dim FechaBaja As String
    Dim HFecha As Date
    Dim PCount As Integer
    Dim PSum As Double
    Dim MesInicio As Integer
    Dim RoundDigets As Double
    Dim MoratoriaStart As Date
    Dim MoratoriaEnd As Date
    Dim Moratoria As Boolean
    Dim MoratoriaImporte As Double
    Dim CheckMoratoria As Boolean
    Dim MoratoriaCounter As Integer
    Dim MoratoriaPEnd As Date
    Dim Rd As Integer
    ''' <summary>
    ''' When 0, the prior accumulated amount in field 28 is loaded into AcumuladoTotal. Any other
    ''' value subtracts field 28 from the initial value instead and starts AcumuladoTotal at 0.
    ''' </summary>
    Dim DeSumaanterior As Integer
    ''' <summary>
    ''' Selects what each period does: 1 lists a single element's schedule, 2 books accounting
    ''' entries for periods in the date range, 3 produces one summary row per element for the
    ''' listing.
    ''' </summary>
    Dim MODO As Integer
    ''' <summary>
    ''' When True, AddListData2 writes the accumulated amount (field 19), the net value (field 20)
    ''' and the computed end date (field 25) back to the record.
    ''' </summary>
    Dim Update As Boolean
    ''' <summary>
    ''' Scans every INMO3 record for field values that would break the tab and line-break layout
    ''' used by all the reports. For each record with problems, it writes a line with key fields 1
    ''' and 2, then one tab-indented line per problem and a blank line. Any exception makes the
    ''' result the string "ERROR".
    ''' </summary>
    Public Function InformeValidacionElementos(Parametros As String, Datosdir As String, EmpresaCn As String, Globaldatadir As String) As String
        ' C025 trae directorio
        Dim Sbinej As New Text.StringBuilder
        Sbinf.Clear()
        MainMenu.SharedSubs.OpenTable(Inmo3, EmpresaCn, "INMO3", Datosdir)
        Try
            While Not Inmo3.Eof
                Sbinej.Clear()
                ' Field 0 is skipped; each remaining field gets at most one character complaint,
                ' because the ElseIf chain stops at the first match, tab first.
                For i As Integer = 1 To Inmo3.FieldCount - 1
                    ' InStr returns the 1-based position of the character, and any nonzero
                    ' position counts as True.
                    If InStr(Inmo3.Fields(i).ToString, Chr(9)) Then
                        Sbinej.Append(Chr(9))
                        Sbinej.Append("Campo " & Inmo3.FieldName(i) & " tiene un tabulador" & vbCrLf)

                    ElseIf InStr(Inmo3.Fields(i), vbCrLf) Then
                        Sbinej.Append(Chr(9))
                        Sbinej.Append("Campo " & Inmo3.FieldName(i) & " tiene un salto de linea" & vbCrLf)
                    ElseIf InStr(Inmo3.Fields(i), vbLf) Then
                        Sbinej.Append(Chr(9))
                        Sbinej.Append("Campo " & Inmo3.FieldName(i) & " tiene un salto de linea" & vbCrLf)
                    ElseIf InStr(Inmo3.Fields(i), vbCr) Then
                        Sbinej.Append(Chr(9))
                        Sbinej.Append("Campo " & Inmo3.FieldName(i) & " tiene un salto de linea" & vbCrLf)
                    End If
                    Select Case Inmo3.FieldType(i)

                        Case 5
                            ' Fields whose type code is 5 are checked with IsDate, but only those
                            ' with an index below 23 are reported.
                            If Not IsDate(Inmo3.Fields(i)) And i < 23 Then
                                Sbinej.Append(Chr(9))
                                Sbinej.Append("Campo " & Inmo3.FieldName(i) & " Fecha incorrecta" & vbCrLf)
                            End If

                    End Select
                Next
                ' Only records that produced at least one complaint appear in the result.
                If Trim(Sbinej.ToString) <> "" Then
                    Sbinf.Append(Inmo3.KField(1) & Chr(9) & Inmo3.KField(2) & vbCrLf)
                    Sbinf.Append(Sbinej.ToString)
                    Sbinf.Append(vbCrLf)
                End If
                Inmo3.MoveNext(True)
            End While
            InformeValidacionElementos = Sbinf.ToString
        Catch ex As Exception
            InformeValidacionElementos = "ERROR"
        Finally
            Inmo3.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Clears field 52, which holds the attached file content, on the record whose Codigo matches
    ''' LOSDATOS. LOSDATOS is placed in the filter text as it is. The result is "OK" when no
    ''' exception occurs, even if no record matched.
    ''' </summary>
    Function BORRARIMAGENAMORTIZACION(ByRef LOSDATOS As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        Try
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "INMO3", Datosdir)
            Inmo3.Filter("Codigo =" & LOSDATOS)
            Inmo3.MoveFirst()
            If Inmo3.RecordCount <> 0 Then
                Inmo3.Edit()
                Inmo3.KField(52) = ""
                Inmo3.Update()
            End If
        Catch ex As Exception
            ' This return value is produced after the Finally block has closed the cursor.
            Return "ERROR: NO EXISTE EL ELEMENTO"
        Finally
            Inmo3.CloseDB()
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Writes the file content stored in field 52 of the matching record to
    ''' Downloads\&lt;code&gt;.pdf under the application base directory. It returns the relative
    ''' path "Downloads/&lt;code&gt;.pdf", or an empty string when there is no record, the field is
    ''' blank, or an exception is swallowed.
    ''' </summary>
    Public Function LeerImagenAmortizacion(ByRef LOSDATOS As String, ByRef Datosdir As String, ByVal laempresa As String, ByRef Carpetadownload As String) As String
        Dim Timagen As String
        Dim FFile As Integer
        Dim Cad As String = ""
        Dim Prealta As String = ""
        Dim elcodigo As String = ""
        Try
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "INMO3", Datosdir)
            Inmo3.Filter("Codigo =" & LOSDATOS)
            Inmo3.MoveFirst()
            If Inmo3.RecordCount <> 0 Then
                Timagen = Inmo3.KField(52)
                If Timagen.Trim <> "" Then
                    FFile = FreeFile()
                    elcodigo = Inmo3.KField(1)
                    Cad = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Downloads", elcodigo & ".pdf")
                    ' Binary mode with FilePut at position 1 writes the string's characters with
                    ' no length prefix, so the file holds exactly what GrabaImagenAmortizacion
                    ' read in.
                    FileOpen(FFile, Cad, OpenMode.Binary)
                    FilePut(FFile, Timagen, 1)
                    ' FileClose with no arguments closes every file opened through FileOpen,
                    ' including FFile.
                    FileClose()
                    Prealta = "Downloads/" & elcodigo & ".pdf"
                Else
                    Prealta = ""
                End If
            Else
                Prealta = ""
            End If
        Catch ex As Exception
        Finally
            Inmo3.CloseDB()
        End Try
        Return Prealta
    End Function
    ''' <summary>
    ''' LOSDATOS carries the record code and a file path separated by "¬@". The whole file is read
    ''' into a string and stored in field 52, where LeerImagenAmortizacion can write it back out.
    ''' The result is an empty string whether or not anything was stored.
    ''' </summary>
    Public Function GrabaImagenAmortizacion(ByRef LOSDATOS As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        Dim Cad() As String = Split(LOSDATOS, "¬@")
        Dim Imagen As String
        Dim FFile As Integer

        Try
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "INMO3", Datosdir)
            Inmo3.Filter("Codigo =" & Cad(0))
            Inmo3.MoveFirst()
            If Inmo3.RecordCount <> 0 Then
                FFile = FreeFile()
                FileOpen(FFile, Cad(1), OpenMode.Binary)
                ' Space(LOF) sizes the string to the file length, so FileGet reads exactly that
                ' many characters.
                Imagen = Space(LOF(FFile))
                FileGet(FFile, Imagen, 1)
                FileClose(FFile)
                Inmo3.Edit()
                Inmo3.KField(52) = Imagen
                Inmo3.Update()
            End If
        Catch ex As Exception
        Finally
            Inmo3.CloseDB()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Copies INMO3 records from the company named in GetValue(0), treated as the previous year,
    ''' into the current company's table. GetNatural runs first so that Inicio holds the current
    ''' fiscal-year start for the date options. A blank source company returns an error before
    ''' anything is opened.
    ''' </summary>
    Public Function ConsolidarAmortizaciones(m As Menu, DatosDir As String) As String
        Dim Inm3 As New NSFileControl4.NSFile()
        Dim Reserva As String
        Dim Maxi As Long
        Dim equal As Boolean
        Dim Dfecha2 As Boolean
        Dim Dfecha3 As Boolean
        Dim Ok As Boolean
        Try
            GetNatural(DatosDir, m.Empresa)
            Reserva = m.GetValue(0).Trim
            If Reserva.Trim = "" Then
                Return "ERROR: NO EXISTE EMPRESA CONTABLE AÑO ANTERIOR"
            End If
            m.GetValue(1)
            ' Option 1 updates an existing record with the same codigo instead of always
            ' appending. Option 2 skips records whose field 25 date is before Inicio. Option 3
            ' skips records disposed (field 26) before Inicio.
            If m.GetValue(1) = "1" Then equal = True Else equal = False
            If m.GetValue(2) = "1" Then Dfecha2 = True Else Dfecha2 = False
            If m.GetValue(3) = "1" Then Dfecha3 = True Else Dfecha3 = False
            Sbinf.Clear()

            MainMenu.SharedSubs.OpenTable(Inmo3, Reserva, "INMO3", DatosDir)
            MainMenu.SharedSubs.OpenTable(Inm3, m.Empresa, "INMO3", DatosDir)
            Maxi = 0
            While Not Inmo3.Eof
                Ok = True
                ' CDate raises on a non-date in field 25 when option 2 is on. That ends the copy
                ' with an "ERROR: " message and keeps the records already written.
                If Dfecha2 AndAlso CDate(Inmo3.KField(25)) < CDate(Inicio) Then Ok = False
                If Dfecha3 AndAlso IsDate(Inmo3.KField(26)) AndAlso CDate(Inmo3.KField(26)) < CDate(Inicio) Then Ok = False
                If Ok = True Then
                    If equal Then
                        Inm3.Filter("codigo =" & Inmo3.KField(1))
                        Inm3.MoveFirst()
                        If Inm3.RecordCount = 0 Then
                            Inm3.AddNew()
                        Else
                            Inm3.Edit()
                        End If
                    Else
                        Inm3.AddNew()
                    End If
                    ' Every field except index 0 is copied, with spaces trimmed.
                    For y = 1 To Inmo3.FieldCount - 1
                        Inm3.Fields(y) = Inmo3.Fields(y).Trim
                    Next
                    Inm3.Update()
                End If
                Maxi = Maxi + 1
                Inmo3.MoveNext(True)
            End While
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            Inm3.CloseDB()
            Inmo3.CloseDB()
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Builds a generic listing of the table named in the fourth "|" section of LOSDATOS. The first
    ''' section holds comma flags for the columns to output, the second holds flags for the columns
    ''' to filter, and the third holds the filter bounds in pairs. Flag index X refers to field X+1.
    ''' </summary>
    Public Function InformeSobreTablas(ByRef LOSDATOS As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        Dim Cade As Integer
        Dim cadx As Integer
        Sbinf.Clear()
        Dim Variost() As String = Split(LOSDATOS, "|")
        Dim Ficheros() As String = Split(Variost(0), ",")
        Dim ZOrdenaciones() As String = Split(Variost(1), ",")
        Dim Estilos() As String = Split(Variost(2), ",")
        Dim Titulo As String = Variost(3)
        Dim ww As String = " And "
        Dim Lins As New Text.StringBuilder
        Dim campos As String = ""
        Dim tipos As String = ""
        Lins.Clear()
        Sbinf.Clear()
        MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, Titulo, Datosdir)
        'Aqui tengo que montar los FILTROS.
        Cade = 1
        Dim Inmf As String = ""
        ' The n-th flagged filter column takes the n-th pair of bounds. For example, flags
        ' "0,1,0,1,0" and bounds "A,B,C,D" give "field2 >= A and field2 <= B And field4 >= C and
        ' field4 <= D". The loop covers all but the last element of the flag list.
        For X = 0 To UBound(ZOrdenaciones, 1) - 1
            If ZOrdenaciones(X) = "1" Then
                cadx = 1
                ' y steps by 2 over the bounds, so pair number cadx starts at index 2*(cadx-1).
                ' The loop stops at the pair whose number matches Cade, the count of flagged
                ' columns met so far.
                For y = 0 To UBound(Estilos, 1) Step 2

                    If cadx = Cade Then
                        ww = " And "
                        ' ww is blank only for the first condition, so the filter never starts
                        ' with "And"; both branches leave the inner loop once the matching pair is
                        ' used.
                        If Inmf.Trim = "" Then ww = ""
                        Inmf = Trim(Inmf & ww & Inmo3.FieldName(X + 1) & " >= " & Estilos(y) & " and " & Inmo3.FieldName(X + 1) & " <= " & Estilos(y + 1))
                        If ww <> "" Then Exit For
                        ww = " And "
                        Exit For
                    End If
                    cadx = cadx + 1
                Next
                Cade = Cade + 1
            End If
        Next
        If Inmf.Trim <> "" Then Inmo3.Filter(Inmf)
        Inmo3.MoveFirst()
        For X = 0 To UBound(Ficheros, 1)

            If Ficheros(X) = "1" Then
                ' The header holds, for each chosen column, its name, Chr(172) and its type code,
                ' followed by a tab; campos and tipos collect the same names and types as comma
                ' lists for DoXML.
                Lins.Append(Inmo3.FieldName(X + 1).Trim)
                Lins.Append(Chr(172))
                Lins.Append(Inmo3.FieldType(X + 1))
                Lins.Append(Chr(9))
                campos = campos & Inmo3.FieldName(X + 1).Trim & ","
                tipos = tipos & Inmo3.FieldType(X + 1) & ","
            End If
        Next
        While Not Inmo3.Eof
            For X = 0 To UBound(Ficheros, 1)
                If Ficheros(X) = "1" Then
                    Select Case Inmo3.FieldType(X + 1)
                        ' Values of type codes 3, 6 and 7 are output as stored, and every other
                        ' type is trimmed.
                        Case 3, 6, 7
                            Sbinf.Append(Inmo3.Fields(X + 1))
                        Case Else
                            Sbinf.Append(Trim(Inmo3.Fields(X + 1)))
                    End Select
                    Sbinf.Append(Chr(9))
                End If
            Next
            Sbinf.Append(vbCrLf)
            Inmo3.MoveNext(True)
        End While
        Inmo3.CloseDB()
        tipos = Mid(tipos, 1, Len(tipos) - 1)
        campos = Mid(campos, 1, Len(campos) - 1)
        ' When the third bound is "0", the result is the header, "¬@", then the rows. Otherwise
        ' NSMenus.DoXML formats the rows, with that value passed as its last argument.
        If Estilos(2) = "0" Then
            InformeSobreTablas = Lins.ToString & "¬@" & Sbinf.ToString
        Else
            InformeSobreTablas = NSMenus.DoXML("Listado Inmovilizado", laempresa, Now.ToShortDateString, campos, Sbinf.ToString, tipos, Estilos(2))

        End If
    End Function

    ''' <summary>
    ''' Lists code and description (fields 1 and 2) of every record whose value in a key field is
    ''' below zero. The key field is chosen as LOSDATOS plus 33, so "1" selects the field given by
    ''' GetKeyField(34). Exceptions are returned as "ERROR: " with the message.
    ''' </summary>
    Public Function ComprobarAmortizaciones(ByRef LOSDATOS As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        ' C043 
        Dim Campo As Integer = CInt(LOSDATOS) + 33
        Try
            Sbinf.Clear()
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "inmo3", Datosdir)
            Inmo3.Filter(Inmo3.FieldName(Inmo3.GetKeyField(Campo)) & " < 000")
            Inmo3.MoveFirst()
            While Not Inmo3.Eof
                Sbinf.Append(Inmo3.KField(1))
                Sbinf.Append(Chr(9))
                Sbinf.Append(Inmo3.KField(2))
                Sbinf.Append(vbCrLf)
                Inmo3.MoveNext(True)
            End While
            ComprobarAmortizaciones = Sbinf.ToString
        Catch ex As Exception
            ComprobarAmortizaciones = "ERROR: " & ex.Message
        Finally
            Inmo3.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' NewFecha is split on "@~". Part 0 is the new date, part 1 is "1" to recalculate afterwards,
    ''' and parts 2 to 4 are a field name and range bounds that filter the records when more than
    ''' four parts are present. A blank date returns an error before any record is changed.
    ''' </summary>
    Public Function RevertirFecha(ByRef NewFecha As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        Dim Cade2() As String = Split(NewFecha, "@~")
        Try
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "inmo3", Datosdir)
            If Cade2(0) = "" Then
                Return "Error: Fecha no válida"
            End If
            If Cade2.Length > 4 Then
                Inmo3.Filter(Cade2(2) & " >=" & Cade2(3) & " and " & Cade2(2) & " <=" & Cade2(4))
            End If
            Inmo3.MoveFirst()
            Do While Not Inmo3.Eof
                Inmo3.Edit()
                ' Writes the date into field 24 of each selected record, the field that setupdata
                ' compares in accounting mode to tell already-booked periods from new ones.
                Inmo3.KField(24) = Cade2(0)
                Inmo3.Update()
                Inmo3.MoveNext(True)
            Loop
            Inmo3.MoveFirst()
            If Cade2(1) = "1" Then
                ' DoAmortizaciones2 does not open Inmo3 itself, so it runs on the cursor opened
                ' and filtered here, rewound just before the call, and it closes the cursor when
                ' it finishes.
                DoAmortizaciones2(laempresa, Datosdir, False, True, Cade2(0))
            End If
        Catch ex As Exception
            Return "Error: " & ex.Message
        Finally
            Inmo3.CloseDB()
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Produces accounting entries for the periods between GetValue(0) and GetValue(1). Each record
    ''' selected by the optional field filters runs through calc_amort2 in mode 2. There, Grabar
    ''' appends two lines per new period, and the record gets its accumulated amount, net value and
    ''' last booked date.
    ''' </summary>
    Public Function ContabilizarAmortizacion(m As Menu, DatosDir As String) As String
        Try
            GetNatural(DatosDir, m.Empresa)
            MainMenu.SharedSubs.OpenTable(Inmo3, m.Empresa, "inmo3", DatosDir)
            ReDim TotalCentro(1, 0)
            ControlCentro = ""

            OldGrupo = ""
            AnyBaja = False
            DontAsk = True

            If Modificado Then Grabar_Amort()
            Sbinf.Clear()
            SbInfTotal.Clear()
            ' The moratorium arrays are sized to the current counter value and keep existing
            ' entries; calc_amort2 checks moratoria only when their upper bound is above 0.
            ReDim Preserve MoratoriaDesde(counter)
            ReDim Preserve MoratoriaHasta(counter)
            IncluirBajas = False
            NoSumarBajas = False
            Update = True
            IncluirCentros = False
            IncluirCanales = False
            TempFiNum = FreeFile()
            ReDim TemMens(2)
            TemMens(0) = "2"
            TemMens(1) = "1"
            TemMens(2) = "2"
            ' Groups are keyed on the first nine characters of field 1.
            Control = 9
            For y = 0 To 5
                TotalPorCuenta(0, y) = 0
                TotalPorCuenta(1, y) = 0
            Next
            Dim ww As String = ""
            If m.Count > 3 Then
                ' The leading "0," shifts HiddenData so that index i lines up with field number i.
                ' Each "1" flag consumes the next pair of values starting at GetValue(2). With
                ' HiddenData "0,1", field 2 is filtered between GetValue(2) and GetValue(3), or
                ' with "=" when both are equal.
                Dim Cade2() As String = Split("0," & m.HiddenData, ",")
                Dim cx As Integer = 2
                For i As Integer = 1 To Cade2.Length - 1
                    If Cade2(i) = "1" Then
                        If Trim(ww) = "" Then
                            If m.GetValue(cx) = m.GetValue(cx + 1) Then
                                ww = Inmo3.FieldName(i) & " = " & m.GetValue(cx)
                            Else
                                ww = Inmo3.FieldName(i) & " >= " & m.GetValue(cx) & " and " & Inmo3.FieldName(i) & " <= " & m.GetValue(cx + 1)
                            End If
                        ElseIf m.GetValue(cx) = m.GetValue(cx + 1) Then
                            ww = ww & " and " & Inmo3.FieldName(i) & " = " & m.GetValue(cx)
                        Else
                            ww = ww & " and " & Inmo3.FieldName(i) & " >= " & m.GetValue(cx) & " and " & Inmo3.FieldName(i) & " <= " & m.GetValue(cx + 1)

                        End If
                        cx = cx + 2
                    End If
                Next
            Else
                If m.GetValue(2) = "1" Then
                Else
                End If
            End If
            ' Both range values are converted to Date here; setupdata books only periods whose end
            ' date falls inside this range.
            Desde_Fecha = m.GetValue(0)
            Hasta_Fecha = m.GetValue(1)
            If Trim(ww) <> "" Then
                Inmo3.Filter(ww)
            End If
            Inmo3.MoveFirst()

            While Not Inmo3.Eof

                ' These per-element totals must start empty, because calc_amort2 writes them back
                ' only after Grabar has set lastamortdate for this element.
                Impamortizado = 0
                ImportePrevio = 0 : lastamortdate = Nothing
                MODO = 2
                calc_amort2(Inmo3)
                Inmo3.MoveNext(True)
            End While
            Return SbInfConta.ToString()
        Catch ex As Exception
            Return "Error"
        Finally
            Inmo3.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Lists the full schedule of the single element whose Codigo equals laamortizacion. The list
    ''' starts with a line holding its start date, two zeros and its initial value. It then shows
    ''' one row per period from AddListData and the summary lines from calc_amort2 in mode 1.
    ''' Finally, the date of the last listed period is written to field 25.
    ''' </summary>
    Public Function VisualizarlaAmortizacion(ByRef laamortizacion As String, ByRef Datosdir As String, ByVal laempresa As String) As String
        Try
            GetNatural(Datosdir, laempresa)
            MainMenu.SharedSubs.OpenTable(Inmo3, laempresa, "inmo3", Datosdir)
            ReDim TotalCentro(1, 0)
            ControlCentro = ""

            OldGrupo = ""
            AnyBaja = False
            DontAsk = True

            If Modificado Then Grabar_Amort()
            Sbinf.Clear()
            SbInfTotal.Clear()
            ReDim Preserve MoratoriaDesde(counter)
            ReDim Preserve MoratoriaHasta(counter)
            IncluirBajas = False
            NoSumarBajas = False
            Update = True
            IncluirCentros = False
            IncluirCanales = False
            TempFiNum = FreeFile()
            ReDim TemMens(2)
            TemMens(0) = "2"
            TemMens(1) = "1"
            TemMens(2) = "2"
            Control = 9
            For y = 0 To 5
                TotalPorCuenta(0, y) = 0
                TotalPorCuenta(1, y) = 0
            Next

            Inmo3.MoveFirst()
            Inmo3.Filter("Codigo =" & laamortizacion)
            Inmo3.MoveFirst()

            If Inmo3.RecordCount <> 0 Then
                Sbinf.Append(Chr(9) & CDate(Inmo3.KField(23)) & Chr(9) & "0" & Chr(9) & "0" & Chr(9) & RoundD(Inmo3.KField(18), 2) & vbCrLf)
                MODO = 1
                ' Passes the class-level Update flag; inside calc_amort2 the parameter of the same
                ' name hides the field, but AddListData2 reads the field.
                calc_amort2(Inmo3, Update)
                Inmo3.Edit()
                ' FechaFinal is set by AddListData for each listed row, so it holds the date of
                ' the final period; "dd/MM/yy" matches the format used elsewhere for stored dates.
                Inmo3.KField(25) = Format(FechaFinal, "dd/MM/yy")
                Inmo3.Update()
                Return Sbinf.ToString()
            Else
                Return "Sin datos"
            End If
        Catch ex As Exception
            Inmo3.CloseDB()

            Return "Error"
        Finally
            Inmo3.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Sets or clears a rate revision on the element whose code (field 1) numerically equals
    ''' GetValue(1). GetValue(5) = 1 selects revision slot 1 (date field 29, rate field 31), and any
    ''' other value selects slot 2 (fields 30 and 32). Unless clearing, the base rate in field 16
    ''' must equal GetValue(2).
    ''' </summary>
    Public Function DoModificar(m As Menu, DatosDir As String) As String
        Dim PARAM1 As Integer
        Dim PARAM2 As Integer
        Dim Porc As Single
        Dim Vida As String
        Dim HayPorcueto As Boolean
        Dim Modificado As Boolean
        DoModificar = "OK"
        Modificado = False
        Try
            MainMenu.SharedSubs.OpenTable(
              Inmo3, m.Empresa, "inmo3", DatosDir)
            If CInt(m.GetValue(5)) = 1 Then
                PARAM1 = 29
                PARAM2 = 31
            Else
                PARAM1 = 30
                PARAM2 = 32
            End If
            ' GetValue(7) = "1" clears the revision with rate 0 and a blank date, and matches
            ' regardless of the base rate; otherwise GetValue(4) goes into the date field and
            ' GetValue(3) into the rate field.
            If m.GetValue(7) = "1" Then
                Porc = 0
                Vida = ""
                HayPorcueto = True
            Else
                Porc = CSng(m.GetValue(3))
                Vida = CStr(m.GetValue(4))
            End If
            Inmo3.MoveFirst()

            Do While Not Inmo3.Eof
                If CLng(Inmo3.KField(1)) >= CLng(m.GetValue(1)) AndAlso CLng(Inmo3.KField(1)) <= CLng(m.GetValue(1)) AndAlso (HayPorcueto Or CDbl(Inmo3.KField(16)) = CDbl(m.GetValue(2))) Then
                    Inmo3.Edit()
                    Inmo3.KField(PARAM1) = Vida
                    Inmo3.KField(PARAM2) = CStr(Porc)
                    Inmo3.Update()
                    Modificado = True
                End If
                Inmo3.MoveNext(True)
            Loop

        Catch ex As Exception
            DoModificar = ex.Message
        Finally
            ' Runs after both success and failure, so when no record changed this message replaces
            ' both "OK" and any exception text.
            If Not Modificado Then DoModificar = "No se ha modificado ningún registro."
            LgVarios.CloseTable(Inmo3)
        End Try
        Return DoModificar
    End Function
    ''' <summary>
    ''' Builds the depreciation listing up to the date in GetValue(0), starting from the fiscal-year
    ''' start set by GetNatural, with one row per element in mode 3 and group totals between groups.
    ''' Options: 3 includes disposals, 4 centres, 5 updates the records, 6 channels, 7 keeps
    ''' disposals out of the totals. Options 4 and 6 together return the code "k(1192)".
    ''' </summary>
    Public Function DoAmortizaciones(m As Menu, DatosDir As String) As String
        Dim YY As Integer
        Dim SYY As Long
        Try
            GetNatural(DatosDir, m.Empresa)
            MainMenu.SharedSubs.OpenTable(
              Inmo3, m.Empresa, "inmo3", DatosDir)
            ReDim TotalCentro(1, 0)
            ControlCentro = ""

            OldGrupo = ""
            AnyBaja = False
            DontAsk = True

            If Modificado Then Grabar_Amort()
            Sbinf.Clear()
            SbInfTotal.Clear()
            ReDim Preserve MoratoriaDesde(counter)
            ReDim Preserve MoratoriaHasta(counter)
            If CInt(m.GetValue(6)) = 1 And CInt(m.GetValue(4)) = 1 Then
                Return "k(1192)"

            End If
            IncluirBajas = CBool(m.GetValue(3))
            NoSumarBajas = CBool(m.GetValue(7))



            ' Update is only ever set to True here, so a True left from an earlier call stays in
            ' effect when option 5 is off.
            If CInt(m.GetValue(5)) = 1 Then Update = True
            IncluirCentros = CBool(m.GetValue(4))
            IncluirCanales = CBool(m.GetValue(6))
            TempFiNum = FreeFile()
            ReDim TemMens(2)
            TemMens(0) = "0000000"
            TemMens(1) = "28BC000000"
            TemMens(2) = "68BC000000"
            Control = 9
            For y = 0 To 5
                TotalPorCuenta(0, y) = 0
                TotalPorCuenta(1, y) = 0
            Next
            ' YY is still 0 at this point, so any GetValue(1) other than 1 returns "k(1192)".
            If CInt(m.GetValue(1)) <> 1 Then
                ReDim dhdat1(0, 0)
                ReDim dhdat2(0, 0)
                If YY = 0 Then Return "k(1192)"

            End If
            YY = 0
            Desde_Fecha = CDate(Inicio)
            Hasta_Fecha = m.GetValue(0).ToString()

            Inmo3.MoveFirst()

            While Not Inmo3.Eof

                ' Records with a blank code are skipped, and an element is computed only when its
                ' start date in field 23 is on or before the report date.
                If Trim(Inmo3.KField(1)) <> "" Then
                    SYY += 1
                    ActiveNreg = Inmo3.BookMark
                    If YY <> 1 Then
                        If Inmo3.KField(23).Trim <> "" Then
                            If CDate(Inmo3.KField(23)) <= Hasta_Fecha Then
                                MODO = 3
                                calc_amort2(Inmo3, Update)
                            End If
                        End If
                    End If
                End If
                Inmo3.MoveNext(True)
            End While
            ' AddListData2 flushes a group's totals only when the next group begins, so the last
            ' group is flushed here before the totals section is appended after "---".
            DoSumas()
            Sbinf.Append("---" & vbCrLf)
            Sbinf.Append(SbInfTotal.ToString)
            Inmo3.CloseDB()
            Sbinf.Append("--" & vbCrLf)
            Sbinf.Append("--" & vbCrLf)
            Sbinf.Append(Chr(9) & "*Todos los elementos que aparecen entre parentesis corresponden a bienes que han sido" & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & vbCrLf)
            Sbinf.Append(Chr(9) & "dados de baja con anterioridad a la fehca de emision del listado. Aparecen a modo informativo" & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & vbCrLf)


            Return Sbinf.ToString()
        Catch ex As Exception
            Inmo3.CloseDB()
            Return "Error"
        End Try
    End Function
    ''' <summary>
    ''' Runs the mode-3 listing with fixed options: disposals included, records updated, no centres,
    ''' channels or prior amounts, and grouping on the first three characters of field 1. It starts
    ''' from 01/01/01 so every period up to FechaR counts. It uses the already open Inmo3 cursor, as
    ''' RevertirFecha provides, and closes it.
    ''' </summary>
    Public Function DoAmortizaciones2(LaEmpresa As String, DatosDir As String, SoloContabilizar As Boolean, Optional Recalcular As Boolean = False, Optional FechaR As String = "", Optional ObviarFEF As Boolean = False, Optional Campo As String = "", Optional ctadesde As String = "", Optional ctahasta As String = "") As String
        Dim YY As Integer
        Dim SYY As Long

        Dim m(7) As String

        m(0) = FechaR
        m(1) = "1"

        m(2) = "0"
        m(3) = "1"
        m(4) = "0"
        m(5) = "1"
        m(6) = "0"
        m(7) = "0"
        ' IncluirAnterior comes from option 2, which is "0" here, so the prior accumulated amount
        ' from field 28 is never added back in this listing.
        If CInt(m(3)) = 0 Then IncluirBajas = False Else IncluirBajas = True
        If CInt(m(7)) = 0 Then NoSumarBajas = False Else NoSumarBajas = True

        If CInt(m(2)) = 0 Then IncluirAnterior = False Else IncluirAnterior = True
        Try
            GetNatural(DatosDir, LaEmpresa)

            ReDim TotalCentro(1, 0)
            ControlCentro = ""

            OldGrupo = ""
            AnyBaja = False
            DontAsk = True

            If Modificado Then Grabar_Amort()
            Sbinf.Clear()
            SbInfTotal.Clear()
            ReDim Preserve MoratoriaDesde(counter)
            ReDim Preserve MoratoriaHasta(counter)
            If CInt(m(6)) = 1 And CInt(m(4)) = 1 Then
                Return "k(1192)"

            End If
            IncluirBajas = CBool(m(3))
            NoSumarBajas = CBool(m(7))



            If CInt(m(5)) = 1 Then Update = True
            IncluirCentros = CBool(m(4))
            IncluirCanales = CBool(m(6))
            TempFiNum = FreeFile()
            ReDim TemMens(2)
            TemMens(0) = "0000000"
            TemMens(1) = "28BC000000"
            TemMens(2) = "68BC000000"
            Control = 3
            For y = 0 To 5
                TotalPorCuenta(0, y) = 0
                TotalPorCuenta(1, y) = 0
            Next
            ' m(1) is fixed at "1", so this early return is never taken here.
            If CInt(m(1)) <> 1 Then
                ReDim dhdat1(0, 0)
                ReDim dhdat2(0, 0)
                If YY = 0 Then Return "k(1192)"

            End If
            YY = 0
            ' The range starts at 01/01/01, so setupdata treats every period up to FechaR as
            ' inside the range.
            Desde_Fecha = CDate("01/01/01")
            Hasta_Fecha = m(0).ToString()

            Inmo3.MoveFirst()

            While Not Inmo3.Eof

                If Trim(Inmo3.KField(1)) <> "" Then
                    SYY += 1
                    ActiveNreg = Inmo3.BookMark
                    If YY <> 1 Then
                        If Inmo3.KField(23).Trim <> "" Then
                            If CDate(Inmo3.KField(23)) <= Hasta_Fecha Then
                                MODO = 3
                                calc_amort2(Inmo3, Update)
                            End If
                        End If
                    End If
                End If
                Inmo3.MoveNext(True)
            End While
            DoSumas()
            Sbinf.Append("---" & vbCrLf)
            Sbinf.Append(SbInfTotal.ToString)
            Inmo3.CloseDB()
            Sbinf.Append("--" & vbCrLf)
            Sbinf.Append("--" & vbCrLf)
            Sbinf.Append(Chr(9) & "*Todos los elementos que aparecen entre parentesis corresponden a bienes que han sido" & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & vbCrLf)
            Sbinf.Append(Chr(9) & "dados de baja con anterioridad a la fecha de emision del listado. Aparecen a modo informativo" & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & Chr(9) & vbCrLf)


            Return Sbinf.ToString()
        Catch ex As Exception
            Inmo3.CloseDB()
            Return "Error"
        End Try
    End Function
    ''' <summary>
    ''' Closes the current account group. When any column of row 1 is nonzero, it appends "---" to
    ''' the main buffer and a total line with the element count to SbInfTotal. In every case it adds
    ''' row 1 into row 0, resets row 1 and clears the centre totals for the next group.
    ''' </summary>
    Public Sub DoSumas()
        Dim SumaCta As Double = 0
        Dim y As Integer
        For y = 0 To 5
            SumaCta = SumaCta + TotalPorCuenta(1, y)
        Next
        If SumaCta <> 0 Then
            Sbinf.Append("---" + vbCrLf)
            ' Chr(160) marks the line as a total; the five amounts are the initial value, month,
            ' year, accumulated and net-value columns, each passed through RoundD.
            SbInfTotal.Append(Chr(160) & "Total" & vbTab & CtaActiva & " (" & TotalPorCuenta(1, 5) & " Elementos)" & Centro & Chr(9) & Chr(9) & Chr(9) & RoundD(TotalPorCuenta(1, 0), 2) & vbTab & RoundD(TotalPorCuenta(1, 1), 2) & vbTab & RoundD(TotalPorCuenta(1, 2), 2) & vbTab & RoundD(TotalPorCuenta(1, 3), 2) & vbTab & RoundD(TotalPorCuenta(1, 4), 2) & vbCrLf)
            For y = 0 To UBound(TotalCentro, 2)
                Dim totl1 As Double = TotalCentro(0, y) + TotalCentro(1, y)
            Next
        End If
        ReDim TotalCentro(1, 0)
        ControlCentro = ""
        For y = 0 To 5
            TotalPorCuenta(0, y) = TotalPorCuenta(0, y) + TotalPorCuenta(1, y)
            TotalPorCuenta(1, y) = 0
        Next

    End Sub
    Private Function Grabar_Amort() As String
        Return "no se ha grabado"
    End Function
    ''' <summary>
    ''' Returns True when any of fields 8, 16, 17 or 18 is blank. calc_amort2 reads these as period,
    ''' base rate, type and initial value, so it stops with "incompleto" for such elements outside
    ''' listing mode. The loop visits 8 to 23 but tests only those four.
    ''' </summary>
    Public Function Incomplete(nsfx1 As NSFileControl4.NSFile) As Boolean
        Incomplete = False
        For i As Integer = 8 To 23
            If i = 8 OrElse (i >= 16 AndAlso i <= 18) Then
                If nsfx1.KField(i).Trim = "" Then Incomplete = True
            End If

        Next

    End Function


    ''' <summary>
    ''' Computes one element from the current record of nsfx, following the mode in MODO. It resets
    ''' the per-element accumulators, reads dates, values and rates from the record, derives annual
    ''' and daily amounts, and runs Calcular_amortizacion year by year. Mode 1 then appends a
    ''' summary, and mode 2 writes the booked totals back. The return value is an empty string, or a
    ''' short status text when the element is skipped.
    ''' </summary>
    Public Function calc_amort2(nsfx As NSFileControl4.NSFile, Optional Update As Boolean = True) As String
        porcx = ""
        spcimport4 = 0
        spcimport0 = 0
        spcimport1 = 0
        spcimport2 = 0
        spcimport3 = 0
        CheckBaja = False
        Baja1 = False

        ' Apertura 1 and Natural True are forced here, so every schedule runs on calendar years
        ' whatever GetNatural found.
        Apertura = 1
        Natural = True
        Baja1 = False
        Sdate = "/"
        Tformat = "###,###,##0.00"
        Contabilizar = 1
        ' The two literals are one day apart only when date text parses day-first; under a
        ' month-first culture they are a month apart. All date strings built in this class are
        ' day-first, so the element is refused in that case.
        If DateDiff(DateInterval.Day, CDate("01/12/1998"), CDate("02/12/1998"), vbSunday) <> 1 Then calc_amort2 = "MsgBox K(1188) & Chr(10) & K(1189)" : Exit Function

        Mid(Tformat, Len(Tformat), 1) = "0" 'cuando 3 = "00", cuando 2 0 "0"
        ' The start date in field 23 is required for every mode, and the completeness check is
        ' skipped for the listing.
        If Not IsDate(nsfx.KField(23)) Then calc_amort2 = "fecha mal" : Exit Function
        If MODO <> 3 AndAlso Incomplete(nsfx) Then calc_amort2 = "incompleto" : Exit Function

        Rd = 2
        TipoAmort = Val(nsfx.KField(17))

        sep = vbTab
        spccounter = Space(4)
        spcimport0 = 0
        spcimport1 = 0
        spcimport2 = 0
        spcimport3 = 0
        spcimport4 = 0
        PerTotal = 0
        AcumuladoTotal = 0
        AcumuladoMes = 0
        AcumuladoAño = 0
        FechaBaja = ""
        ' A disposal date counts only if field 26 holds a date longer than six characters. When
        ' disposals are not included, elements disposed before the fiscal-year start are skipped
        ' entirely.
        If IsDate(nsfx.KField(26)) AndAlso Len(nsfx.KField(26).Trim) > 6 Then
            FechaBaja = nsfx.KField(26).Trim
            If IncluirBajas = False AndAlso IsDate(FechaBaja) AndAlso CDate(nsfx.KField(26)) < CDate(Inicio) Then
                calc_amort2 = "mal"
                Exit Function
            End If
            CheckBaja = True
        End If
        ' The moratorium boundary is kept as the day before the range start, so the last
        ' depreciated day is the day before the moratorium.
        If UBound(MoratoriaDesde) > 0 Then
            CheckMoratoria = True
            MoratoriaCounter = 1
            MoratoriaStart = MoratoriaDesde(MoratoriaCounter)
            MoratoriaStart = MoratoriaStart.AddDays(-1)
            MoratoriaEnd = MoratoriaHasta(MoratoriaCounter)
        End If
        ' In accounting mode, elements disposed before the start of the booking range produce no
        ' entries.
        If MODO = 2 Then
            If IsDate(nsfx.KField(26)) AndAlso (Trim(nsfx.KField(26)) <> "" And CDate(nsfx.KField(26)) < Desde_Fecha) Then
                calc_amort2 = "mal"
                Exit Function
            End If
        End If
        ValorResidual = CDbl(nsfx.KField(21))

        FechaInicio = CDate(nsfx.KField(23))
        ' With initial value 1000 and prior amount 300 in field 28, mode 0 gives ValorInicial 1000
        ' and AcumuladoTotal 300, while the other mode gives ValorInicial 700 and AcumuladoTotal
        ' 0.
        If DeSumaanterior = 0 Then
            ValorInicial = CDbl(nsfx.KField(18))
            AcumuladoTotal = CDbl(nsfx.KField(28))
        Else
            ValorInicial = CDbl(nsfx.KField(18)) - CDbl(nsfx.KField(28))
            AcumuladoTotal = 0
        End If
        Tamortizacion = ValorInicial - ValorResidual
        ImpTotal = CDbl(nsfx.KField(28))
        If MesoAño = 0 Then
            Period = CInt(nsfx.KField(8))
        Else
            Period = MesoAño
        End If
        Aano = Year(FechaInicio)
        AMes = Month(FechaInicio)
        If Val(Apertura) > AMes Then Aano = Aano - 1

        ' Fraction of the first period the element is in use; see GetParcial.
        Parcial = GetParcial(Period, FechaInicio, Aano)
        ' FechaInicio para 1 y 3 años debe coincidir con la fecha de inicio que el ejercicio
        ValorFinal = CDbl(nsfx.KField(18)) - ValorResidual

        ActiveMode = 0
        ControlMes = AMes

        ' For quarterly periods, ControlMes becomes the last month of the quarter holding AMes,
        ' with quarters counted from Apertura. With Apertura 1 and AMes 5 it starts at 3, moves to
        ' 6, and stops because 5 lies in 4..6.
        If Period = 3 Then
            ControlMes = Apertura + 2
            Do
                If (AMes >= ControlMes - 2 And ControlMes >= AMes) Then Exit Do
                ControlMes += 3
                If ControlMes > 12 Then ControlMes -= 12
            Loop
        End If

        'Define el nr de revisiones que se aplican a los elementos 16, 31, 32
        PorCien(0) = CSng(nsfx.KField(16))
        ' Slots 1 and 2 take the revision rates. A zero rate leaves its slot inactive, because the
        ' useful life and the revision date below are derived only for rates above zero.
        PorCien(1) = CSng(nsfx.KField(31))
        PorCien(2) = CSng(nsfx.KField(32))

        ' Useful life in years is 100 divided by the rate. For example, 12.5 gives 8, and 15 gives
        ' 6.67, which CInt rounds to 7. Rates below 1 fail the Int test and leave the slot with no
        ' life.
        For X = 0 To NR
            v_util(X) = 0
            vida_util_a(X) = 0
            If Int(PorCien(X)) > 0 Then v_util(X) = 100 / PorCien(X) : vida_util_a(X) = CInt(v_util(X))
        Next

        If IsDate(nsfx.KField(29)) Then FechaRevision(1) = CDate(nsfx.KField(29)) Else FechaRevision(1) = ""
        If IsDate(nsfx.KField(30)) Then FechaRevision(2) = CDate(nsfx.KField(30)) Else FechaRevision(2) = ""
        For X = 1 To NR
            RAño(X) = 0
            RMes(X) = 0
            ' The revision year and month are cut from fixed positions of the stored date text, so
            ' this relies on day-first "dd/MM/yyyy" text; slot 0 never has a revision date.
            If PorCien(X) > 0 Then RAño(X) = Mid(FechaRevision(X), 7) : RMes(X) = Mid(FechaRevision(X), 4, 2)
        Next
        Resto = 0

        ' With a calendar year and an annual period, AMes is set to December; the type-1 branch
        ' below resets AMes to Apertura before the month loop starts.
        Select Case Period
            Case 12

                If Natural = False Then
                    AMes = Apertura - 1
                    If AMes < 1 Then AMes = AMes + 12

                Else
                    AMes = 12
                End If
        End Select

        VidaMasLarga = 0
        For X = 0 To NR
            DayValue(X) = 0
        Next

        Select Case TipoAmort
            ' The annual amount per slot is the depreciable base divided by that slot's life, so
            ' 10000 at 20 percent gives 2000 a year. The longest life among the slots bounds the
            ' number of yearly passes.
            Case 1    'simétrica
                For X = 0 To NR
                    ImporteAnual(X) = 0
                    If v_util(X) > 0 Then ImporteAnual(X) = Tamortizacion / v_util(X)
                    If VidaMasLarga < vida_util_a(X) Then VidaMasLarga = vida_util_a(X)

                Next
                ' The month loop starts at the fiscal opening month of the start year; months
                ' ending before the start date produce no amount.
                AMes = Apertura

                If v_util(0) > 0 Then
                    ' Each call covers at most one fiscal year. Three extra passes leave room for
                    ' a partial first year and for rounding leftovers, and a pass stops the loop
                    ' by setting Finished.
                    For X = 1 To VidaMasLarga + 3
                        Finished = False
                        Calcular_amortizacion(nsfx)
                        If Finished Then Exit For

                    Next

                    ' In listing mode, an element whose passes never reached the report date is
                    ' still listed once.
                    If Finished = False And MODO = 3 Then AddListData2(nsfx)
                ElseIf CheckBaja Then
                    If CDate(Hasta_Fecha) > CDate(FechaBaja) Then Baja1 = True

                    AddListData2(nsfx)
                ElseIf MODO <> 1 Then

                    AddListData2(nsfx)
                End If
            Case 2 ' variable e Incremental
                'No se han contemplado estos supuestos.

            Case 3 'Fiscal
        End Select
        ' Resto is zeroed above and only calcular_amortizacion2 changes it. A leftover is booked
        ' as one more period equal to the initial value less the residual value, plus the prior
        ' amount (field 28), less ImpTotal.
        If Resto <> 0 Then
            ImportePeriodo(ActiveMode) = ValorInicial - ValorResidual + CDbl(nsfx.KField(28)) - ImpTotal
            setupdata(nsfx)
        End If
        Select Case MODO
            Case 1 'calculo
                If TipoAmort = 3 Then
                    Sbinf.Append(" ")
                    Sbinf.Append(sep & "K(902)" & sep & Format(CuotaLineal, Tformat))
                End If
                ' The single-element summary shows the total depreciation, the residual value and
                ' their sum.
                Sbinf.Append("--" & vbCrLf)
                Sbinf.Append(sep & "Amortización" & sep & RoundD(ImpTotal, 2) & vbCrLf)
                Sbinf.Append(sep & "Residual" & sep & RoundD(ValorResidual, 2) & vbCrLf)
                Sbinf.Append(sep & "Total" & sep & RoundD(ValorResidual + ImpTotal, 2) & vbCrLf)

            Case 2
                ' Writes back only when Grabar booked at least one period for this element. With
                ' initial value 1000, field 28 at 200, ImportePrevio 100 and Impamortizado 50,
                ' field 19 becomes 150 and field 20 becomes 650.
                If Len(lastamortdate) <> 0 AndAlso CDate(lastamortdate) > CDate("1/1/1900") Then
                    With nsfx
                        Dim vi As Double = CDbl(.KField(18))
                        Dim vanterior As Double = CDbl(.KField(28))
                        .Edit()
                        'No grabar fecha baja
                        .KField(19) = (ImportePrevio + Impamortizado).ToString
                        .KField(20) = (vi - (vanterior + ImportePrevio + Impamortizado)).ToString
                        .KField(24) = Format(lastamortdate, "dd/MM/yy")

                        .Update()
                    End With
                End If
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Returns the fraction of the first period covered from the start date to the period end, for
    ''' a monthly (1), quarterly (3) or annual (12) period. Day and month are cut from the start
    ''' date text at fixed positions, which assumes day-first text. For quarterly and annual
    ''' periods, Aano is rewritten by reference.
    ''' </summary>
    Public Function GetParcial(ByRef Period As Integer, ByVal FechaInicio As String, ByRef Aano As Integer) As Single
        Dim AMes As Integer = Mid(FechaInicio, 4, 2)
        Dim DMes As Integer = Mid(FechaInicio, 1, 2)
        Select Case Period
            ' Monthly: the days from the start day to the month end, over the days in the month. A
            ' start on day 11 of a 31-day month gives (31 - 10) / 31, about 0.677.
            Case 1
                Dim LastDay As Integer = getlastday(AMes, Aano)
                If LastDay <> 0 Then
                    GetParcial = (LastDay - (DMes - 1)) / LastDay

                End If
            ' Quarterly: IniRang moves forward in steps of three until it is the last month of the
            ' quarter holding the start month. With Apertura 1 and a May start, 0 becomes 3, then
            ' 6, so the quarter runs April to June.
            Case 3
                Dim IniRang As Integer = Apertura - 1
                Dim finRang As Integer
                Dim UnDOs As Integer
                Do
                    If AMes <= IniRang And AMes > IniRang - 3 Then
                        finRang = IniRang
                        Exit Do
                    Else
                        IniRang += 3
                        If IniRang > 12 Then
                            IniRang -= 12
                        End If
                    End If
                Loop
                If Natural = False Then
                    If AMes < Val(Apertura) Then
                        Aano = Mid(Main1.CFECHA(FechaInicio), 7, 2)  ' punteo inicial
                    Else
                        Aano = Mid(Main1.CFECHA(FechaInicio), 7, 2)   ' punteo inicial
                    End If
                Else
                    Aano = Mid(Main1.CFECHA(FechaInicio), 7, 2)  ' punteo inicial
                End If
                Dim AanoInicio As Integer = Aano
                ' UnDOs is the first month of the quarter; a value below 1 wraps into the previous
                ' year, so the quarter start uses the year before.
                UnDOs = finRang - 2
                If UnDOs < 1 Then
                    UnDOs = UnDOs + 12
                    AanoInicio = Aano - 1
                End If

                ' Quarter length in days, both ends included; 1 April to 30 June gives 91, and a 1
                ' May start covers 61 of them, giving 61/91.
                Dim Z2 As Single = DateDiff(DateInterval.Day, CDate("01" & Sdate & Right("00" & UnDOs, 2) & Sdate & AanoInicio), CDate(getlastday(finRang, Aano) & Sdate & Right("00" & finRang, 2) & Sdate & Aano)) + 1
                Dim Ts As Single = (DateDiff(DateInterval.Day, CDate(FechaInicio), CDate(getlastday(finRang, Aano) & Sdate & Right("00" & finRang, 2) & Sdate & Aano)) + 1)
                If Z2 > 0 Then
                    GetParcial = Ts / Z2
                End If


            ' Annual: the days from the start to the year end, both included, over 365 or 366. A
            ' start on 1 July in a common year gives 184/365, about 0.504.
            Case 12
                Dim TAmes As Single
                If Natural = False Then
                    Dim ff As Integer = Apertura - 1
                    Dim gg As String = Right("00" & ff, 2)
                    If Val(Mid(FechaInicio, 3, 2)) < Val(Apertura) Then
                        Aano = Mid(Main1.CFECHA(FechaInicio), 7, 2) - 1     ' punteo inicial
                        If Aano < 0 Then Aano = Aano + 100
                    Else
                        Aano = Mid(Main1.CFECHA(FechaInicio), 7, 2)    ' punteo inicial
                        If Aano > 99 Then Aano = Aano - 100
                    End If
                    TAmes = DateDiff(DateInterval.Day, CDate(FechaInicio), CDate(getlastday(ff, Aano) & Sdate & gg & Sdate & Aano)) + 1

                Else
                    TAmes = DateDiff(DateInterval.Day, CDate(FechaInicio), CDate("31/12/" & Year(FechaInicio))) + 1
                    Aano = Year(FechaInicio)
                End If
                If IsLeapyear(Aano) Then
                    GetParcial = TAmes / 366
                Else
                    GetParcial = TAmes / 365
                End If
        End Select
    End Function
    ''' <summary>
    ''' Writes one field of the current record through Edit and Update; any exception returns False
    ''' instead of propagating, so a failed write leaves the report running.
    ''' </summary>
    Function PutField(tabla As Integer, ByVal nsfx1 As NSFileControl4.NSFile, campo As Integer, ByVal valor As String) As Boolean
        Dim nsfx As NSFileControl4.NSFile = nsfx1
        Try
            With nsfx
                .Edit()
                .KField(campo) = valor.ToString
                .Update()
                Return True
            End With

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as PutField for a Double value; ToString follows the current culture's decimal
    ''' separator.
    ''' </summary>
    Function PutDouble(tabla As Integer, ByVal nsfx1 As NSFileControl4.NSFile, campo As Integer, valor As Double) As Boolean
        Dim nsfx As NSFileControl4.NSFile = nsfx1
        Try

            With nsfx
                .Edit()
                .KField(campo) = valor.ToString
                .Update()
                Return True
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Gregorian leap-year rule; And binds tighter than Or, so 1900 gives False and 2000 gives
    ''' True.
    ''' </summary>
    Function IsLeapyear(n As Integer) As Boolean
        Return n Mod 4 = 0 And n Mod 100 <> 0 Or n Mod 400 = 0
    End Function
    ''' <summary>
    ''' Closes one period. It sets the period end date AFecha, cuts the amount so ImpTotal never
    ''' passes ValorFinal, and dispatches on MODO: list a schedule row, book an entry, list the
    ''' element, or add to ImportePrevio. A disposal ends the schedule. Nothing happens once Baja1
    ''' is already set on entry.
    ''' </summary>
    Sub setupdata(nsfx As NSFileControl4.NSFile)
        If Baja1 = False Then
            ' AFecha is the end of the month just processed, because Calcular_amortizacion
            ' advances AMes only after calling this.
            AFecha = CDate(getlastday(AMes, Aano) & Sdate & Right("0" & AMes, 2) & Sdate & Aano)
            If CheckBaja And IsDate(FechaBaja) Then
                ' A disposal date on or before the period end replaces it, and Baja ends the
                ' schedule after this period.
                If AFecha >= CDate(FechaBaja) Then AFecha = CDate(FechaBaja) : Baja = True
            End If

            If Moratoria Then
                AFecha = MoratoriaStart  ' día de comienzo de la moratoria
            End If
            ImpTotal = ImpTotal + ImportePeriodo(ActiveMode)
            ' If the total goes past the ceiling, the excess is removed from this period:
            ' ValorFinal 1000 with ImpTotal 1005 trims the period by 5. A gap smaller than one
            ' day's amount is added instead, so no fraction is left over.
            If ValorFinal - ImpTotal <> 0 Then
                If ImpTotal > ValorFinal Then
                    diff = ImpTotal - ValorFinal
                    ImpTotal = ImpTotal - diff
                    ImportePeriodo(ActiveMode) = RoundD(ImportePeriodo(ActiveMode) - diff, Rd)
                Else
                    If ValorFinal - ImpTotal < DayValue(ActiveMode) Then
                        diff = ValorFinal - ImpTotal
                        ImpTotal = ImpTotal + diff
                        ImportePeriodo(ActiveMode) = RoundD(ImportePeriodo(ActiveMode) + diff, Rd)
                    End If
                End If

            End If
            If ImportePeriodo(ActiveMode) <> 0 Then
                Select Case MODO
                    Case 1 'calculo
                        AddListData(nsfx)
                    ' A period in the range is booked in accounting mode only when it ends after
                    ' the date stored in field 24; earlier ones count as already booked. In
                    ' listing mode only the period ending exactly on the report date lists the
                    ' element.
                    Case 2, 3  ' amortizar 
                        BFecha = AFecha
                        If BFecha >= Desde_Fecha And BFecha <= Hasta_Fecha Then
                            If MODO = 2 Then
                                If IsDate(nsfx.KField(24)) = False Then
                                    Grabar(nsfx)
                                Else
                                    If CDate(nsfx.KField(24)) < BFecha Then
                                        Grabar(nsfx)
                                    Else : ImportePrevio = ImportePrevio + ImportePeriodo(ActiveMode)
                                    End If

                                End If
                            ElseIf BFecha = Hasta_Fecha Then
                                AddListData2(nsfx)          ' contabilizar
                            Else
                                ImportePrevio = ImportePrevio + ImportePeriodo(ActiveMode)
                            End If
                        ElseIf BFecha >= Hasta_Fecha Then
                            Finished = True
                        Else
                            ImportePrevio = ImportePrevio + ImportePeriodo(ActiveMode)
                        End If

                End Select
                If Moratoria Then
                    Sbinf.Append(sep & MoratoriaPEnd & sep & "Moratoria" & vbCrLf)
                End If
            End If
            If Baja Then
                Finished = True
                If MODO = 1 Then Sbinf.Append("baja" & vbTab & FechaBaja & vbCrLf)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Appends one schedule row in single-element mode: row number, period end date, period amount,
    ''' running total and remaining value. It records the date in FechaFinal, which
    ''' VisualizarlaAmortizacion stores in field 25. Any exception drops the row silently.
    ''' </summary>
    Public Sub AddListData(nsfx As NSFileControl4.NSFile)
        Try
            counter += 1
            spccounter = Format(counter, "####")
            spcimport0 = RoundD(ImportePeriodo(ActiveMode), 2)
            spcimport1 = RoundD(ImpTotal, 2)
            ' When the prior amount (field 28) was subtracted from ValorInicial, it is added back
            ' so the remaining value is measured from the full initial value.
            If DeSumaanterior = 1 Then
                spcimport2 = (ValorInicial - ImpTotal) + CDbl(nsfx.KField(28))
            Else
                spcimport2 = ValorInicial - ImpTotal
            End If
            Sbinf.Append(spccounter & sep & AFecha & sep & spcimport0 & sep & spcimport1 & sep & RoundD(spcimport2, 2) & vbCrLf)
            FechaFinal = AFecha
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends one listing row for the element and adds it to the group totals. Columns are initial
    ''' value, month amount, year amount, accumulated amount and net value. Bracketed values mark
    ''' disposed elements. With Update set, the record is also rewritten with its accumulated
    ''' amount, net value and end date. Any exception drops the row silently.
    ''' </summary>
    Public Sub AddListData2(nsfx As NSFileControl4.NSFile)
        Dim Dir1(4) As String
        Dim Dir2(4) As String
        Dir1(0) = ""
        Dir1(1) = ""
        Dir1(2) = ""
        Dir1(3) = ""
        Dir1(4) = ""
        Dir2(0) = ""
        Dir2(1) = ""
        Dir2(2) = ""
        Dir2(3) = ""
        Dir2(4) = ""
        Try
            ' A change in the first Control characters of field 1 starts a new group; in listing
            ' mode DoSumas first closes the previous one, and it writes nothing for the very first
            ' record because all totals are still zero.
            If CtaActiva <> Left(nsfx.Fields(1), Control) Then
                If MODO = 3 Then DoSumas()
                CtaActiva = Left(nsfx.Fields(1), Control)
            End If

            cuenta = 1
            'Sumatorio de importes importe valor inicial
            valorActual = ValorInicial - AcumuladoTotal
            If DeSumaanterior = 0 Then AcumuladoTotal = AcumuladoTotal - CDbl(nsfx.KField(28))
            ' A disposal takes effect in the listing only once its date is on or before the report
            ' date.
            If CheckBaja And Not Baja1 Then
                If IsDate(nsfx.KField(26).Trim()) Then
                    If CDate(nsfx.KField(26)) <= Hasta_Fecha Then
                        Baja1 = True
                    End If
                Else
                    Baja1 = False
                End If
            End If
            If Baja1 Then
                AnyBaja = True
                spcimport4 = CDbl(nsfx.KField(18))
                Dir1(4) = "["
                Dir2(4) = "]"
                ' For disposed elements, the month amount is shown only when the disposal falls in
                ' the report month. The year amount is shown only when the disposal is on or after
                ' the fiscal-year start; otherwise both amounts are zeroed.
                If IsDate(nsfx.KField(26)) Then
                    If CDate(nsfx.KField(26)) >= CDate(Inicio) Then
                        If Month(Hasta_Fecha) = CInt(Mid(nsfx.KField(26), 4, 2)) Then
                            spcimport0 = AcumuladoMes
                            Dir1(0) = "["
                            Dir2(0) = "]"
                        Else
                            spcimport0 = 0
                            AcumuladoMes = 0
                        End If
                        spcimport1 = AcumuladoAño
                    Else
                        spcimport1 = 0
                        spcimport0 = 0
                        AcumuladoAño = 0
                        AcumuladoMes = 0
                    End If
                Else
                    spcimport1 = 0
                    spcimport0 = 0
                    AcumuladoAño = 0
                    AcumuladoMes = 0
                End If
                spcimport2 = AcumuladoTotal
                spcimport3 = valorActual
                Dir1(3) = "["
                Dir2(3) = "]"
                Dir1(2) = ""
                Dir2(2) = ""
                ' Initial value, net value and count enter the totals only when the disposal is
                ' later than the report date; otherwise NoSumarBajas brackets the accumulated
                ' column and resets it.
                If IsDate(nsfx.KField(26)) Then
                    If Hasta_Fecha < CDate(nsfx.KField(26)) Then
                        TotalPorCuenta(cuenta, 0) = TotalPorCuenta(cuenta, 0) + CDbl(nsfx.KField(18))
                        TotalPorCuenta(cuenta, 4) = TotalPorCuenta(cuenta, 4) + valorActual
                        TotalPorCuenta(cuenta, 5) = TotalPorCuenta(cuenta, 5) + 1
                    Else
                        If NoSumarBajas = True Then
                            spcimport2 = AcumuladoTotal
                            AcumuladoTotal = 0
                            Dir1(2) = "["
                            Dir2(2) = "]"
                        End If
                    End If
                Else
                    If NoSumarBajas = True Then
                        spcimport2 = AcumuladoTotal
                        AcumuladoTotal = 0
                        Dir1(2) = "["
                        Dir2(2) = "]"
                    End If
                End If

            Else
                spcimport4 = CDbl(nsfx.KField(18))
                spcimport0 = AcumuladoMes
                spcimport1 = AcumuladoAño
                spcimport2 = AcumuladoTotal


                spcimport3 = valorActual
                TotalPorCuenta(cuenta, 0) = TotalPorCuenta(cuenta, 0) + CDbl(nsfx.KField(18))
                TotalPorCuenta(cuenta, 4) = TotalPorCuenta(cuenta, 4) + valorActual
                TotalPorCuenta(cuenta, 5) = TotalPorCuenta(cuenta, 5) + 1


            End If
            ' Disposals under NoSumarBajas add nothing. Otherwise, month and year amounts are
            ' totalled, and the accumulated amount is totalled unless the element is disposed and
            ' disposals are excluded. That case is totalled only when disposed by the fiscal-year
            ' end with a nonzero net value in field 20.
            If Not (NoSumarBajas = True And Baja1 = True) Then
                If IncluirAnterior = True Then
                    spcimport2 = AcumuladoTotal + CDbl(nsfx.KField(28))
                End If
                TotalPorCuenta(cuenta, 2) = TotalPorCuenta(cuenta, 2) + AcumuladoAño
                TotalPorCuenta(cuenta, 1) = TotalPorCuenta(cuenta, 1) + AcumuladoMes
                If Trim(nsfx.KField(26)) <> "" And IncluirBajas = True Then
                    TotalPorCuenta(cuenta, 3) = TotalPorCuenta(cuenta, 3) + AcumuladoTotal
                ElseIf Trim(nsfx.KField(26)) = "" Then
                    TotalPorCuenta(cuenta, 3) = TotalPorCuenta(cuenta, 3) + AcumuladoTotal
                Else
                    ' Bajas sin valor residual posterior
                    If CDate(nsfx.KField(26)) <= CDate(Fecha_Fin) AndAlso CDbl(nsfx.KField(20)) <> 0 Then
                        TotalPorCuenta(cuenta, 3) = TotalPorCuenta(cuenta, 3) + AcumuladoTotal
                    End If
                End If
                If IncluirAnterior = True Then TotalPorCuenta(cuenta, 3) = TotalPorCuenta(cuenta, 3) + CDbl(nsfx.KField(28))

            End If
            If AcumuladoMes + AcumuladoAño <> 0 AndAlso CCField <> 0 AndAlso Len(nsfx.Fields(CCField)) <> 0 Then
                AcumularCentros(AcumuladoMes, AcumuladoAño)
            End If
            ' A positive bookmark means the cursor is on a stored record, so the write-back
            ' targets a real row.
            If nsfx.BookMark > 0 Then
                If Contabilizar = 0 Then
                    PutField(6, nsfx, nsfx.GetKeyField(24), CStr(Hasta_Fecha))
                End If
                If Update Then
                    PutDouble(6, nsfx, 19, AcumuladoTotal)
                    PutDouble(6, nsfx, 20, valorActual)
                    If Contabilizar = 0 Then
                        PutField(6, nsfx, nsfx.GetKeyField(24), CStr(FechaUltAmort))
                    End If
                    Dim xx1 As String = nsfx.KField(14)
                    Dim xx2 As String = nsfx.KField(15)
                    If Trim(xx1) = "" Then xx1 = "0"
                    If Trim(xx2) = "" Then xx2 = "0"
                    ' The end date is the start date plus the years in field 14 and months in
                    ' field 15, with blanks read as 0; a start of 15/03/2020 plus 5 years and 6
                    ' months gives 15/09/2025.
                    Dim Fecha1 As String = AddToDate(nsfx.KField(23), CLng(xx1), CLng(xx2))
                    PutField(6, nsfx, 25, Fecha1)                              ' fecha final amortizacion
                End If
            End If
            ' The rate column lists the base rate followed by any active revision rates, separated
            ' by slashes, for example "10/15".
            porcx = nsfx.KField(16)
            If CInt(nsfx.KField(31)) > 0 Then porcx = porcx & "/" & nsfx.KField(31)
            If CInt(nsfx.KField(32)) > 0 Then porcx = porcx & "/" & nsfx.KField(32)
            ' A "---" separator line is written into the main buffer whenever the group key
            ' changes between rows.
            If OldGrupo = "" Then
                OldGrupo = Left(nsfx.Fields(1), Control)
            Else
                If OldGrupo <> Left(nsfx.Fields(1), Control) Then
                    OldGrupo = Left(nsfx.Fields(1), Control)
                    Sbinf.Append("---" & vbCrLf)
                End If
            End If
            If IncluirCentros Then
                Centro = sep & nsfx.Fields(CCField)
            Else
                Centro = ""
            End If

            spcimport0 = RoundD(spcimport0, 2)
            spcimport1 = RoundD(spcimport1, 2)
            spcimport2 = RoundD(spcimport2, 2)
            spcimport3 = RoundD(spcimport3, 2)
            spcimport4 = RoundD(spcimport4, 2)
            ' With disposals excluded, a disposed element still appears without brackets when it
            ' has a month or year amount, with its start date passed through CFECHA.
            If Baja1 And IncluirBajas = False Then
                If AcumuladoAño + AcumuladoMes <> 0 Then
                    Sbinf.Append(nsfx.Fields(1) & sep & Trim(nsfx.Fields(2)) & Centro & sep & CFECHA(nsfx.KField(23)) & sep & porcx & sep & spcimport4 & sep & spcimport0 & sep & spcimport1 & sep & spcimport2 & sep & spcimport3 & vbCrLf)
                End If
            Else
                Sbinf.Append(nsfx.Fields(1) & sep & nsfx.Fields(2).Trim & Centro & sep & nsfx.KField(23) & sep & porcx & sep & Dir1(4) & spcimport4 & Dir2(4) & sep & Dir1(0) & spcimport0 & Dir2(0) & sep & Dir1(1) & spcimport1 & Dir2(1) & sep & Dir1(2) & spcimport2 & Dir2(2) & sep & Dir1(3) & spcimport3 & Dir2(3) & vbCrLf)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends the two accounting lines for the current period. The first uses the account in field
    ''' 7 with the period amount and marker "1", and the second uses field 6 with the negated amount
    ''' and marker "2". Both carry the period end date as dd/MM/yy, a description built from field
    ''' 2, and the element code. It then records the date and amount for the write-back in
    ''' calc_amort2.
    ''' </summary>
    Function Grabar(nsfx As NSFileControl4.NSFile) As Boolean
        Dim sep As String = vbTab
        SbInfConta.Append(nsfx.KField(7))                  ' C(0)
        SbInfConta.Append(sep)
        SbInfConta.Append(Format(BFecha, "dd/MM/yy"))      ' C(1)
        SbInfConta.Append(sep)
        SbInfConta.Append("")                              ' 2
        SbInfConta.Append(sep)
        SbInfConta.Append("Amortización. " & Trim(nsfx.Fields(2)))  ' C(3)
        SbInfConta.Append(sep)
        SbInfConta.Append("1")                                   ' C(4)
        SbInfConta.Append(sep)
        SbInfConta.Append(ImportePeriodo(ActiveMode))            ' 5
        SbInfConta.Append(sep)
        SbInfConta.Append("1")                                   ' C(6)
        SbInfConta.Append(sep)
        SbInfConta.Append("001")                 ' 7
        SbInfConta.Append(sep)
        SbInfConta.Append(nsfx.KField(1))
        SbInfConta.Append(vbCrLf)
        SbInfConta.Append(nsfx.KField(6))

        SbInfConta.Append(sep)
        SbInfConta.Append(Format(BFecha, "dd/MM/yy"))
        SbInfConta.Append(sep)
        SbInfConta.Append("")
        SbInfConta.Append(sep)
        SbInfConta.Append("Amortización. " & nsfx.Fields(2))
        SbInfConta.Append(sep)
        SbInfConta.Append("2")
        SbInfConta.Append(sep)

        SbInfConta.Append(ImportePeriodo(ActiveMode) * -1) ' 5
        SbInfConta.Append(sep)
        SbInfConta.Append("1")                                   ' C(6)
        SbInfConta.Append(sep)
        SbInfConta.Append("001")                 ' 7
        SbInfConta.Append(sep)
        SbInfConta.Append(nsfx.KField(1))
        SbInfConta.Append(vbCrLf)
        lastamortdate = BFecha
        Impamortizado += ImportePeriodo(ActiveMode)
        Return True
    End Function

    ''' <summary>
    ''' Runs one fiscal year of the schedule, month by month from AMes. Each month gets daily amount
    ''' times days in use, reconciled by CheckValor, cut for disposals, moratoria and the
    ''' depreciable base, and accumulated. Outside listing mode, the month is passed to setupdata at
    ''' period boundaries. The loop ends when the month returns to Apertura, at a disposal, or in
    ''' listing mode past the report date.
    ''' </summary>
    Public Sub Calcular_amortizacion(nsf1 As NSFileControl4.NSFile)
        Try
            Baja1 = False
            InicioDone = False
            Baja = False
            TotalAño = 0
            MesCounter = 0
            AcumuladoMes = 0
            AcumuladoAño = 0
            Do
                ' A revision slot becomes active in its year and month and stays active, because
                ' ActiveMode is not reset until calc_amort2 starts the next element.
                For y = 1 To NR
                    If RAño(y) = Aano AndAlso RMes(y) = AMes Then ActiveMode = y
                Next
                valor = 0
                If Natural = False Then
                    If AMes < Val(Apertura) Then
                        FechaInicioEjercicio = "01" & Sdate & Apertura & Sdate & Aano
                        FechaInicioEjercicio = CDate(FechaInicioEjercicio).AddDays(-1)
                    Else
                        FechaInicioEjercicio = "01" & Sdate & Apertura & Sdate & Aano    ' punteo inicial
                    End If
                Else
                    FechaInicioEjercicio = "01" & Sdate & Format(Apertura, "00") & Sdate & Aano
                    If OldFechaInicioEjercicio <> FechaInicioEjercicio Then
                        OldFechaInicioEjercicio = FechaInicioEjercicio
                    End If
                End If
                ' When the element starts after the fiscal-year start, the first-month days
                ' already prorate the amount, so the year-to-date reconciliation in CheckValor is
                ' skipped.
                If FechaInicio > FechaInicioEjercicio Then
                    SkipCheck = True
                Else
                    SkipCheck = False
                End If

                ActiveAmortFecha = CInt(getlastday(AMes, Aano)) & Sdate & Right("0" & AMes, 2) & Sdate & Aano
                'Comprueba la fecha de la amortización justo al final del mes
                HFecha = CDate(getlastday(AMes, Aano) & Sdate & Format(AMes, "00") & Sdate & Aano)
                ' Months ending before the start date leave valor at 0. The month holding the
                ' start date counts only the days in use: a start on day 10 of a 31-day month
                ' gives 22 days. InicioDone limits this to the first month reached.
                If CDate(ActiveAmortFecha) >= FechaInicio Then
                    If InicioDone = False Then
                        If FechaInicio >= CDate("01" & Sdate & Right("0" & AMes, 2) & Sdate & Aano) Then
                            ' obtiene los días de amortización 

                            GetParcialDaysMonth(FechaInicio, Aano, Ret1, Ret2)
                            NumDays = Ret2
                        Else
                            NumDays = getlastday(AMes, Aano)
                        End If
                        InicioDone = True
                    Else
                        NumDays = getlastday(AMes, Aano)
                    End If
                    ' With an annual amount of 3650 in a common year, the daily amount is 10, so
                    ' that 22-day first month gives 220.
                    For y = 0 To NR
                        DayValue(y) = 0
                        If IsLeapyear(Aano) Then
                            DayValue(y) = ImporteAnual(y) / 366
                        Else
                            DayValue(y) = ImporteAnual(y) / 365
                        End If
                    Next
                    valor = RoundD(DayValue(ActiveMode) * NumDays, Rd) ' Calcula el importe de amort mensual o anual en caso de periodo 12
                    If SkipCheck = False Then CheckValor()
                End If

                ' A disposal in or before this month moves the counting date to the disposal day
                ' and recomputes the month up to it; for quarterly periods PCount is set so the
                ' next month closes the quarter.
                If CheckBaja Then
                    If IsDate(FechaBaja) AndAlso HFecha >= CDate(FechaBaja) Then
                        HFecha = CDate(FechaBaja)
                        CheckValor()
                        Baja1 = True
                        If Period = 3 Then PCount = 2
                    End If
                End If
                If CheckMoratoria Then
                    ' The month is cut at the day before the moratorium when it reaches into a
                    ' moratorium that ends after the start date.
                    If HFecha >= MoratoriaStart AndAlso FechaInicio < MoratoriaEnd Then
                        Moratoria = True
                        HFecha = MoratoriaStart
                        CheckValor()
                        MoratoriaPEnd = MoratoriaEnd
                    End If
                End If
                ' No month may carry AcumuladoTotal past the depreciable base. When adding one
                ' more day's amount would pass it, this month takes the whole remainder, and
                ' FechaUltAmort records the last date with a nonzero amount.
                If AcumuladoTotal + valor > Tamortizacion Then                ' revisa que esta periodificación del mes no sobrepase el valor de amortización
                    valor = Tamortizacion - AcumuladoTotal                           ' si sobrepasa lo iguala a amortización (RESTO)
                    If valor Then FechaUltAmort = HFecha
                Else
                    If AcumuladoTotal + valor + DayValue(ActiveMode) > Tamortizacion Then
                        valor = RoundD(Tamortizacion - AcumuladoTotal, 2)
                        If valor Then FechaUltAmort = HFecha
                    End If
                End If
                AcumuladoTotal = AcumuladoTotal + valor
                AcumuladoMes = valor
                AcumuladoAño = AcumuladoAño + valor
                TotalAño = TotalAño + valor

                MesCounter = MesCounter + 1
                If MODO <> 3 Then
                    ' Monthly periods close every month, quarterly periods every third month with
                    ' the sum in PSum, and annual periods after twelve months or at the disposal
                    ' month.
                    Select Case Period    ' Chequea periodo
                        Case 1            ' mensual
                            ImportePeriodo(ActiveMode) = valor
                            setupdata(nsf1)

                        Case 3            ' trimestral
                            PCount += 1
                            PSum += valor
                            If PCount = 3 Then
                                ImportePeriodo(ActiveMode) = PSum
                                setupdata(nsf1)
                                PSum = 0
                                PCount = 0
                            End If
                        Case Else
                            If MesCounter = 12 Then
                                If Period = 12 Then
                                    ImportePeriodo(ActiveMode) = TotalAño
                                    setupdata(nsf1)
                                End If
                            Else
                                If Baja1 Then
                                    ImportePeriodo(ActiveMode) = TotalAño
                                    setupdata(nsf1)
                                End If
                            End If

                    End Select
                End If
                ' After a moratorium month, MoratoriaImporte holds the amount for the days up to
                ' the moratorium end. The month and year jump to the moratorium end, and the next
                ' range is loaded or moratorium checking stops.
                If Moratoria Then
                    If Period = 12 And Right(MoratoriaStart, 4) = "12" & getlastday(12, Aano) Then
                        MoratoriaImporte = RoundD(DayValue(ActiveMode) * (DateDiff(DateInterval.Day, FechaInicioEjercicio.AddDays(1), MoratoriaEnd)), Rd)

                    ElseIf Right(MoratoriaStart, 4) = "12" & getlastday(12, Aano) Then
                        MoratoriaImporte = RoundD(DayValue(ActiveMode) * (DateDiff(DateInterval.Day, FechaInicioEjercicio.AddDays(1), MoratoriaEnd)), Rd) - AcumuladoAño
                    Else
                        MoratoriaImporte = RoundD(DayValue(ActiveMode) * (DateDiff(DateInterval.Day, FechaInicioEjercicio.AddDays(-1), MoratoriaEnd)), Rd) - AcumuladoAño

                    End If

                    If AMes <> Val(Mid(Hasta_Fecha, 3, 2)) Then AcumuladoMes = 0
                    Aano = Year(MoratoriaEnd)
                    AMes = CInt(Mid(MoratoriaEnd, 3, 2)) - 1
                    MesCounter = AMes
                    If MoratoriaCounter + 1 <= UBound(MoratoriaHasta) Then
                        MoratoriaCounter = MoratoriaCounter + 1
                        MoratoriaStart = MoratoriaDesde(MoratoriaCounter)
                        MoratoriaStart = MoratoriaStart.AddDays(-1)
                        MoratoriaEnd = MoratoriaHasta(MoratoriaCounter)
                    Else
                        CheckMoratoria = False
                    End If
                    Moratoria = False

                End If
                AMes = AMes + 1
                If AMes = 13 Then Aano = Aano + 1 : AMes = 1
                ' In listing mode, the element is listed and the passes stop once the next month
                ' would end after the report date.
                If MODO = 3 And CDate(getlastday(AMes, Aano) & Sdate & Format(AMes, "00") & Sdate & Aano) > Hasta_Fecha Then
                    AddListData2(nsf1)
                    Finished = True                                                                  ' Esta en la ultima fecha
                    Exit Do
                End If
                ' The year continues until the month returns to the opening month; a disposal ends
                ' it early, and in listing mode lists the element first.
                If AMes <> Val(Apertura) Then
                    If Not Baja1 Then Continue Do
                    If MODO = 3 Then AddListData2(nsf1) : Finished = True
                End If
                Exit Do
            Loop
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Alternative yearly pass that works per period instead of per day. For monthly or quarterly
    ''' periods, it takes the annual amount over 12 times the period length. The first period of the
    ''' cycle is prorated by Parcial and carries the previous Resto, and the other periods get the
    ''' full amount. The shortfall against the annual amount is kept in Resto for the next call.
    ''' </summary>
    Public Sub calcular_amortizacion2(nsfx As NSFileControl4.NSFile)
        Select Case Period
            Case 1, 3  'Mensual trimestral
                AMes = ControlMes
                ImportePeriodo(ActiveMode) = RoundD((ImporteAnual(ActiveMode) / 12) * Period + 0.4, Rd)
                Final = False
                Do
                    If AMes = ControlMes Then
                        TEMPERIODO = ImportePeriodo(ActiveMode)
                        ImportePeriodo(ActiveMode) = ImportePeriodo(ActiveMode) * Parcial
                        PerTotal = PerTotal + ImportePeriodo(ActiveMode)
                        ImportePeriodo(ActiveMode) = RoundD(ImportePeriodo(ActiveMode) + Resto, Rd)
                        Resto = 0
                        AcumuladoTotal = AcumuladoTotal + ImportePeriodo(ActiveMode)
                        AcumuladoMes = ImportePeriodo(ActiveMode)
                        AcumuladoAño = AcumuladoAño + ImportePeriodo(ActiveMode)
                        TotalAño = TotalAño + ImportePeriodo(ActiveMode)
                        MesCounter = MesCounter + 1
                        setupdata(nsfx)
                        ImportePeriodo(ActiveMode) = TEMPERIODO
                    Else
                        AcumuladoTotal = AcumuladoTotal + ImportePeriodo(ActiveMode)
                        AcumuladoMes = ImportePeriodo(ActiveMode)
                        AcumuladoAño = AcumuladoAño + ImportePeriodo(ActiveMode)
                        TotalAño = TotalAño + ImportePeriodo(ActiveMode)
                        MesCounter = MesCounter + 1
                        PerTotal = PerTotal + ImportePeriodo(ActiveMode)
                        setupdata(nsfx)
                    End If

                    AMes = AMes + Period
                    If AMes > 12 Then Aano = Aano + 1 : AMes = AMes - 12
                    If AMes = ControlMes Then Exit Do

                Loop
                Resto = RoundD(ImporteAnual(ActiveMode) - PerTotal, Rd)
                PerTotal = 0

            Case 12            ' anual
                ' Annual periods take the prorated annual amount plus the previous leftover; the
                ' part of the year not covered becomes the next leftover, and the year advances by
                ' one.
                ImportePeriodo(ActiveMode) = RoundD(ImporteAnual(ActiveMode) * Parcial, Rd)
                Resto1 = ImporteAnual(ActiveMode) - ImportePeriodo(ActiveMode)
                ImportePeriodo(ActiveMode) = ImportePeriodo(ActiveMode) + Resto
                setupdata(nsfx)
                Resto = Resto1
                Aano = Aano + 1
        End Select

    End Sub
    ''' <summary>
    ''' Reconciles the month with a day-count total for the year. Valor2 is the daily amount times
    ''' the days from the fiscal-year start (or a later start date) to HFecha, both included. When
    ''' that differs from the year so far plus this month and the gap is positive, valor takes the
    ''' difference, so rounding errors do not build up.
    ''' </summary>
    Sub CheckValor()
        Dim Fi As TimeSpan = HFecha - FechaInicioEjercicio
        Valor2 = Fi.TotalDays
        If ActiveMode <> 0 Then ' Calcula los días sobre las fechas de revision
            'Comprueba que fecha de revisión está dentro del rango que está calculando
            ChangeOver = False
            ' When a revision date falls in this year and its month has been reached, the days
            ' before it use the previous slot's daily amount and the days from it on use the new
            ' slot's amount.
            For y = 1 To NR
                If RAño(y) = Aano Then
                    If AMes >= RMes(y) Then
                        If IsDate(FechaRevision(ActiveMode)) Then
                            Fi = CDate(FechaRevision(ActiveMode)) - FechaInicioEjercicio
                            Valor2 = RoundD(DayValue(ActiveMode - 1) * Fi.TotalDays, 2) ' días hasta la revisión con el importe antiguo

                            ' Calcula los días con el importe nuevo
                            Fi = HFecha - CDate(FechaRevision(ActiveMode))
                            Valor2 = Valor2 + RoundD(DayValue(ActiveMode) * (Fi.TotalDays + 1), 2)
                            ChangeOver = True
                        End If
                    End If
                End If
            Next
            If ChangeOver = False Then
                Fi = HFecha - FechaInicioEjercicio
                Valor2 = RoundD(DayValue(ActiveMode) * (Fi.TotalDays + 1), 2)
            End If

        Else
            If FechaInicio > FechaInicioEjercicio Then
                Fi = HFecha - FechaInicio
                Valor2 = RoundD(DayValue(ActiveMode) * (Fi.TotalDays + 1), 2)
            Else
                Fi = HFecha - FechaInicioEjercicio
                Valor2 = RoundD(DayValue(ActiveMode) * (Fi.TotalDays + 1), 2)
            End If
        End If

        Valor3 = RoundD(Valor2 - AcumuladoAño - MoratoriaImporte, 2)
        If Valor2 < 0 Then MoratoriaImporte = 0 : Exit Sub
        ' With a daily amount of 10 from 1 January to 31 March, Valor2 is 900; if AcumuladoAño is
        ' 590 and rounding left this month at 309.99, valor becomes 310.
        If Valor2 <> RoundD(valor + AcumuladoAño - MoratoriaImporte, 2) AndAlso Valor3 > 0 Then   ' correccion de errores de decimales
            valor = RoundD(Valor2 - AcumuladoAño - MoratoriaImporte, 2)
            MoratoriaImporte = 0
        End If

    End Sub
    Public Function GrabarAnalitica() As String

        Return ""
    End Function
    ''' <summary>
    ''' Splits the start month at the start day: Ret3 is the days before it and Ret4 the days from
    ''' it to the month end, both included. A start on day 10 gives 9 and 22 when getlastday gives
    ''' 31; the length comes from Aano, so February follows the year passed in.
    ''' </summary>
    Public Sub GetParcialDaysMonth(FechaInicio As String, Aano As Integer, ByRef Ret3 As Integer, ByRef Ret4 As Integer)
        Dim AMes As Integer = CDate(FechaInicio).Month
        Dim DMes As Integer = CDate(FechaInicio).Day

        Dim LastDay As Integer = getlastday(AMes, Aano)
        If LastDay <> 0 Then
            Ret3 = DMes - 1      'Para que coja la fecha de inicio
            Ret4 = LastDay - (DMes - 1)

        End If
    End Sub
    Public Sub AcumularCentros(AcumuladoMes As Double, AcumuladoAño As Double)


    End Sub

    ''' <summary>
    ''' Adds years and then months to a date, and formats the day without padding and the month and
    ''' year padded. AddMonths clamps the day, so 31/01/2020 plus one month gives 29/02/2020.
    ''' </summary>
    Public Function AddToDate(Fecha As String, Años As Long, MESES As Long) As String
        Dim F1 As Date = CDate(Fecha)
        Dim F2 = Year(F1.AddYears(Años).AddMonths(MESES))
        Dim F3 = Month(F1.AddMonths(MESES))
        If F3 > 12 Then
            F2 = F2 + 1
            F3 = F3 - 12
        End If
        AddToDate = Day(F1.AddYears(Años).AddMonths(MESES)) & "/" & Format(F3, "00") & "/" & Format(F2, "0000")

    End Function
    ''' <summary>
    ''' Reads the opening month and year through GetTotal and sets Inicio, Fecha_Fin and Natural. An
    ''' opening month of "07" and year "2023" give 01/07/2023 to 30/06/2024; "01" gives the calendar
    ''' year. The locals Apertura and Aano hide the class fields, so those keep their values.
    ''' </summary>
    Public Sub GetNatural(ByRef Datosdir As String, ByRef laempresa As String)
        Sdate = "/"
        Dim Apertura As String = GetTotal("Apertura", Datosdir, laempresa) ' Apertura
        Dim Aano As String = GetTotal("Año", Datosdir, laempresa)    'Año
        Dim AAño0 As String = Aano
        ' This is a text comparison, so it works as a month test only for two-digit months such as
        ' "02" to "12".
        If Apertura > "01" Then
            Inicio = "01/" & Apertura & "/" & Aano
            Natural = False
            Dim Ap1 As String
            Dim Ap3 As String
            Ap1 = Format(CInt(Apertura) - 1, "00")
            Ap3 = Format(CInt(AAño0) + 1, "00")
            Fecha_Fin = getlastday(CInt(Ap1), CInt(Ap3)) & "/" & Ap1 & "/" & Ap3
        Else
            Inicio = "01/01/" & Aano
            Natural = True
            Fecha_Fin = "31/12/" & Aano
        End If
    End Sub
End Class
