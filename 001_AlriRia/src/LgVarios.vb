Imports AlriRia.MainMenu

Imports NSFileControl4
Imports System.Text

Partial Module LgVarios

    Private myname As String
    Private surname As String
    Private ListaNombres As String
    Private Tipovia As String

    ''' <summary>
    ''' Opens the chart of accounts (PLANC), filters it to the account given and returns the first
    ''' three characters of the trimmed field 32 of the first match. An empty string comes back both
    ''' when no record matches and when anything throws, so callers cannot tell the two cases apart.
    ''' </summary>
    Public Function GetSubclaveCuentaRetenciones(ByVal Lacuenta As String, ByVal Datosdir As String, EmpresaCn As String) As String

        Dim DF As New NSFile("", "", False)
        Dim sTmp As String = ""


        Try

            ' The company argument is passed exactly as received, without the Datosdir prefix that
            ' GrabaCamposAcumulados and the later functions add to it.
            MainMenu.SharedSubs.OpenTable(DF, EmpresaCn, "PLANC", Datosdir)

            With DF
                ' The account is concatenated into the filter without quotes, so it must already
                ' be in a form the filter expression accepts.
                .Filter("cuenta =" + Lacuenta)
                .MoveFirst()
                If .RecordCount <> 0 Then

                    ' Mid copes with short values: a field holding "R12A" gives "R12", and one
                    ' holding "R" gives "R".
                    sTmp = Mid(.KField(32).Trim(), 1, 3)
                Else
                    Return ""


                End If

                ' Returning from inside the With block still runs the Finally block, so the table
                ' is closed on this path as well.
                Return sTmp

            End With

        Catch ex As Exception
            Return ""

        Finally
            ' CloseDB runs on the found, not-found and error paths alike.
            DF.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Works like GetSubclaveCuentaRetenciones on the same PLANC lookup but returns only the first
    ''' character of the trimmed field 27. For example, a stored value of "A  " gives "A", and an
    ''' empty field gives "".
    ''' </summary>
    Public Function GetClaveCuentaRetenciones(ByVal Lacuenta As String, ByVal Datosdir As String, EmpresaCn As String) As String

        Dim DF As New NSFile("", "", False)

        Try

            MainMenu.SharedSubs.OpenTable(DF, EmpresaCn, "PLANC", Datosdir)

            With DF
                .Filter("cuenta =" + Lacuenta)
                .MoveFirst()
                If .RecordCount <> 0 Then

                    Return Mid(.KField(27).Trim(), 1, 1)
                Else
                    Return ""


                End If

            End With

        Catch ex As Exception
            Return ""

        Finally
            DF.CloseDB()
        End Try

    End Function


    ''' <summary>
    ''' ElTipo is "account#FIELD#value". The function writes the value into the PLANC column named
    ''' by FIELD for that account, with extra handling for NATURALEZA, CONTADO, TITULO and
    ''' ANALITICA. The parsing runs before the Try, so an ElTipo with fewer than three parts, or a
    ''' TITULO value without "~", throws to the caller rather than returning "ERROR".
    ''' </summary>
    Public Function GrabaCamposAcumulados(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String


        Dim DF As New NSFile("", "", False)
        Dim df1 As New NSFile("", "", False)
        Dim Tipos() As String = Split(ElTipo, "#")
        Dim EmpresaConta As String = EmpresaCn
        Dim Borrar As Boolean = False
        Dim Descripcion As String = ""
        Dim cta As String = ""

        ' For values longer than three characters, the text is cut after the first space, and then
        ' cut to one character if the second one is "-". So "2-Gasto" becomes "2" and "12 Ventas"
        ' becomes "12 ", which is trimmed when written. Values of three characters or fewer, such
        ' as "2-X", are kept whole.
        If Tipos(1) <> "TITULO" Then
            If Len(Tipos(2)) > 3 Then
                If InStr(Tipos(2), " ") > 0 Then Tipos(2) = Mid(Tipos(2), 1, InStr(Tipos(2), " "))
                If Mid(Tipos(2), 2, 1) = "-" Then
                    Tipos(2) = Mid(Tipos(2), 1, 1)
                End If


            End If
        Else
            ' A TITULO value is split as "description~account". Both parts are used later, on
            ' separate fields.
            Dim Tipos1() As String = Split(Tipos(2), "~")
            Descripcion = Tipos1(0)
            cta = Tipos1(1)

        End If

        Try

            ' Both tables are opened with Datosdir prefixed to the company, unlike the two
            ' retention lookups above.
            MainMenu.SharedSubs.OpenTable(DF, Datosdir + EmpresaConta, "PLANC", Datosdir)
            MainMenu.SharedSubs.OpenTable(df1, Datosdir + EmpresaConta, "DATOS", Datosdir)

            With DF
                ' Only the first record the filter yields is edited. If the account is absent,
                ' nothing is written and the function still returns "OK".
                .Filter("Cuenta =" & Tipos(0))
                .MoveFirst()
                If .RecordCount <> 0 Then
                    Dim nivel As Integer = Val(.Fields("NIVEL"))
                    Dim EsCuentaHija = Tipos(1).Equals("ANALITICA", StringComparison.OrdinalIgnoreCase) AndAlso nivel >= 1 AndAlso nivel <= 5
                    .Edit()
                    ' The column name comes straight from the caller, so Tipos(1) must name an
                    ' existing PLANC field or the write throws and the result is "ERROR".
                    .Fields(Tipos(1)) = Tipos(2).Trim


                    ' Changing NATURALEZA also empties the subclave field of the same record in
                    ' the same edit.
                    If Tipos(1) = "NATURALEZA" Then
                        .Fields("subclave") = ""
                    End If
                    ' The field name is compared without regard to case but the value must be
                    ' exactly "1". Setting CONTADO to 1 empties field 14 and flags the matching
                    ' DATOS rows to be cleared once this record is saved.
                    If Tipos(1).ToUpper() = "CONTADO" And Tipos(2) = "1" Then
                        .KField(14) = ""
                        Borrar = True
                    End If


                    ' This must come after the generic write above, which stored the raw
                    ' "description~account" text. Here the same field is overwritten with the
                    ' description alone, and the account part goes into field 14.
                    If Tipos(1).ToUpper() = "TITULO" Then
                        .Fields(Tipos(1)) = Descripcion.Trim()
                        .KField(14) = cta.Trim()
                    End If
                    ' The record is saved before the filter is replaced below, because refiltering
                    ' moves the cursor off this record.
                    .Update()
                    ' Unlike the CONTADO and TITULO checks, this comparison is case sensitive.
                    ' Every level-0 account whose code starts with the edited one inherits
                    ' ANALITICA = 1. For example, 430 reaches 4300001 and 4309999.
                    If Tipos(1) = "ANALITICA" And Tipos(2) = "1" Then
                        .Filter("CUENTA like " & Tipos(0).Trim & "* AND NIVEL = 0")
                        .MoveFirst()
                        While Not .Eof
                            ' Rows that already hold 1 are skipped, so only the rows that differ
                            ' are edited and saved.
                            If CInt(Val(.Fields("ANALITICA"))) <> 1 Then
                                .Edit()
                                .Fields("ANALITICA") = "1"
                                .Update()
                            End If
                            .MoveNext()
                        End While
                    End If

                    ' Every DATOS row for the account has its field 3 emptied, not just the first.
                    If Borrar Then
                        df1.Filter("cuenta =" & Tipos(0))
                        df1.MoveFirst()
                        If df1.RecordCount <> 0 Then
                            While Not df1.Eof
                                df1.Edit()
                                df1.KField(3) = ""
                                df1.Update()
                                df1.MoveNext()
                            End While
                        End If
                    End If


                End If
            End With

            Return "OK"

        Catch ex As Exception
            ' Changes saved before the failure stay in place. Only the status reports the error.
            Return "ERROR"

        Finally
            DF.CloseDB()
            df1.CloseDB()
        End Try


    End Function

    ''' <summary>
    ''' "0" returns the income concepts, "1" returns the expense concepts, and any other value,
    ''' including an empty string, returns the retention keys from
    ''' GetClavesRetencionesAcumulados(False).
    ''' </summary>
    Public Function LeeConceptosNaturaleza(ByVal ElTipo As String) As String
        Dim CtaNat As String = ""

        If ElTipo = "0" Then
            CtaNat = GetConceptoIngreso()
        ElseIf ElTipo = "1" Then
            CtaNat = GetConceptoGasto()
        Else
            CtaNat = GetClavesRetencionesAcumulados(False)
        End If

        Return CtaNat
    End Function

    ''' <summary>
    ''' Sums the amount in field 6 of every EXTRA record per channel (field 14) and lists each
    ''' channel whose rounded total is not zero, one "channel&lt;TAB&gt;total" line each. Returns
    ''' "OK" when every channel nets to zero and "ERROR" on any exception. ElTipo plays no part.
    ''' </summary>
    Public Function BuscaDescuadrePorCanal(ByVal ElTipo As String, ByVal Datosdir As String, EmpresaCn As String) As String


        Dim exist As Boolean
        Dim Totales As Double
        Dim Descuadre As String = ""
        Dim Linea As New StringBuilder
        Dim DF2 As New NSFile("", "", False)
        Dim EmpresaConta As String = EmpresaCn
        Dim CodOld As String

        Try

            MainMenu.SharedSubs.OpenTable(DF2, Datosdir + EmpresaConta, "EXTRA", Datosdir)
            With DF2
                ' The empty filter covers the whole table. The control break on field 14 only
                ' groups correctly because sorting by Canal brings equal values of that field
                ' together.
                .Filter("")
                .Sort("Canal")
                .MoveFirst()
                CodOld = .KField(14)
                While Not .Eof
                    If CodOld <> .KField(14) Then
                        ' Rounding to two decimals before the test keeps floating-point residue
                        ' from being reported. For example, 100.10 - 50.05 - 50.05 rounds to 0, so
                        ' the channel is not listed.
                        Totales = RoundD(Totales, 2)
                        If Totales <> 0 Then
                            exist = True
                            ' A channel totalling 1234.5 is written as its code, a tab, the total
                            ' formatted with "###,###,##0.00" and a line break.
                            Linea.Append(CodOld + vbTab + NSFormat(Totales, "###,###,##0.00") + vbCrLf)
                            Totales = 0
                        End If
                        CodOld = .KField(14)
                    End If
                    ' Field 6 is converted implicitly to Double as it is added.
                    Totales = Totales + .KField(6)
                    .MoveNext()
                End While
                ' The last channel never triggers a change of code inside the loop, so it is
                ' flushed here.
                Totales = RoundD(Totales, 2)
                If Totales <> 0 Then
                    exist = True
                    Linea.Append(CodOld + vbTab + NSFormat(Totales, "###,###,##0.00") + vbCrLf)
                    Totales = 0
                End If
                If exist = True Then
                    Return Linea.ToString
                Else
                    Return "OK"
                End If
            End With

        Catch ex As Exception
            Return "ERROR"

        Finally
            DF2.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Consumes the report built by BuscarDescuadresM: one line per CRLF, fields split by tabs, and
    ''' only rows starting with "X" (missing VAT entry) are acted on. For each such row, it reads
    ''' that entry's EXTRA lines, classifies each account with CheckAccountType, and accumulates
    ''' base, quota and total. It then derives a rate, finds the first tax type 1–299 whose rate
    ''' matches, and adds one IVA01 record.
    ''' </summary>
    Public Function CrearIvaInexistente(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String, ByVal Configdir As String) As String

        Dim campos() As String = Split(ElTipo, vbCrLf)
        Dim Campos1() As String
        Dim i, j As Integer
        Dim DF As New NSFile("", "", False)
        Dim DFIVA As New NSFile("", "", False)
        Dim EmpresaConta As String = EmpresaCn
        Dim Fecha As String = ""
        Dim Concepto As String = ""
        Dim FechaOp As String = ""
        Dim Cuenta As String = ""
        Dim Nif21 As String = ""
        Dim Contrap As String = ""
        Dim Total As Double
        Dim Base As Double
        Dim Cuota As Double
        Dim Cuota2 As Double
        Dim Indice As Double
        Dim Nif As Boolean
        Dim Factura As String = "00"
        Dim rs As String
        Dim TotDiario As Double
        Dim TipoIII As String = ""
        Dim DatosIva As TipoIva
        ' Slots 1 to 6 are filled below. Slot 0 stays Nothing, so CheckAccountType finds no
        ' prefixes there and its results run from 0 to 5 for IVA1 to IVA6.
        Dim Totales() As String = New String(6) {}
        ' A value of "1" selects the letters T and C below; anything else selects S and R.
        Dim Tipo As String = GET_TOTAL("IVA", Datosdir + EmpresaConta)
        Dim CuantosTipos As Integer = 0
        Dim TipoLibro As Integer = -1

        Try

            MainMenu.SharedSubs.OpenTable(DF, Datosdir + EmpresaConta, "EXTRA", Datosdir)
            MainMenu.SharedSubs.OpenTable(DFIVA, Datosdir + EmpresaConta, "IVA01", Datosdir)

            'pasamos todos los tipos de iva a un array
            For i = 1 To 6
                Totales(i) = GetTotal("IVA" & CStr(i), Datosdir, EmpresaCn).Trim
            Next
            '******************************************


            For i = 0 To campos.Count() - 1

                ' A trailing CRLF yields an empty last line, which splits into one empty field and
                ' is skipped by the "X" test.
                Campos1 = Split(campos(i), vbTab)

                If Campos1(0).ToUpper = "X" Then

                    Fecha = Campos1(1)
                    Concepto = Campos1(2)

                    With DF

                        ' Column 1 of the report row is the entry date and column 2 the entry
                        ' number, matching the layout of the "X" rows that BuscarDescuadresM
                        ' writes.
                        .Filter("fecha =" & Fecha & " and asiento =" & Concepto)
                        .MoveFirst()

                        ' Accumulators are reset per entry so each IVA01 record is built only from
                        ' its own lines. CuantosTipos is not reset and carries over.
                        Total = 0
                        Base = 0
                        Cuota = 0
                        Cuota2 = 0
                        Factura = "00"
                        Nif21 = ""
                        Nif = False
                        Contrap = ""
                        FechaOp = ""
                        TipoLibro = -1

                        While Not .Eof

                            ' This re-checks date and entry number, ending the scan at the first
                            ' line that belongs elsewhere.
                            If .KField(1) <> CDate(Fecha) Or .KField(3) <> Concepto Then
                                Exit While

                            End If

                            Cuenta = .KField(2)
                            Indice = .KField(6)


                            CuantosTipos = CheckAccountType(Cuenta, Totales)

                            Select Case CuantosTipos

                                ' Results 0 and 3 come from accounts under the IVA1 and IVA4
                                ' prefixes. FechaOp receives the account code, which is later
                                ' stored in field 9.
                                Case 0, 3 'Es una cuenta de IVA soportado. Soportado Reg Gen o Soportado Inv

                                    Base = Base + Indice
                                    TipoLibro = CuantosTipos
                                    FechaOp = .KField(2).Trim

                                    ' Takes the first run of digits in the line's description, so
                                    ' "Fra 123/45" gives "123". Nif stays True for later lines of
                                    ' the same entry, so a later description starting with a
                                    ' non-digit stops at once and keeps the earlier number.
                                    For j = 1 To Len(.KField(4).Trim)

                                        Select Case Asc(Mid(.KField(4).Trim, j, 1))

                                            Case 48 To 57 'Extrae el numero del codigo de cuenta si existe
                                                Nif21 = Nif21 & Mid(.KField(4).Trim, j, 1)
                                                Nif = True

                                            Case Else
                                                If Nif = True Then
                                                    GoTo salir
                                                End If

                                        End Select

                                    Next
salir:
                                    ' With no digits found, the last word of the description is
                                    ' used instead. For example, "Compra material oficina" gives
                                    ' "oficina".
                                    If Nif21 = "" Then 'Como no hay número buscamos el nombre del Proveedor
                                        Nif21 = .KField(4).Trim
                                        If InStr(Nif21, " ") > 0 Then Nif21 = Mid(Nif21, InStrRev(Nif21, " ") + 1)
                                    End If


                                Case 1, 4 ' Es una cuenta de IVA Repercutido

                                    Contrap = .KField(2).Trim
                                    TipoLibro = CuantosTipos
                                    ' The quota adds debe lines (flag "1") and subtracts haber
                                    ' lines (flag "2"). Any other flag leaves it unchanged.
                                    If .KField(5).Trim = "1" Then Cuota = Cuota + Indice
                                    If .KField(5) = "2" Then Cuota = Cuota + Indice * -1

                                Case 2, 5 'Es la cuenta contrapartida

                                    Total = Total + Indice

                            End Select

                            .MoveNext()

                        End While

                        ' When no line fell into classes 0, 1, 3 or 4, the book type is taken from
                        ' the class of the last line read.
                        If TipoLibro = -1 Then TipoLibro = CuantosTipos

                        ' Classes 0–2 (IVA1–IVA3 prefixes) select T or S. Everything else,
                        ' including -1 and 6, selects C or R.
                        Select Case TipoLibro

                            Case 0, 1, 2

                                If Tipo = "1" Then
                                    TipoIII = "T" 'De Tipo de Iva General, R.E y T.A
                                Else
                                    TipoIII = "S" 'De Tipo de IGIC
                                End If

                            Case Else

                                If Tipo = "1" Then
                                    TipoIII = "C" 'De Tipo de Iva Canarias
                                Else
                                    TipoIII = "R" 'De Rentencion
                                End If



                        End Select

                        rs = MainMenu.SharedSubs.GetOrden(EmpresaConta, TipoIII, Datosdir)


                        DFIVA.AddNew()
                        DFIVA.KField(1) = Contrap
                        DFIVA.KField(2) = GetTitulo(Contrap, Datosdir, EmpresaConta)
                        DFIVA.KField(3) = GetNif(Contrap, Datosdir, EmpresaConta)

                        ' For book types above 2, base and total are negated before the rate and
                        ' daily total are derived.
                        If TipoLibro > 2 Then

                            Base = -Base
                            Total = -Total
                        End If

                        If Total <> 0 Then

                            ' This is the percentage Base/Total rounded to two decimals. CInt
                            ' rounds halves to even: for Base 20.87 and Total 100, 2087 + 0.5 =
                            ' 2087.5 becomes 2088, giving 20.88, which the next line snaps to 21.
                            ' With a zero total the rate stays 0.
                            Cuota2 = CInt(Base / Total * 10000 + 0.5) / 100
                            ' Rates falling inside each band are snapped to the listed whole
                            ' value. The bands do not overlap, so at most one applies.
                            If Cuota2 >= 20.5 And Cuota2 <= 21.5 Then Cuota2 = 21
                            If Cuota2 >= 9.5 And Cuota2 <= 10.5 Then Cuota2 = 10
                            If Cuota2 >= 3.5 And Cuota2 <= 4.5 Then Cuota2 = 4
                            If Cuota2 >= 6.4 And Cuota2 <= 7.6 Then Cuota2 = 7
                            If Cuota2 >= 12.4 And Cuota2 <= 13.6 Then Cuota2 = 13
                            If Cuota2 >= 2.4 And Cuota2 <= 3.4 Then Cuota2 = 3

                        End If

                        TotDiario = Base + Total

                        ' The first tax type whose Iva plus Recargo equals the rate exactly wins.
                        ' Factura is zero-padded to two digits ("07"), or stays "00" when nothing
                        ' matches. Str(j) passes the number with a leading space, such as " 7".
                        For j = 1 To 299

                            DatosIva = NoStrict.GetTipoIva(Str(j), Configdir, EmpresaConta, Datosdir)

                            If CDbl(DatosIva.Iva) + CDbl(DatosIva.Recargo) = Cuota2 Then

                                Factura = Format(j, "00")

                                Exit For

                            End If

                        Next

                        DFIVA.KField(5) = Nif21
                        ' Str gives non-negative amounts a leading space, as in " 100".
                        DFIVA.KField(6) = Str(Total)
                        DFIVA.KField(7) = Factura
                        DFIVA.KField(8) = Concepto
                        DFIVA.KField(9) = FechaOp 'Cuenta
                        DFIVA.KField(10) = TipoIII
                        DFIVA.KField(11) = Fecha
                        DFIVA.KField(12) = rs
                        DFIVA.KField(13) = Str(Cuota2)
                        DFIVA.KField(14) = "0"                'Estado del Documento
                        DFIVA.KField(15) = Str(TotDiario)
                        DFIVA.KField(16) = "00"               'Unidad de Tramitación
                        DFIVA.KField(17) = Str(Base)          'Base Imponible
                        DFIVA.KField(18) = "0"                '0-Nacional, 1-Unión, 2-Exportación
                        DFIVA.KField(19) = ""
                        DFIVA.KField(21) = Fecha
                        DFIVA.KField(34) = Nif21
                        ' Each "X" row is saved as its own record. If a later row fails, the
                        ' records already added remain and the result is "ERROR".
                        DFIVA.Update()

                    End With

                End If


            Next

            Return "OK"

        Catch ex As Exception
            Return "ERROR"

        Finally
            DF.CloseDB()
            DFIVA.CloseDB()

        End Try


    End Function

    ''' <summary>
    ''' ElTipo is "from#workflow#x#y#treasury#z", and all six parts are read. The function walks
    ''' EXTRA grouped by entry and reports unbalanced entries, VAT-book mismatches found by the
    ''' ComprobarIva functions, non-numeric accounts, and journal A/B/C lines dated off the period
    ''' bounds. The result is tab-separated lines, or "OK" when there is nothing to report. Its "X"
    ''' rows are the input CrearIvaInexistente expects.
    ''' </summary>
    Public Function BuscarDescuadresM(ByVal ElTipo As String, ByVal Datosdir As String, EmpresaCn As String) As String

        Dim Tipos() As String = Split(ElTipo, "#")
        Dim Desde As String = Tipos(0)
        Dim AsientoDescuadrado As Boolean
        Dim ComprobaciónWorkflow As Boolean = False
        Dim ProveedoresClientes As Boolean = False
        Dim Concepto As String
        Dim TotalDebe, TotalHaber As Double
        Dim DFecha As String
        Dim Linea As New StringBuilder
        Dim EmpresaConta As String = EmpresaCn

        Dim Pasivo As Boolean, Activo As Boolean
        Dim CtaIVA(6) As String
        Dim Base As Double
        Dim DF As New NSFile("", "", False)
        Dim DF0 As New NSFile("", "", False)
        Dim DF1 As New NSFile("", "", False)
        Dim Treasury As Boolean = False
        Dim BB As Integer

        Dim CuotaFecha As String
        Dim CuotaFechaHasta As String

        Dim Orden As New System.Text.StringBuilder

        Try


            For i = 1 To 6
                CtaIVA(i) = GetTotal("IVA" & CStr(i), Datosdir, EmpresaCn).Trim
            Next


            ' Activo and Pasivo are only set when the workflow flag is on, so without it no
            ' VAT-book check runs.
            If Tipos(1) = "1" Then ComprobaciónWorkflow = True
            If Tipos(2) = "1" Then ProveedoresClientes = True

            If Tipos(4) = "1" Then Treasury = True

            If Tipos(3) = "1" Then

            End If

            If Tipos(5) = "1" Then

            End If

            ' Builds the seek key from the formatted date followed by six zeros. The seek lands on
            ' the first record at or after it.
            Desde = CFECHA(Desde) & "000000"

            MainMenu.SharedSubs.OpenTable(DF, Datosdir + EmpresaConta, "EXTRA", Datosdir)
            ' The checks are given DF0 and DF1 rather than DF, so the main walk's cursor is never
            ' passed to them.
            MainMenu.SharedSubs.OpenTable(DF0, Datosdir + EmpresaConta, "EXTRA", Datosdir)
            MainMenu.SharedSubs.OpenTable(DF1, Datosdir + EmpresaConta, "IVA01", Datosdir)

            TotalDebe = 0
            TotalHaber = 0
            BB = 2 'Pasa en cueste de que si en la comprobacion BB sigue siendo 2 no se ha encontrado ninguna cuenta de iva

            CuotaFecha = MainMenu.SharedSubs.FechaInicio(Datosdir, EmpresaConta)
            CuotaFechaHasta = FechaFin(Datosdir, EmpresaConta)

            With DF
                ' In treasury mode the whole table is read in entry order and grouped by entry
                ' number alone. Otherwise grouping is by entry number and date, starting at Desde.
                If Treasury = True Then
                    .Sort("asiento")
                    .MoveFirst()

                Else
                    ' Entries are checked from the first date given on.
                    .SeekKey(Desde, NSFile.SeekEnum.adSeekAfterEQ)
                End If

                Concepto = .KField(3).Trim
                DFecha = .KField(1).Trim

                While Not .Eof

                    ' This flag marks a change of entry, not an imbalance: it triggers the checks
                    ' on the entry just finished.
                    AsientoDescuadrado = False
                    If Treasury = True Then

                        If .KField(3) <> Concepto Then
                            AsientoDescuadrado = True
                        End If
                    Else
                        If .KField(3) <> Concepto Or .KField(1) <> DFecha Then
                            AsientoDescuadrado = True
                        End If

                    End If


                    If AsientoDescuadrado = True Then
                        ' The sum is zero only when debe and haber amounts carry opposite signs
                        ' and cancel. For example, 121 and -121 give 0, while 121 and -120 report
                        ' 1.
                        If RoundD(TotalHaber + TotalDebe, 2) <> 0 Then
                            Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + CStr(RoundD(TotalHaber + TotalDebe, 2)) + vbTab + "Asiento descuadrado" & vbCrLf)
                            TotalHaber = 0
                            TotalDebe = 0

                        End If
                        ' Base here still holds the amount of the finished entry's last line. If
                        ' both prefixes were seen, only the combined check runs.
                        If Activo = True And Pasivo = True Then
                            BB = ComprobarIvaSP(CtaIVA, DFecha, Concepto, DF0, DF1, Base)
                        Else
                            If Activo = True Then BB = ComprobarIvaS(CtaIVA, DFecha, Concepto, Treasury, DF0, DF1)
                            If Pasivo = True Then BB = ComprobarIvaR(CtaIVA, DFecha, Concepto, Treasury, DF0, DF1)
                        End If

                        ' Code 2, the reset value, and any unlisted code add no line.
                        Select Case BB

                            Case 1
                                Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Comprobar Del Libro de IVA/IGIC" & vbCrLf)

                            Case 3
                                Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Sop Cuotas corresponden pero Base y Total no" & vbCrLf)

                            Case 4
                                Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Rep Cuotas corresponden pero Base y Total no" & vbCrLf)

                            Case 6
                                Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "(Sujeto Pasivo) Los Importes No coinciden" & vbCrLf)

                            Case 0
                                ' Only this case starts with "X", which is the marker
                                ' CrearIvaInexistente filters on.
                                Linea.Append("X" + vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Apunte IVA/IGIC inexistente" & vbCrLf)

                        End Select

                        Concepto = .KField(3)
                        DFecha = .KField(1)
                        TotalHaber = 0
                        TotalDebe = 0
                        Activo = False
                        Pasivo = False
                        BB = 2

                    End If

                    ' A flag of "2" counts the amount as haber and anything else as debe. Both are
                    ' added as stored.
                    Base = .KField(6)
                    If .KField(5) = "2" Then

                        TotalHaber = TotalHaber + Base

                    Else

                        TotalDebe = TotalDebe + Base

                    End If

                    If ComprobaciónWorkflow = True Then
                        ' Left with the prefix's own length tests "starts with". An empty IVA1 or
                        ' IVA4 setting has length 0 and would match every account.
                        If Left(.KField(2), Len(CtaIVA(1))) = CtaIVA(1) Then
                            Activo = True
                        End If
                        If Left(.KField(2), Len(CtaIVA(4))) = CtaIVA(4) Then
                            Pasivo = True
                        End If

                    End If

                    If Not IsNumeric(.KField(2)) Then

                        Linea.Append(.KField(2) + vbTab + .KField(1) + vbTab + Concepto + vbTab + .KField(4) + vbTab & Base & vbTab & "Cuenta Contable no numérica" & vbCrLf)

                    End If

                    ' Non-numeric values mark journals A, B and C. A lines must fall on the start
                    ' date and B and C lines on the end date. These warnings go to Orden and are
                    ' appended after all other lines.
                    If Not IsNumeric(.KField(8)) Then
                        If .KField(8) = "A" And CDate(.KField(1)) <> CDate(CuotaFecha) Then

                            Orden.Append(.KField(1) + vbTab + .KField(2) + vbTab + Concepto + vbTab + .KField(4) + vbTab & Base & vbTab & "Apunte en diario 'A' con fecha diferente a " + CuotaFecha + ". Revise que es correcto" & vbCrLf)

                        End If
                        If .KField(8) = "B" And CDate(.KField(1)) <> CDate(CuotaFechaHasta) Then

                            Orden.Append(.KField(1) + vbTab + .KField(2) + vbTab + Concepto + vbTab + .KField(4) + vbTab & Base & vbTab & "Apunte en diario 'B' con fecha diferente a " + CuotaFechaHasta + ". Revise que es correcto" & vbCrLf)

                        End If
                        If .KField(8) = "C" And CDate(.KField(1)) <> CDate(CuotaFechaHasta) Then

                            Orden.Append(.KField(1) + vbTab + .KField(2) + vbTab + Concepto + vbTab + .KField(4) + vbTab & Base & vbTab & "Apunte en diario 'C' con fecha diferente a " + CuotaFechaHasta + ". Revise que es correcto" & vbCrLf)

                        End If

                    End If

                    .MoveNext()

                End While

                ' The last entry never sees a change of entry, so its balance and VAT checks are
                ' repeated after the loop.
                If RoundD(TotalHaber + TotalDebe, 2) <> 0 Then
                    Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + CStr(RoundD(TotalHaber + TotalDebe, 2)) + vbTab + "Asiento descuadrado" & vbCrLf)


                End If


                'Comprobación de último asiento en IVA. Es el que no ha salido aún

                If Activo = True And Pasivo = True Then
                    BB = ComprobarIvaSP(CtaIVA, DFecha, Concepto, DF0, DF1, Base)
                Else
                    If Activo = True Then BB = ComprobarIvaS(CtaIVA, DFecha, Concepto, Treasury, DF0, DF1)
                    If Pasivo = True Then BB = ComprobarIvaR(CtaIVA, DFecha, Concepto, Treasury, DF0, DF1)
                End If

                Select Case BB

                    Case 1
                        Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Comprobar Del Libro de IVA/IGIC" & vbCrLf)

                    Case 3
                        Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Sop Cuotas corresponden pero Base y Total no" & vbCrLf)

                    Case 4
                        Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Rep Cuotas corresponden pero Base y Total no" & vbCrLf)

                    Case 6
                        Linea.Append(vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "(Sujeto Pasivo) Los Importes No coinciden" & vbCrLf)

                    Case 0
                        Linea.Append("X" + vbTab + DFecha + vbTab + Concepto + vbTab + vbTab + "0,00" & vbTab & "Apunte IVA/IGIC inexistente" & vbCrLf)

                End Select

            End With

            Linea.Append(Orden.ToString)
            ' An empty report means nothing was found, and the caller receives "OK".
            If Linea.ToString <> "" Then Return Linea.ToString Else Return "OK"

        Catch ex As Exception
            Return "ERROR"

        Finally
            DF.CloseDB()
            DF0.CloseDB()
            DF1.CloseDB()

        End Try

    End Function

    ''' <summary>
    ''' Each slot holds a comma-separated list of account prefixes. The first slot j with a prefix
    ''' that starts Cuentax gives j - 1, so a match in slot 2 returns 1. If nothing matches, a
    ''' shared first character with slot 6 gives 6, and otherwise the result is -1. The array must
    ''' have an index 6.
    ''' </summary>
    Public Function CheckAccountType(ByVal Cuentax As String, ByVal CtaIVA() As String) As Integer

        Dim CheckCI As Integer = -1
        Dim Pendiente() As String

        For j = 0 To CtaIVA.Count() - 1
            Pendiente = Split(CtaIVA(j), ",")
            For i = 0 To Pendiente.Count() - 1
                If Pendiente(i) <> "" Then
                    If Left(Cuentax, Len(Pendiente(i).Trim)) = Pendiente(i).Trim Then
                        CheckCI = j - 1
                        ' Pushing j to the last index ends the outer loop once Exit For leaves the
                        ' inner one, so the earliest matching slot wins.
                        j = CtaIVA.Count() - 1

                        Exit For
                    End If
                End If
            Next
        Next

        If CheckCI = -1 Then
            If Left(Cuentax, 1) = Left(CtaIVA(6), 1) Then
                CheckCI = 6
            End If
        End If

        Return CheckCI

    End Function



End Module
