' Imports budget rows into the current company's "presu" table from the previous company's
' ("Empresa Anterior") Planc or Costo tables. ImportaPresupuesto checks the menu choices, clears
' the kind of rows being replaced and hands off to ImportaPresupuestoPlanC or
' ImportaPresupuestoCtroCosto. ImportaPresupuestoPlanC runs LeerPlanContAnterior for each account
' prefix and then AddCuentasPresuNuevas. ImportaPresupuestoVarPorc does its own clearing and also
' scales amounts by percentages typed into the menu. Account prefixes come from the PresuDeudor
' and Presuacreedor settings read through GetTotal2, and each period amount is source fields 13
' plus 12 at indices 1 to 12, stored in presu field 3 at indices 0 to 11.
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Brushes
Imports System.Drawing.Graphics
Imports System.Data.OleDb
Imports NSFileControl4
Imports AlriRia.MainMenu.SharedSubs

Partial Class H_varios

#Region "Presupuestos"

    ''' <summary>
    ''' Uses four menu values: value 3 must not be "0", and values 0 and 1 are checked against the
    ''' presupuestoanalitico setting. When value 2 is "1", the function returns a token before any
    ''' table is opened. Every result is a string starting with "OK" or "ERROR", or one of those
    ''' tokens.
    ''' </summary>
    Function ImportaPresupuesto(ByVal m As Menu) As String

        ' Both constants equal "1", so GetValue(0) = "1" counts as the cost-center choice in the
        ' checks below and as the plan choice in the branch further down.
        Const planc As String = "1"
        Const centrocosto As String = "1"

        Dim pResult As String

        If m.GetValue(3) = "0" Then ' Sobreescribir Presupuesto Existente
            pResult = "ERROR Debe marcar la casilla 'Sobreescribir Presupuesto Existente' "
            Return pResult
        ElseIf m.GetValue(0) = centrocosto And GetTotal2("presupuestoanalitico", "") = "1" Then ' Seleccion C.Costo y no hay centros de costos 
            pResult = "ERROR Debe Seleccionar Centros de Costo en Configurar Cuentas de Presupuestos"
            Return pResult
        ElseIf m.GetValue(1) = planc And GetTotal2("presupuestoanalitico", "") = "0" Then
            pResult = "ERROR Debe Seleccionar Plan Contable en Configurar Cuentas de Presupuestos"
            Return pResult
        End If
        Dim EmpresaAnterior = GetTotal2("Empresa Anterior", "").Trim

        ' When percentages are requested (GetValue(2) = "1"), the caller gets "CreaTextboxPlan" or
        ' "CreaTextboxCosto" and no import is done here.
        If m.GetValue(2) = "1" And m.GetValue(0) = centrocosto Then
            Return "CreaTextboxPlan"
        Else
            If m.GetValue(2) = "1" And m.GetValue(1) = planc Then
                Return "CreaTextboxCosto"
            End If
        End If

        ' Existing rows are removed before importing, because the importers append rows. ANALITICA
        ' = 0 rows are removed for the plan import and ANALITICA > 0 rows for the cost-center
        ' import, with Delete(-1) applied to the filtered set.
        Dim PRESU As New NSFile()
        OpenTable(PRESU, m.Empresa, "presu", DatosDir)
        If m.GetValue(0) = planc Then
            Try
                ' The delete is skipped on an empty table; the importer opens its own handle on
                ' "presu".
                If PRESU.RecordCount > 0 Then
                    PRESU.Filter("ANALITICA  = 0")
                    PRESU.Delete(-1)
                    PRESU.CloseDB()
                End If
                ' A result starting with "ERROR" is passed back unchanged; an empty result becomes
                ' the success message.
                Dim detalle = ImportaPresupuestoPlanC(EmpresaAnterior, m.Empresa)
                If detalle.StartsWith("ERROR") Then
                    Return detalle
                Else
                    Return "OK Presupuesto importado con éxito desde Plan Contable"
                End If
            Catch ex As Exception
                PRESU.CloseDB()
                Return "ERROR: Error: No se Pudo accesar la tabla 'Presupuestos', posiblemente está compartido por otro proceso<BR/>" & ex.ToString
            End Try
        Else
            PRESU.Filter("ANALITICA  > 0")
            PRESU.Delete(-1)
            PRESU.CloseDB()
            ' The cost-center importer's result is not inspected, so this branch reports success
            ' whenever no exception escapes.
            Dim detalle = ImportaPresupuestoCtroCosto(EmpresaAnterior, m.Empresa)
            Return "OK Presupuesto importado con éxito desde Centros de Costo"
        End If

    End Function

    ''' <summary>
    ''' The first pass copies every previous-plan account under each configured prefix, with debit
    ''' or credit sign handling. The second pass adds zero rows for current-plan accounts under the
    ''' same prefixes that the first pass did not create. Returns "" on success; otherwise it closes
    ''' all three tables and returns "ERROR:" plus the exception text.
    ''' </summary>
    Function ImportaPresupuestoPlanC(ByVal EmpresaAnterior As String, ByVal EmpresaActual As String) As String

        Dim PresuDeudor As String = GetTotal2("PresuDeudor", "")
        Dim PresuAcreedor As String = GetTotal2("Presuacreedor", "")

        Dim PRESU As New NSFile() ' Presupuesto actual
        Dim pplanc As New NSFile() ' Plan contable Anterior
        Dim planc As New NSFile() ' Plan contable actual

        Dim TipoC As String

        Try
            OpenTable(pplanc, EmpresaAnterior, "Planc", DatosDir)
            OpenTable(PRESU, EmpresaActual, "presu", DatosDir)

            ' Settings are split on spaces, commas, periods and colons, and empty entries are
            ' dropped. For example, PresuDeudor "1, 2" and Presuacreedor "3.4" give A = {"1","2"},
            ' b = {"3","4"} and C = {"1","2","3","4"}. The For Each loops change nothing.
            Dim A() As String = Trim(PresuDeudor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each s In A
                If s.Trim = "" Then Continue For
            Next
            Array.Sort(A)

            Dim b() As String = Trim(PresuAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each s In b
                If s.Trim = "" Then Continue For
            Next
            Array.Sort(b)

            ' C joins both lists, so a prefix that appears in both lists, or is repeated, is
            ' processed once per occurrence.
            Dim C() As String = (Trim(PresuDeudor) & "," & PresuAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each s In C
                If s.Trim = "" Then Continue For
            Next
            Array.Sort(C)

            ' A prefix found in A is imported as debit ("D") and one found in b as credit ("A"). A
            ' prefix present in both lists is imported twice, once with each sign.
            Dim i As Integer
            For i = 0 To UBound(C)
                Dim j As Integer
                For j = 0 To UBound(A)
                    If C(i) = A(j) Then
                        TipoC = "D"
                        Call LeerPlanContAnterior(C(i), EmpresaAnterior, PRESU, EmpresaActual, TipoC, pplanc)
                        Exit For
                    End If
                Next j
                For j = 0 To UBound(b)
                    If C(i) = b(j) Then
                        TipoC = "A"
                        Call LeerPlanContAnterior(C(i), EmpresaAnterior, PRESU, EmpresaActual, TipoC, pplanc)
                        Exit For
                    End If
                Next j
            Next

            pplanc.CloseDB()

            ' The current plan is opened only after the previous plan is closed, so the accounts
            ' added below come from the current company.
            OpenTable(planc, EmpresaActual, "PLANC", DatosDir)

            For i = 0 To UBound(C)
                AddCuentasPresuNuevas(C(i), planc, PRESU)
            Next

            PRESU.CloseDB()
            planc.CloseDB()

            Return ""

        Catch ex As Exception
            pplanc.CloseDB()
            PRESU.CloseDB()
            planc.CloseDB()

            Return "ERROR:" & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Adds zero-amount budget rows for each account of Plan whose code starts with Cuentas and
    ''' that Presu does not already hold (SeekKey leaves BookMark at 0). Fields map as in
    ''' LeerPlanContAnterior: account, description, Plan field 3 into presu field 4, and marker "0".
    ''' Always returns "".
    ''' </summary>
    Function AddCuentasPresuNuevas(ByVal Cuentas As String, ByVal Plan As NSFile, ByVal Presu As NSFile) As String
        With Plan
            .Filter("Cuenta like " & Cuentas & "*")
            .MoveFirst()
            Do While Not .Eof
                Presu.SeekKey(Plan.KField(1, 0))
                If Presu.BookMark = 0 Then ' no encontro
                    Presu.AddNew()
                    Presu.KField(1, 0) = .KField(1, 0)
                    Presu.KField(2, 0) = .KField(2, 0)
                    Presu.KField(4, 0) = .KField(3, 0)
                    Presu.KField(5, 0) = "0"
                    Dim i As Integer
                    ' All twelve period columns start at "0".
                    For i = 0 To 11
                        Presu.KField(3, i) = "0"
                    Next
                    Presu.Update()
                End If

                .MoveNext()
            Loop
        End With

        Return ""

    End Function

    ''' <summary>
    ''' Menu-driven import that scales each previous-company amount by a percentage. The caption
    ''' chooses the source: the previous plan limited to the configured prefixes, or every previous
    ''' cost center. Percentages are read from menu positions 1 upwards in the same order the rows
    ''' are enumerated here, so the menu must list entries in that order.
    ''' </summary>
    Function ImportaPresupuestoVarPorc(ByVal m As Menu) As String

        Dim EmpresaAnterior = GetTotal2("Empresa Anterior", "").Trim
        Dim EmpresaActual As String = m.Empresa
        Dim columnas = m.Count

        Dim porcentaje As Double
        Dim TipoC As String = ""

        Dim PresuDeudor As String = GetTotal2("PresuDeudor", "")
        Dim PresuAcreedor As String = GetTotal2("Presuacreedor", "")

        Dim PRESU As New NSFile() ' Presupuesto actual
        Dim planc As New NSFile() ' Plan contable actual
        Dim CC As New NSFile() ' Costos actual

        Try
            Select Case m.Caption
                Case "Plan Contable y Porcentaje"

                    OpenTable(PRESU, EmpresaActual, "Presu", DatosDir)
                    ' Existing plan rows (ANALITICA = 0) are deleted, and the table is closed and
                    ' reopened before appending. A lock failure here returns its own error
                    ' message.
                    If PRESU.RecordCount > 0 Then
                        Try
                            PRESU.Filter("ANALITICA  = 0")
                            PRESU.Delete(-1)
                            PRESU.CloseDB()
                        Catch ex As Exception
                            PRESU.CloseDB()
                            Return "ERROR: Error: No fue posible acceder a la tabla 'Presupuestos', posiblemente está compartido por otro proceso "
                        End Try
                    End If

                    OpenTable(PRESU, EmpresaActual, "Presu", DatosDir)

                    OpenTable(planc, EmpresaAnterior, "Planc", DatosDir)
                    planc.Sort("Cuenta")

                    Dim A() As String = Trim(PresuDeudor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each s In A
                        If s.Trim = "" Then Continue For
                    Next
                    Array.Sort(A)

                    Dim b() As String = Trim(PresuAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each s In b
                        If s.Trim = "" Then Continue For
                    Next
                    Array.Sort(b)

                    ' C is sorted before use, so rows, and therefore menu positions, follow prefix
                    ' order; the lists are built the same way as in ImportaPresupuestoPlanC.
                    Dim C() As String = (Trim(PresuDeudor) & "," & PresuAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each s In C
                        If s.Trim = "" Then Continue For
                    Next

                    Dim cuenta(), detalleC(), valor(), porcen() As String
                    Dim porcentajes() As Boolean
                    ReDim cuenta(0), detalleC(0), valor(0), porcentajes(0), porcen(0)
                    Array.Sort(C)

                    ' The arrays are 1-based and slot 0 is unused, so Pos matches the menu
                    ' position passed to GetValue.
                    Dim Pos As Integer = 1
                    Dim i As Integer
                    For i = 0 To UBound(C)
                        planc.MoveFirst()
                        Do While Not planc.Eof
                            ' Each prefix scans the whole plan. An account matched by two prefixes
                            ' (for example "1" and "11") gets two slots and two budget rows.
                            If Trim(Left(planc.KField(1, 0), Len(Trim(C(i))))) = Trim(C(i)) Then
                                ReDim Preserve porcentajes(Pos), porcen(Pos), cuenta(Pos), detalleC(Pos), valor(Pos)
                                cuenta(Pos) = Trim(planc.KField(1, 0))
                                detalleC(Pos) = Trim(planc.KField(2, 0))
                                valor(Pos) = Trim(planc.KField(3, 0))

                                ' A blank value or the literal "0,00" means no explicit
                                ' percentage. porcentajes then stays False, so the slot can
                                ' inherit a value below.
                                If Trim(m.GetValue(Pos)) = "" Or Trim(m.GetValue(Pos)) = "0,00" Then
                                    porcen(Pos) = "0"
                                Else
                                    porcen(Pos) = Trim(m.GetValue(Pos))
                                    porcentajes(Pos) = True
                                End If

                                Pos = Pos + 1
                            End If
                            planc.MoveNext()
                        Loop
                    Next

                    Dim TotalDatos As Integer = Pos - 1
                    Dim LCuenta As String

                    ' An account with an explicit percentage passes it to every later-sorting
                    ' account that starts with its code and has none of its own. Example: "1" =
                    ' 10, "11" = 5, "111" blank. The "1" pass gives "111" 10, then the "11" pass
                    ' overwrites it with 5.
                    For i = 1 To TotalDatos
                        LCuenta = cuenta(i)
                        Dim LValor = porcen(i)

                        Dim Lporcentaje = porcentajes(i)
                        For Pos = 1 To TotalDatos
                            Dim LCuentag = cuenta(Pos)
                            Dim LValorg = porcen(Pos)
                            If LCuenta <> LCuentag Then
                                If Lporcentaje = True Then
                                    If LCuentag > LCuenta Then
                                        If Trim(Left(LCuentag, Len(LCuenta))) = Trim(LCuenta) Then
                                            If porcentajes(Pos) = False Then
                                                porcen(Pos) = porcen(i)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    Dim LValort As String

                    ' TipoC is "D" when the account starts with any debit prefix and "A"
                    ' otherwise, so accounts reached only through credit prefixes get their sign
                    ' inverted.
                    For i = 1 To TotalDatos
                        porcentaje = porcen(i)
                        LCuenta = cuenta(i)
                        For Pos = 0 To A.Length - 1
                            TipoC = "A"
                            If Left(LCuenta, Len(A(Pos))) = A(Pos) Then
                                TipoC = "D"
                                Exit For
                            End If
                        Next

                        PRESU.AddNew()
                        PRESU.KField(1, 0) = cuenta(i)
                        PRESU.KField(2, 0) = detalleC(i)
                        PRESU.KField(4, 0) = valor(i)
                        PRESU.KField(5, 0) = "0"


                        ' SeekKey positions planc on the account, so the period loop reads that
                        ' record's fields.
                        If planc.SeekKey(LCuenta) > 0 Then
                            LValort = CDbl(planc.KField(13, 1)) + CDbl(planc.KField(12, 1))
                        End If

                        ' Period p reads fields 13 and 12 at index p+1. Credit amounts are
                        ' negated, then the magnitude is raised by porcentaje percent for either
                        ' sign, which equals value * (1 + porcentaje/100). Example: a credit
                        ' source of 200 with 10 gives -200, then -220; a debit of -50 with 10
                        ' gives -55.
                        For Pos = 0 To 11
                            LValort = CDbl(planc.KField(13, Pos + 1)) + CDbl(planc.KField(12, Pos + 1))
                            If TipoC = "A" Then
                                If LValort > 0 Then
                                    LValort = "-" & LValort
                                Else
                                    LValort = LValort * -1
                                End If
                            End If
                            If LValort > 0 Then
                                LValort = LValort + (LValort * porcentaje / 100)

                            Else
                                LValort = LValort * -1
                                LValort = (LValort + (LValort * porcentaje / 100)) * -1
                            End If

                            PRESU.KField(3, Pos) = LValort
                        Next

                        PRESU.Update()
                        planc.MoveNext()
                    Next

                    PRESU.CloseDB()
                    planc.CloseDB()

                    Return "OK Presupuesto importado con éxito desde Plan Contable"

                ' Cost-center rows (ANALITICA > 0) are deleted on the same handle that receives
                ' the new rows, and the table is not closed in between.
                Case "Centro de Costos y Porcentaje"

                    OpenTable(PRESU, EmpresaActual, "Presu", DatosDir)
                    PRESU.Filter("ANALITICA  > 0")
                    PRESU.Delete(-1)

                    OpenTable(CC, EmpresaAnterior, "Costo", DatosDir)
                    CC.MoveFirst()
                    Dim sb As New System.Text.StringBuilder()
                    Dim Posc, Pos As Integer
                    Pos = 1
                    ' Creamos el presupuesto en arreglos

                    Dim cuenta(), valor() As String
                    Dim porcentajes() As Boolean
                    ReDim cuenta(0), valor(0), porcentajes(0)
                    Posc = 1
                    ' One slot is made per previous cost center in table order, and the menu value
                    ' at that position is its percentage.
                    Do While Not CC.Eof
                        ReDim Preserve porcentajes(Posc), valor(Posc), cuenta(Posc)
                        cuenta(Posc) = Trim(CC.KField(1, 0))

                        If Trim(m.GetValue(Posc)) = "" Or Trim(m.GetValue(Posc)) = "0,00" Then
                            valor(Posc) = "0"
                        Else
                            valor(Posc) = Trim(m.GetValue(Posc))
                            porcentajes(Posc) = True
                        End If

                        CC.MoveNext()
                        Posc = Posc + 1
                    Loop
                    Dim LCuenta, LValor As String


                    ' extendemos cta monto y % a hojas inferiores 
                    Dim TotalDatos As Integer = Posc - 1
                    ' Every center pushes its current value down to each other center whose code
                    ' starts with its own and that has no explicit percentage, including values it
                    ' only inherited. Unlike the plan case there is no ordering test, so the
                    ' outcome follows the Costo table's record order.
                    For Posc = 1 To TotalDatos
                        LCuenta = cuenta(Posc)
                        LValor = valor(Posc)
                        For Pos = 1 To TotalDatos
                            If LCuenta <> cuenta(Pos) Then
                                If Left(cuenta(Pos), Len(LCuenta)) = LCuenta Then
                                    If porcentajes(Pos) = False Then
                                        valor(Pos) = LValor
                                    End If
                                End If
                            End If
                        Next
                    Next


                    ' The second pass walks the same table from the start, so Posc lines up with
                    ' the slots filled above.
                    Posc = 1
                    CC.MoveFirst()

                    Dim ValorPres As String

                    Do While Not CC.Eof

                        LCuenta = Trim(CC.KField(1, 0))
                        PRESU.AddNew()
                        PRESU.KField(1, 0) = LCuenta
                        PRESU.KField(2, 0) = CC.KField(2, 0)
                        PRESU.KField(4, 0) = CC.KField(3, 0)
                        PRESU.KField(5, 0) = "1"

                        ' When SeekKey finds the center, each period is (field 13 + field 12) * (1
                        ' + p/100), with no sign inversion; for example, 100 with 5 gives 105.
                        ' Otherwise all periods get "0,00".
                        If CC.SeekKey(LCuenta) > 0 Then

                            porcentaje = valor(Posc)

                            For Pos = 0 To 11
                                ValorPres = CDbl(CC.KField(13, Pos + 1)) + CDbl(CC.KField(12, Pos + 1))
                                ValorPres = ValorPres + (ValorPres * porcentaje / 100)
                                PRESU.KField(3, Pos) = ValorPres
                            Next

                        Else

                            For Pos = 0 To 11
                                ValorPres = "0,00"
                                PRESU.KField(3, Pos) = ValorPres
                            Next

                        End If


                        PRESU.Update()
                        Posc = Posc + 1
                        CC.MoveNext()
                    Loop

                    PRESU.CloseDB()
                    CC.CloseDB()

                    Return "OK Presupuesto importado con éxito desde Centro de Costos"
            End Select
            ' Reached only when the caption matches neither case.
            Return ""


        Catch ex As Exception
            ' On any exception all three handles are closed and the exception text is returned
            ' after "ERROR:".
            planc.CloseDB()
            PRESU.CloseDB()
            CC.CloseDB()

            Return "ERROR:" & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Appends one presu row for every record of PlanAnterior whose trimmed code starts with
    ''' Cuenta. It copies the code and description, puts field 3 into field 4 and sets marker "0".
    ''' For credit accounts (TipoCuenta other than "D") each period is negated. Returns "".
    ''' </summary>
    Function LeerPlanContAnterior(ByVal Cuenta As String, ByVal EmpresaAnterior As String, ByVal PresuActual As NSFile, _
                                  ByVal EmpresaActual As String, ByVal TipoCuenta As String, ByVal PlanAnterior As NSFile) As String
        Dim PresuDeudor As String = GetTotal2("PresuDeudor", "")
        Dim PresuAcreedor As String = GetTotal2("Presuacreedor", "")

        ' The plan is re-sorted and scanned from the top on every call, so each prefix costs a
        ' full pass over the previous plan.
        PlanAnterior.Sort("Cuenta")
        PlanAnterior.MoveFirst()
        Dim Total As String
        Do While Not PlanAnterior.Eof
            If Trim(Left(PlanAnterior.KField(1, 0), Len(Trim(Cuenta)))) = Trim(Cuenta) Then
                Dim Pos As Integer
                Dim CtaAnterior As String
                CtaAnterior = Trim(PlanAnterior.KField(1, 0))
                PresuActual.AddNew()
                PresuActual.KField(1, 0) = CtaAnterior
                PresuActual.KField(2, 0) = PlanAnterior.KField(2, 0)
                PresuActual.KField(4, 0) = PlanAnterior.KField(3, 0)
                PresuActual.KField(5, 0) = "0"
                For Pos = 0 To 11
                    Total = CDbl(PlanAnterior.KField(13, Pos + 1)) + CDbl(PlanAnterior.KField(12, Pos + 1))
                    ' The sign is inverted on the string value: a positive total gets a leading
                    ' "-", anything else is multiplied by -1. For example, 100 + (-30) = 70
                    ' becomes "-70", and -50 becomes 50.
                    If TipoCuenta <> "D" Then
                        If Total > 0 Then
                            Total = "-" & Total
                        Else
                            Total = Total * -1
                        End If
                    End If

                    PresuActual.KField(3, Pos) = Total
                Next Pos
                PresuActual.Update()
            End If
            PlanAnterior.MoveNext()
        Loop

        Return ""
    End Function

    ''' <summary>
    ''' Copies every previous-company cost center into presu with marker "1". Each period is field
    ''' 13 plus field 12 at index n+1, with no sign handling or percentages. Returns "".
    ''' </summary>
    Function ImportaPresupuestoCtroCosto(ByVal EmpresaAnterior As String, ByVal EmpresaActual As String) As String

        Dim PresuActual As New NSFile
        Dim ctoanterior As New NSFile
        Dim ctoactual As New NSFile
        Dim n As Integer

        OpenTable(ctoactual, EmpresaActual, "Costo", DatosDir)

        ctoactual.MoveFirst()
        Dim cc() As String
        n = 1
        Do While Not ctoactual.Eof
            ReDim Preserve cc(n)
            cc(n) = ctoactual.KField(1, 0)
            ctoactual.MoveNext()
            n = n + 1
        Loop

        OpenTable(ctoanterior, EmpresaAnterior, "Costo", DatosDir)
        OpenTable(PresuActual, EmpresaActual, "presu", DatosDir)

        Dim CctoAnterior As String
        ctoanterior.MoveFirst()
        ' Rows are appended without checking for existing ones; ImportaPresupuesto deletes the
        ' ANALITICA > 0 rows before calling this.
        Do While Not ctoanterior.Eof
            CctoAnterior = ctoanterior.KField(1, 0)
            PresuActual.AddNew()
            PresuActual.KField(1, 0) = ctoanterior.KField(1, 0)
            PresuActual.KField(2, 0) = ctoanterior.KField(2, 0)
            PresuActual.KField(4, 0) = ctoanterior.KField(3, 0)
            PresuActual.KField(5, 0) = "1"
            Dim Total As String
            For n = 0 To 11
                ' Index n+1 in the source maps to period n in presu, so source indices 1 to 12
                ' fill presu periods 0 to 11.
                Total = CDbl(ctoanterior.KField(13, n + 1)) + CDbl(ctoanterior.KField(12, n + 1))
                PresuActual.KField(3, n) = Total
            Next n
            PresuActual.Update()
            ctoanterior.MoveNext()
        Loop
        PresuActual.CloseDB()
        ctoanterior.CloseDB()
        ctoactual.CloseDB()

        Return ""

    End Function

#End Region

End Class
