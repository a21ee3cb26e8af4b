' Reconciles the EXTRA ledger table against the IVA01 VAT book, and for one report also against
' the PLANC chart of accounts. Each public function returns tab-separated discrepancy lines, "OK"
' when there are none, or "ERROR" when any exception occurs. ComprobarIvaCero and
' InformeDescuadresXIngresosGastos walk the ledger entry by entry and classify accounts by prefix
' lists read from the IVA1 to IVA6 totals. They then pass each qualifying entry to a comparer that
' sums amounts for the same date and entry number. InformeDescuadresXCuentasProv works per client
' or supplier account, pairs ledger lines with VAT records and marks matched VAT rows with "X" in
' field 19 through MarcarIva, so that the leftovers can be listed. The helpers refilter and move
' the table handles they receive, and each public function closes its own handles in Finally.
Imports AlriRia.MainMenu
Imports NSFileControl4

Partial Module LgVarios
    Public Function ComprobarIvaCero(ElTipo As String, Datosdir As String, EmpresaCn As String) As String
        Dim Res As New Text.StringBuilder
        Dim Asiento As String = ""
        ' Slots 1 to 6 hold the IVA1 to IVA6 settings, each a comma-separated list of account
        ' prefixes; slot 0 is never filled.
        Dim IvasExentos(6) As String
        Dim IVA As New NSFile("", "", False)
        Dim NsfExtra As New NSFile("", "", False)
        Dim NsfExtra2 As New NSFile("", "", False)
        Dim NSFDiarioFact As New NSFile("", "", False)
        Dim i As Integer
        Dim Cuenta1 As String = ""
        Dim Empresa As String = EmpresaCn
        Dim CI() As String = {}
        Dim Enc As Boolean = False
        ' Passed to ComprobarApuntesCero, where the value "1" changes the letter that starts each
        ' result line.
        Dim Esiva As String = Main1.GET_TOTAL("IVA", Datosdir & Empresa)
        Dim ESNI As String = ""
        Try
            For i = 1 To 6 : IvasExentos(i) = Main1.GetTotal("IVA" & i, Datosdir, EmpresaCn).Trim : Next


            ' Three handles are opened on EXTRA: NSFDiarioFact drives the loop, NsfExtra is
            ' refiltered per entry for classification, and NsfExtra2 is refiltered inside
            ' ComprobarApuntesCero, so neither refilter disturbs the driving cursor.
            SharedSubs.OpenTable(NSFDiarioFact, Datosdir & Empresa, "EXTRA", Datosdir)
            SharedSubs.OpenTable(IVA, Datosdir & Empresa, "IVA01", Datosdir)
            SharedSubs.OpenTable(NsfExtra, Datosdir & Empresa, "EXTRA", Datosdir)
            SharedSubs.OpenTable(NsfExtra2, Datosdir & Empresa, "EXTRA", Datosdir)

            With NSFDiarioFact
                Do While Not .Eof
                    ' Field 3 is the entry number. Each run of consecutive rows with the same
                    ' number is handled once, because Asiento is set on every path; if the number
                    ' reappears after another entry, it is handled again.
                    If Asiento <> NSFDiarioFact.KField(3) Then
                        NsfExtra.Filter("asiento =" & NSFDiarioFact.KField(3), , , "", "")
                        NsfExtra.MoveFirst()
                        Dim Debe As Boolean = False
                        Cuenta1 = ""
                        ESNI = ""
                        'Como debe hay dos preguntar por cual !!!!!
                        If NsfExtra.RecordCount = 2 Then
                            ' Only entries with exactly two lines are classified; entries of any
                            ' other size are just recorded as seen in the Else branch.
                            Do While Not NsfExtra.Eof


                                ' Each line is tried against list 2, then 3, then 5, then 6,
                                ' stopping at the first list that matches. Lists 2 and 3 set Debe
                                ' True, lists 5 and 6 set it False. Lists 2 and 5 supply Cuenta1
                                ' (the full account), lists 3 and 6 supply ESNI (the matched
                                ' prefix). List 6 is scanned to the end, so its last matching
                                ' prefix wins.
                                Enc = False
                                CI = Split(IvasExentos(2), ",")
                                For i = 0 To CI.Count - 1
                                    If Trim(CI(i)) <> "" Then
                                        ' A prefix test on the first Len(prefix) characters:
                                        ' prefix "12" matches account "1234" but not "1324". Blank
                                        ' list items are skipped.
                                        If Left(NsfExtra.KField(2), Len(CI(i).Trim)) = CI(i).Trim Then
                                            Debe = True
                                            Cuenta1 = NsfExtra.KField(2)
                                            'Actualiza la cuenta1 
                                            Enc = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If Not Enc Then
                                    CI = Split(IvasExentos(3), ",")
                                    For i = 0 To CI.Count - 1
                                        If Trim(CI(i).Trim) <> "" Then
                                            If Left(NsfExtra.KField(2), Len(CI(i).Trim)) = CI(i).Trim Then
                                                Debe = True
                                                Enc = True
                                                ESNI = CI(i)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                If Not Enc Then
                                    CI = Split(IvasExentos(5), ",")
                                    For i = 0 To CI.Count - 1
                                        If Trim(CI(i)) <> "" Then
                                            If Left(NsfExtra.KField(2), Len(CI(i).Trim)) = CI(i).Trim Then
                                                Debe = False
                                                Enc = True
                                                Cuenta1 = NsfExtra.KField(2)
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                If Not Enc Then
                                    CI = Split(IvasExentos(6), ",")
                                    For i = 0 To CI.Count - 1
                                        If Trim(CI(i)) <> "" Then
                                            If Left(NsfExtra.KField(2), Len(CI(i).Trim)) = CI(i).Trim Then
                                                Debe = False
                                                ESNI = CI(i)
                                            End If
                                        End If
                                    Next
                                End If
                                ' Both sides of the OrElse reduce to Cuenta1 being non-blank, so
                                ' the scan stops once the entry has supplied both an account and a
                                ' prefix. Debe keeps the value set by the most recently matched
                                ' line.
                                If (Debe And Trim(Cuenta1) <> "" OrElse Not Debe And Trim(Cuenta1) <> "") AndAlso Trim(ESNI) <> "" Then Exit Do
                                NsfExtra.MoveNext()
                            Loop
                            ' Negate in the call is the inverse of Debe. Entries whose field 8
                            ' sorts at or after "A" are not compared, but they are still recorded
                            ' as seen.
                            If Trim(Cuenta1) <> "" Then
                                If Debe Then
                                    If NSFDiarioFact.KField(8) < "A" Then Res.Append(ComprobarApuntesCero(IVA, NSFDiarioFact.KField(1), NSFDiarioFact.KField(3), ESNI, False, Cuenta1, NsfExtra2, Esiva))
                                    Asiento = NSFDiarioFact.KField(3)
                                Else
                                    If NSFDiarioFact.KField(8) < "A" Then Res.Append(ComprobarApuntesCero(IVA, NSFDiarioFact.KField(1), NSFDiarioFact.KField(3), ESNI, True, Cuenta1, NsfExtra2, Esiva))
                                    Asiento = NSFDiarioFact.KField(3)
                                End If

                            End If
                            Asiento = NSFDiarioFact.KField(3)
                        Else
                            Asiento = NSFDiarioFact.KField(3)
                        End If
                    End If
                    .MoveNext()
                Loop

            End With
            If Trim(Res.ToString) <> "" Then
                Return Res.ToString

            End If
            Return "OK"

        Catch ex As Exception
            ' Any failure discards partial results; Finally still closes all four handles.
            Return "ERROR"

        Finally
            NSFDiarioFact.CloseDB()
            NsfExtra.CloseDB()
            NsfExtra2.CloseDB()
            IVA.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Reports only entries whose VAT total rounds to zero while the ledger total for the prefix
    ''' does not. Example: ledger 120.004 against VAT 0 rounds to 120.00 ≠ 0, so a line starting
    ''' with "S" is returned. When Esiva is "1", R becomes C and S becomes T. Any exception is
    ''' passed on to the caller.
    ''' </summary>
    Public Function ComprobarApuntesCero(IVA As NSFile, Fecha As String, Asiento As String, cuenta As String, Negate As Boolean, Cuenta1 As String, Nsfdd As NSFile, Esiva As String) As String
        Try
            Dim Apunt As String = ""
            Dim ImporteIva As Double
            Dim ImportePlanC As Double
            Dim ViasPago As String = "FGKL"
            ' Adds field 6 of the ledger lines of this date and entry whose account starts with
            ' the prefix. With an empty prefix the pattern is "*", and every line of the entry is
            ' added.
            Nsfdd.Filter("fecha =" & Fecha & " and asiento =" & Asiento)
            Nsfdd.MoveFirst()
            Do While Not Nsfdd.Eof
                If Nsfdd.KField(2) Like cuenta & "*" Then
                    ImportePlanC += Nsfdd.KField(6)
                End If
                Nsfdd.MoveNext()
            Loop
            ' The VAT side is the sum of field 6 over the VAT records for the same date and entry.
            IVA.Filter("fecha contable=" & Fecha & " AND ASIENTO (DOC) CONTABLE =" & Asiento)
            IVA.MoveFirst()
            Do While Not IVA.Eof
                ImporteIva += IVA.KField(6)
                IVA.MoveNext()
            Loop
            ' With Negate, the ledger sum changes sign when there is no VAT record, or when the
            ' first VAT record's field 10, upper-cased, is not among F, G, K and L. InStr returns
            ' the start position for an empty code, so an empty code leaves the sign unchanged.
            ' Example: Negate True, no VAT record and ledger 50 give -50 against VAT 0, so an "R"
            ' line is returned.
            If Negate Then
                If IVA.RecordCount = 0 Then
                    ImportePlanC = -ImportePlanC
                Else
                    IVA.MoveFirst()
                    If InStr(1, ViasPago, UCase(IVA.KField(10))) = 0 Then ImportePlanC = -ImportePlanC
                End If
                Apunt = "R"
            Else
                Apunt = "S"
            End If
            ' The second test cannot undo the first, since "C" never equals "S".
            If Esiva = "1" Then
                If Apunt = "R" Then Apunt = "C"
                If Apunt = "S" Then Apunt = "T"
            End If
            If Main1.RoundD(ImporteIva, 2) <> 0 Then
                Return ""
            Else
                If Main1.RoundD(ImportePlanC, 2) <> Main1.RoundD(ImporteIva, 2) Then
                    Return Apunt & vbTab & Cuenta1 & vbTab & Fecha & vbTab & Asiento & vbTab & ImportePlanC & vbTab & ImporteIva & vbCrLf
                Else
                    Return ""
                End If
            End If

        Catch ex As Exception
            Throw

        End Try


    End Function
    Public Function InformeDescuadresXIngresosGastos(ElTipo As String, Datosdir As String, EmpresaCn As String) As String
        Dim Res As New Text.StringBuilder
        Dim Asiento As String = ""
        ' Slots 1 to 6 hold the IVA1 to IVA6 prefix settings; slot 0 is never filled.
        Dim IvasExentos(6) As String
        Dim IVA As New NSFile("", "", False)
        Dim NsfExtra As New NSFile("", "", False)
        Dim NsfExtra2 As New NSFile("", "", False)
        Dim NSFDiarioFact As New NSFile("", "", False)
        Dim NRec As Long
        Dim i As Integer
        Dim Loop1 As Long
        Dim EsIvaA As String = ""
        Dim Empresa As String = EmpresaCn
        Try
            For i = 1 To 6 : IvasExentos(i) = Main1.GetTotal("IVA" & i, Datosdir, EmpresaCn).Trim : Next


            SharedSubs.OpenTable(NsfExtra, Datosdir & Empresa, "EXTRA", Datosdir)
            SharedSubs.OpenTable(IVA, Datosdir & Empresa, "IVA01", Datosdir)

            SharedSubs.OpenTable(NsfExtra2, Datosdir & Empresa, "EXTRA", Datosdir)
            ' A second handle on IVA01, passed to ComprobarGI as NsfI for per-entry filtering.
            SharedSubs.OpenTable(NSFDiarioFact, Datosdir & Empresa, "IVA01", Datosdir)
            ' Clears field 19 on every VAT row before the pass; Update writes each change back to
            ' the table.
            With IVA
                Do While Not .Eof
                    .Edit()
                    .KField(19) = ""
                    .Update()
                    .MoveNext()
                Loop
            End With
            NsfExtra.MoveFirst()
            NRec = NsfExtra.RecordCount
            Loop1 = 1
            With NsfExtra
                Do While Not .Eof
                    ' Only the first row of each run of equal entry numbers is classified, because
                    ' Asiento is set at the end whatever the outcome. An account starting with
                    ' IVA1 is checked against the IVA3 list without negation. Otherwise, one
                    ' starting with IVA4 is checked against the IVA6 list with Negate True. An
                    ' empty IVA1 or IVA4 disables its branch.
                    If Asiento <> NsfExtra.KField(3) Then
                        If IvasExentos(1) <> "" AndAlso Left(NsfExtra.KField(2), Len(IvasExentos(1))) = IvasExentos(1) Then
                            ' Rows whose field 8 sorts at or after "A" are skipped.
                            If NsfExtra.KField(8) < "A" Then
                                EsIvaA = ComprobarGI(IVA, NsfExtra.KField(1), NsfExtra.KField(3), IvasExentos(3), False, NsfExtra2, NSFDiarioFact)
                                If Trim(EsIvaA) <> "" Then Res.Append(EsIvaA)
                            End If
                            Asiento = NsfExtra.KField(3)
                        Else
                            If IvasExentos(4) <> "" AndAlso Left(NsfExtra.KField(2), Len(IvasExentos(4))) = IvasExentos(4) Then
                                If NsfExtra.KField(8) < "A" Then
                                    EsIvaA = ComprobarGI(IVA, NsfExtra.KField(1), NsfExtra.KField(3), IvasExentos(6), True, NsfExtra2, NSFDiarioFact)
                                    If Trim(EsIvaA) <> "" Then Res.Append(EsIvaA)
                                End If
                                Asiento = NsfExtra.KField(3)
                            End If
                        End If
                        Asiento = NsfExtra.KField(3)
                    End If
                    Loop1 += 1
                    .MoveNext()
                Loop
            End With
            If Trim(Res.ToString) <> "" Then
                Return Res.ToString

            End If
            Return "OK"

        Catch ex As Exception
            Return "ERROR"

        Finally
            IVA.CloseDB()
            NsfExtra.CloseDB()
            NsfExtra2.CloseDB()
            NSFDiarioFact.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Any exception is passed on to the caller.
    ''' </summary>
    Private Function ComprobarGI(IVA As NSFile, Fecha As String, Asiento As String, cuenta As String, Negate As Boolean, Nsfdd As NSFile, NsfI As NSFile) As String
        ' cuenta is a comma-separated prefix list.
        Dim Cuentas() As String = Split(cuenta, ",")
        Dim i As Integer
        Dim cuentaGI As String = ""
        Try
            Dim ImporteSelecCtas As Double
            Dim ImporteIva As Double
            Nsfdd.Filter("FECHA =" & Fecha & " AND ASIENTO =" & Asiento)
            Nsfdd.MoveFirst()
            Do While Not Nsfdd.Eof
                ' Each ledger line is added at most once, under the first prefix it matches. A
                ' blank item ends the scan for that line, so in "6,,7" the prefix 7 is never
                ' tried. cuentaGI ends as the prefix of the last line that matched.
                For i = 0 To Cuentas.Count - 1
                    If Cuentas(i).Trim = "" Then
                        Exit For
                    End If
                    If Nsfdd.KField(2) Like Cuentas(i).Trim & "*" Then
                        ImporteSelecCtas += Nsfdd.KField(6)
                        cuentaGI = Cuentas(i).Trim
                        Exit For
                    End If
                Next
                Nsfdd.MoveNext()
            Loop
            NsfI.Filter("FECHA CONTABLE =" & Fecha & " AND ASIENTO (DOC) CONTABLE =" & Asiento)
            NsfI.MoveFirst()
            Do While Not NsfI.Eof
                ' Any VAT row whose field 10 is found in "FGKL" forces negation. With this
                ' two-argument InStr an empty code also returns 1, so it forces negation too.
                If InStr("FGKL", NsfI.KField(10)) Then Negate = True
                ImporteIva += NsfI.KField(6)
                NsfI.MoveNext()
            Loop

            If Trim(cuentaGI) = "" Then cuentaGI = "Sin cuenta Gastos-Ingresos"
            If Negate Then
                ImporteSelecCtas = -ImporteSelecCtas
            End If

            ' Example: ledger lines of 100 under Negate give -100; VAT rows totalling -100 give
            ' "", while VAT 0 gives a line with -100 and 0.
            If Main1.RoundD(ImporteSelecCtas, 2) <> Main1.RoundD(ImporteIva, 2) Then
                Return cuentaGI & vbTab & Fecha & vbTab & Asiento & vbTab & ImporteSelecCtas & vbTab & ImporteIva & vbCrLf
            Else
                Return ""
            End If

        Catch ex As Exception
            Throw

        End Try


    End Function
    Public Function InformeDescuadresXCuentasProv(ElTipo As String, Datosdir As String, EmpresaCn As String) As String
        Dim Res As New Text.StringBuilder
        Dim ErL As String = ""
        Dim Titulo As String = ""
        Dim CP As String = ""
        Dim Aper As Boolean = False
        Dim Cp1 As String = ""
        Dim SoloErr As Boolean = True
        Dim NRec As Long
        Dim Nsf As New NSFile("", "", False)
        Dim NsfExtra As New NSFile("", "", False)
        Dim NsfIva As New NSFile("", "", False)
        Dim NsfExtra2 As New NSFile("", "", False)
        Dim Empresa As String = EmpresaCn
        ' ElTipo has the form "account-or-prefix#flag".
        Dim Dat() As String = Split(ElTipo, "#")
        Dim LenCta As Integer = Main1.GetMaxAux(Main1.GetTotal("AUX", Datosdir, Empresa))
        Try
            SharedSubs.OpenTable(Nsf, Datosdir & Empresa, "PLANC", Datosdir)
            SharedSubs.OpenTable(NsfExtra, Datosdir & Empresa, "EXTRA", Datosdir)
            SharedSubs.OpenTable(NsfIva, Datosdir & Empresa, "IVA01", Datosdir)
            SharedSubs.OpenTable(NsfExtra2, Datosdir & Empresa, "EXTRA", Datosdir)
            ' Dat(1) must exist; otherwise the exception below turns the result into "ERROR".
            CP = Dat(0)
            ' Titulo here is the Debe/Haber type code: a flag of "1" gives "2", anything else
            ' gives "1". It goes into ComprobarCtas3's SRTC parameter, while PLANC field 2 fills
            ' that function's Titulo parameter.
            If Dat(1) = "1" Then
                Titulo = "2"
            Else
                Titulo = "1"
            End If
            ' Opening entries are excluded, and accounts that reconcile produce no text.
            Aper = False
            SoloErr = True
            ' A code of full account length (LenCta, from GetMaxAux) is checked alone. A shorter
            ' code is used as a prefix, and every matching NIVEL=0 account is checked in turn.
            If Len(Trim(CP)) = LenCta Then
                Nsf.Filter("CUENTA=" & CP)
                ErL = ComprobarCtas3(CP, Titulo, Nsf.KField(2), Aper, Cp1, SoloErr, NsfExtra2, NsfExtra, NsfIva)
            Else
                Nsf.Filter("CUENTA =" & Trim(CP) & "* AND NIVEL=0")
                Nsf.MoveFirst()
                NRec = Nsf.RecordCount
                Dim Cont As Long = 1
                Do While Not Nsf.Eof
                    Res.Append(ComprobarCtas3(Nsf.KField(1), Titulo, Nsf.KField(2), Aper, Cp1, SoloErr, NsfExtra2, NsfExtra, NsfIva))
                    Cont += 1
                    Nsf.MoveNext()
                Loop
                ErL = Res.ToString
            End If
            If Trim(ErL) = "" Then
                Return "OK"
            Else
                Return ErL
            End If
        Catch ex As Exception
            Return "ERROR"

        Finally
            Nsf.CloseDB() : NsfIva.CloseDB() : NsfExtra.CloseDB() : NsfExtra2.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Reconciles one account. Each ledger line of type SRTC is paired with the VAT records of the
    ''' same account, date and entry. Matched VAT rows are marked, and the text lists unmatched
    ''' ledger lines and unmarked VAT rows with their totals. Titulo and cp only appear in the
    ''' header.
    ''' </summary>
    Private Function ComprobarCtas3(cuenta As String, SRTC As String, Titulo As String, Apertura As Boolean, cp As String, SoloErroneas As Boolean, NsfExtra As NSFile, NsfExtra2 As NSFile, NsfIva As NSFile) As String
        Dim SbExtra As New System.Text.StringBuilder
        Dim SbIva As New System.Text.StringBuilder
        Dim NRegExtra As Long
        Dim ImporteExtra As Boolean
        Dim LaCta As String = ""
        Dim Impte As Double = 0
        Dim ImporteIva As Double = 0
        Dim x1 As String = ""
        Dim Tr As String = ""
        Dim Anyadir As Boolean
        Dim TextoImp As String = ""
        x1 = Space(14)
        ' Clears this account's marks first. MarcarIva writes them to the table, so marks left
        ' from an earlier run would keep VAT rows out of the leftover list.
        NsfIva.Filter("CLIENTE/PROVEEDOR = " & cuenta.Trim)
        NsfIva.Sort("FECHA CONTABLE")
        NsfIva.MoveFirst()
        Do While Not NsfIva.Eof
            NsfIva.Edit()
            NsfIva.KField(19) = ""
            NsfIva.Update()
            NsfIva.MoveNext()
        Loop
        NsfExtra.Filter("Cuenta=" & cuenta & " and Tipo (Debe/Haber) = " & SRTC)
        NsfExtra.Sort("Fecha+Asiento")
        NsfExtra.MoveFirst()
        Do While Not NsfExtra.Eof
            NRegExtra += 1
            ' Lines with field 8 equal to "A" are skipped unless Apertura is True.
            If NsfExtra.KField(8) = "A" And Not Apertura Then Anyadir = False Else Anyadir = True
            If Anyadir Then
                ImporteExtra = False

                NsfIva.Filter("CLIENTE/PROVEEDOR = " & cuenta & " and FECHA CONTABLE=" & NsfExtra.KField(1) & " AND ASIENTO (DOC) CONTABLE= " & NsfExtra.KField(3))
                NsfIva.MoveFirst()
                If NsfIva.RecordCount > 0 Then
                    ' First test: the VAT total (field 15) against this single ledger amount,
                    ' compared by absolute value without rounding.
                    If Math.Abs(NsfIva.sum(15)) = Math.Abs(CDbl(NsfExtra.KField(6))) Then
                        MarcarIva(NsfIva)
                        ImporteExtra = True
                    Else
                        ' A line from the entry last matched by the entry-total rule below counts
                        ' as matched at once. LaCta holds only that last entry number and is
                        ' compared without the date.
                        If LaCta = NsfExtra.KField(3) Then
                            ImporteExtra = True
                        Else
                            ' Otherwise, this account's lines of the same type in the entry are
                            ' summed and compared, rounded to two decimals, with the VAT total or
                            ' with field 31 of the first VAT record. Example: lines of 60 and 61
                            ' sum to 121 and match a VAT total of 121, which neither line matches
                            ' alone.
                            NsfExtra2.Filter("Cuenta=" & cuenta & " and Tipo (Debe/Haber) = " & SRTC & " AND FECHA= " & NsfExtra.KField(1) & " AND ASIENTO= " & NsfExtra.KField(3))
                            If Main1.RoundD(Math.Abs(NsfExtra2.sum(NsfExtra2.GetKeyField(6))), 2) = Main1.RoundD(Math.Abs(NsfIva.sum(15)), 2) Then
                                LaCta = NsfExtra.KField(3)
                                MarcarIva(NsfIva)
                                ImporteExtra = True
                            Else
                                If Main1.RoundD(Math.Abs(NsfExtra2.sum(NsfExtra2.GetKeyField(6))), 2) = Main1.RoundD(Math.Abs(CDbl(NsfIva.KField(31))), 2) Then
                                    LaCta = NsfExtra.KField(3)
                                    MarcarIva(NsfIva)
                                    ImporteExtra = True

                                End If
                            End If
                        End If
                    End If
                Else
                    ' With no VAT record, the line counts as matched unless some line of the entry
                    ' has an account starting with 477 or 472.
                    NsfExtra2.Filter("FECHA= " & NsfExtra.KField(1) & " AND ASIENTO= " & NsfExtra.KField(3))
                    NsfExtra2.MoveFirst()
                    Do While Not NsfExtra2.Eof
                        If Mid(NsfExtra2.KField(2), 1, 3) = "477" Or Mid(NsfExtra2.KField(2), 1, 3) = "472" Then
                            ImporteExtra = False
                            Exit Do
                        Else
                            ImporteExtra = True
                        End If
                        NsfExtra2.MoveNext()
                    Loop


                End If

                ' Unmatched lines are listed as date, entry, field 4 and the amount in the first
                ' amount column, and are added to Impte.
                If Not ImporteExtra Then
                    x1 = Main1.NSFormat(NsfExtra.KField(6), "###,###,##0.00")
                    SbExtra.Append(NsfExtra.KField(1) & vbTab & NsfExtra.KField(3) & vbTab & NsfExtra.KField(4) & vbTab & x1 & vbTab & "0" & vbCrLf)
                    Impte += NsfExtra.KField(6)
                End If
            End If
            NsfExtra.MoveNext()
        Loop
        x1 = Main1.NSFormat(Impte, "###,###,##0.00")
        ' A second pass over all of the account's VAT rows lists those left unmarked, with field
        ' 15 in the second amount column, and totals them.
        NsfIva.Filter("CLIENTE/PROVEEDOR = " & cuenta)
        NsfIva.Sort("FECHA CONTABLE")
        NsfIva.MoveFirst()
        Do While Not NsfIva.Eof
            If NsfIva.KField(19) <> "X" Then
                Tr = Main1.NSFormat(NsfIva.KField(15), "###,###,##0.00")
                SbIva.Append(NsfIva.KField(21) & vbTab & NsfIva.KField(8) & vbTab & NsfIva.KField(12) & "-" & NsfIva.KField(5).Trim & vbTab & "0" & vbTab & Tr & vbCrLf)
                ImporteIva += NsfIva.KField(15)
            End If
            NsfIva.MoveNext()
        Loop
        Tr = Main1.NSFormat(ImporteIva, "###,###,##0.00")
        SbIva.Append(vbCrLf)
        ' The totals line goes inside SbIva, so it is only printed when the VAT leftovers are
        ' included.
        SbIva.Append(vbTab & vbTab & vbTab & x1 & vbTab & Tr & vbCrLf)
        ' Both totals rounding to zero means the account reconciles. Otherwise each detail section
        ' is added only when its unrounded total is non-zero. Example: Impte 0 and ImporteIva 121
        ' give the header, the VAT rows and the totals 0 and 121.
        If Main1.RoundD(ImporteIva, 2) = 0 And Main1.RoundD(Impte, 2) = 0 Then
            If SoloErroneas Then
            Else
                TextoImp = "Cuenta: " & cuenta & " " & Titulo & " " & cp
                TextoImp += " OK" & vbCrLf
            End If
        Else
            TextoImp = "_" & cuenta & " " & Titulo & " " & cp & vbCrLf
            If Impte <> 0 Then TextoImp += SbExtra.ToString
            If ImporteIva <> 0 Then TextoImp += SbIva.ToString
            TextoImp += vbCrLf & vbCrLf
        End If
        Return TextoImp
    End Function
    ''' <summary>
    ''' Marks every row in the handle's current filter with "X" in field 19, starting from the first
    ''' row, and skips rows that are already marked. The handle is left at Eof.
    ''' </summary>
    Private Sub MarcarIva(IVA As NSFile)
        IVA.MoveFirst()
        Do While Not IVA.Eof
            If IVA.KField(19) <> "X" Then
                IVA.Edit()
                IVA.KField(19) = "X"
                IVA.Update()
            End If
            IVA.MoveNext()
        Loop
    End Sub
End Module
