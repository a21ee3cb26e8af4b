' Builds a requirements ledger as one string: a semicolon-separated header row, the marker "/~/",
' then one LF-terminated data row per record, in an income layout (AADMIN 0) or an expense layout
' (AADMIN 1). The outer loop walks the level-0 chart accounts that match the mode's pattern. An
' inner loop walks each account's movements in the extra table, and each movement is matched to
' IVA01 records by date and entry number. A movement with IVA01 records yields one row per record,
' plus a possible second adjustment row in mode 1. A movement without them yields one row per
' matching extra record, read through a separate handle. Comma lists and a NIF cache in
' StringBuilders carry state across the whole walk, every handle is closed in Finally, and any
' caught exception makes the result an empty string.
Imports NSFileControl4

Partial Module LgVarios
    ''' <summary>
    ''' Elvalor must hold at least three ~-separated fields: the mode, a two-digit year and the
    ''' withholder id. They are read before the Try, so a shorter value or a non-numeric mode throws
    ''' to the caller instead of giving the empty result. TiposdIva supplies the group list loaded
    ''' below. CtaIva and the folder paths are handed on to helpers.
    ''' </summary>
    Public Function InformeRequerimientos(Elvalor As String, Datosdir As String, Empresacn As String, Globaldatadir As String, CtaIva As String(,), TiposdIva As String) As String
        ' Seven handles are created unopened and opened later; oMov, oExt and osii all end up on
        ' the same extra table, each with its own filter and position.
        Dim oFic As New NSFile("", "", False)
        Dim oMov As New NSFile("", "", False)
        Dim ods As New NSFile("", "", False)
        Dim ofd As New NSFile("", "", False)
        Dim oExt As New NSFile("", "", False)

        Dim osii As New NSFile("", "", False)
        Dim ivai As New NSFile("", "", False)


        Dim ej As String = ""
        Dim nrego As String = ""
        Dim impbases As Double
        Dim tdoc As String = ""
        Dim vrnom As Integer
        Dim esrecsimplificada As Boolean
        Dim esarmortizacion As Boolean
        Dim esini As Integer

        Dim linea As String = ""
        Dim lineas As New System.Text.StringBuilder
        Dim esinv As Boolean

        ' Gets one LF-terminated message each time a record's chart account has no income/expense
        ' type in field 27.
        Dim CifyTiposAdmitidos As New System.Text.StringBuilder
        Dim carasig As String = ""
        Dim tipodenif As String = ""
        Dim tipo As String = ""

        Dim baseimpo As Double
        Dim cuotaiva As Double
        Dim impretencion As Double
        Dim impreten As Double
        Dim apor As Double
        Dim cuoded As Double
        Dim cutes As Double

        Dim pais As String = ""
        Dim nif As String = ""

        ' Cache of NIF lookups, one entry per distinct NIF in the form NIF-country-doctype~, so
        ' the global data file is consulted once per NIF for the whole report.
        Dim mirecepcion As New System.Text.StringBuilder
        Dim vrias As String = ""

        Dim recepci As String = ""
        Dim nifx As String = ""

        Dim tipoempresa As String = ""
        Dim retenedor As String = Main1.GET_TOTAL("Nif", Datosdir + Empresacn)
        Dim Periodo As String

        Dim Elementosderetorno() As String
        Dim GruposEpigrafes() As String
        Dim valores() As String

        ' Fixed capacities: a group index above 999 or a TiposdIva line beyond index 299 raises an
        ' exception inside the Try, which ends with an empty result.
        ReDim Elementosderetorno(999)
        ReDim GruposEpigrafes(300)
        Dim AADMIN As Integer
        Dim ejercicio As String
        ' Example: "1~23~ X " gives AADMIN 1, ejercicio "2023" and retenedor "X". AADMIN takes an
        ' implicit conversion from text.
        valores = Microsoft.VisualBasic.Split(Elvalor, "~")
        AADMIN = valores(0)
        ejercicio = "20" & valores(1)
        ' The trimmed third field replaces the value read from company data at declaration, and it
        ' is what LeerEpigrafesdelaEmpresa receives.
        retenedor = Trim(valores(2))

        Try
            ' Either company flag being non-zero under Val marks the simplified regime. In mode 1
            ' this forces the deductible column to 0 and can add a second row per IVA01 record.
            If Val(Main1.GET_TOTAL("comercianteminorista", Datosdir + Empresacn)) <> 0 Or Val(Main1.GET_TOTAL("pequeñoempresario", Datosdir + Empresacn)) <> 0 Then
                esrecsimplificada = True
            Else
                esrecsimplificada = False
            End If

            'Cargar Grupos de clientes EPIGRAFES
            Dim nulolocal As Long
            Dim pral As String
            Dim gest As Integer
            Dim pre As String
            pral = ""
            ' pral, gest and Elementosderetorno are read after this call: pral as the principal
            ' group index, gest compared with 0 and 1, and the array as group strings indexed by
            ' number. The two-digit year goes in as the last argument.
            LeerEpigrafesdelaEmpresa(pral, gest, Datosdir, Empresacn, retenedor, Globaldatadir, Elementosderetorno, valores(1))
            ' Groups present but no principal chosen aborts with a message instead of a report;
            ' the Finally block still runs and closes the handles.
            If (gest > 0) And (Trim(pral) = "") Then
                InformeRequerimientos = "Debe asignar un epigrafe como principal antes de sacar los libros de requerimiento"
                Exit Function
            End If
            ' With no principal, slot 0 is used; if that slot is empty, pre and ej start blank.
            If Trim(pral) = "" Then
                pral = "0"
            End If
            ' A group string is a one-character prefix followed by a code; e.g. "A8610" gives pre
            ' "A" and ej "8610". Only the first four characters of ej are ever written.
            If Elementosderetorno(CInt(pral)) <> "" Then
                pre = Mid(Elementosderetorno(CInt(pral)), 1, 1)
                ej = Mid(Elementosderetorno(CInt(pral)), 2)
            Else
                pre = ""
                ej = ""
            End If

            nrego = ""
            'cargamos las cuentas Grupos o epigafes
            Dim mirego() As String
            ' Each CR-separated line of TiposdIva is tab-separated, and its fifth column is stored
            ' at index line+1, so a record whose field 7 is n refers to the n-th line. A blank
            ' line leaves its slot empty, and a non-blank line with fewer than five columns
            ' throws.
            mirego = Split(TiposdIva, vbCr)
            For i = 0 To UBound(mirego)
                If Trim(mirego(i)) <> "" Then
                    Dim mix() As String
                    mix = Split(mirego(i), vbTab)
                    GruposEpigrafes(i + 1) = mix(4)

                End If
            Next

            ' Global data file, handed to DatosCliente and CompruebaEnDatosGLOBALES when a NIF's
            ' country and document type are resolved.
            ofd.OpenFile(Globaldatadir + "Datgl00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            ofd.MoveFirst()

            ' IVA01 supplies the tax records, PLANC drives the outer loop, and extra is opened
            ' three times. The rows walked by oExt are filtered apart from those osii reads inside
            ' that loop and those oMov gives DatosCliente.
            MainMenu.SharedSubs.OpenTable(oFic, Datosdir + Empresacn, "IVA01", Datosdir)

            MainMenu.SharedSubs.OpenTable(ods, Datosdir + Empresacn, "PLANC", Datosdir)
            MainMenu.SharedSubs.OpenTable(oExt, Datosdir + Empresacn, "extra", Datosdir)
            MainMenu.SharedSubs.OpenTable(oMov, Datosdir + Empresacn, "extra", Datosdir)
            MainMenu.SharedSubs.OpenTable(osii, Datosdir + Empresacn, "extra", Datosdir)

            ' NSSII rows are fetched by ID to supply a stored operation type for an IVA01 record.
            MainMenu.SharedSubs.OpenTable(ivai, Datosdir + Empresacn, "NSSII", Datosdir)


            ' Only modes 0 and 1 set a header and an account pattern: mode 0 matches accounts 7*
            ' with income headings, mode 1 matches 6* with extra expense headings such as
            ' reception data and deductible quota. Each data row must emit as many separators as
            ' its header. That is why every later Select Case AADMIN pads a different number of
            ' empty fields.
            carasig = ";"
            Select Case AADMIN
                Case Is = 0
                    tipoempresa = "7*"
                    linea = "Ejercicio" & carasig & "Periodo" & carasig & "Código" & carasig & "Tipo" & carasig & "Grupo o Epígrafe" & carasig & "Tipo Factura" & carasig & "Concepto de Ingreso" & carasig & "Ingreso Computable" & carasig
                    linea &= "Fecha Expedición" & carasig & "Fecha Operación" & carasig & "Serie" & carasig & "Número" & carasig & "Número-Final" & carasig & "Tipo" & carasig & "País" & carasig & "Identificación" & carasig
                    linea &= "Nombre Destinatario" & carasig & "Clave de Operación" & carasig & "Calificación Operación" & carasig & "Operación Exenta" & carasig & "Total Factura ; Base Imponible ; Tipo de IVA;Cuota IVA;"
                    linea &= "Tipo Recargo;Cuota Recargo;Fecha;Importe;Medio Utilizado;Identificación Medio Utilizado;Tipo Retención;Importe Retenido" & carasig & "Registro de Acuerdo"
                Case 1
                    linea = "Ejercicio" & carasig & "Periodo" & carasig & "Código" & carasig & "Tipo" & carasig & "Grupo o Epígrafe" & carasig & "Tipo de Factura" & carasig & "Concepto Gasto" & carasig & "Gasto Deducible" & carasig & "Fecha Expedición" & "; " & "Fecha Operación" & "; "
                    linea &= "Serie - Número" & "; " & "Número-Final" & carasig & "Fecha Recepción" & "; " & "Número Recepción " & "; " & "Número Recepción Final" & carasig & "Tipo" & carasig & "Código País" & carasig & "Identificación" & carasig & "NombreExpedidor" & carasig
                    linea &= "Clave de Operación " & carasig & "Bien de Inversion" & carasig & "ISP" & carasig & "Deducible en Periodo Posterior" & carasig & "Ejercicio" & carasig & "Periodo" & "; " & "Total Factura ; Base Imponible ; " & "tipo de IVA" & ";" & "Cuota IVA Soportado" & ";" & "Cuota Deducible" & ";" & "Tipo de Recargo Eq." & ";"
                    linea &= "Cuota Recargo Eq." & carasig & "Fecha" & carasig & "Importe" & "; " & "Medio Utilizado" & carasig & "Identificación Medio Utilizado" & carasig & "Tipo Retención del IRPF" & carasig & "Importe Retenido del IRPF" & carasig & "Registro de Acuerdo"
                    tipoempresa = "6*"
            End Select



            vrnom = 1

            ' Two comma-terminated key lists shared by the whole walk: movement keys already
            ' examined, and entry numbers whose IVA01 records were already written.
            Dim mifrablevieja As New System.Text.StringBuilder
            Dim mifraanual As New System.Text.StringBuilder
            With ods
                ' Outer loop: each level-0 chart account matching the mode's pattern.
                .Filter("cuenta =" & tipoempresa & " and nivel =0", 0, 2000000000, "", "")
                .MoveFirst()
            End With
            Do While Not ods.Eof
                ' Inner loop: every extra movement whose cuenta equals this chart account's code
                ' from field 1.
                oExt.Filter("cuenta =" & Trim(ods.KField(1, 0)), 0, 2000000000, "", "")
                oExt.MoveFirst()
                Do While Not oExt.Eof
                    Dim mivieja As String
                    Dim miasi As String

                    ' Movement key from fields 3, 2 and 1, trimmed and concatenated; miasi keeps
                    ' field 3 alone for the IVA01 path.
                    mivieja = Trim(oExt.KField(3, 0)) + Trim(oExt.KField(2, 0)) + Trim(oExt.KField(1, 0))
                    miasi = Trim(oExt.KField(3, 0))

                    ' Comma-delimited membership test: prefixing both the list and the key with a
                    ' comma lets the first entry match too. E.g. list "K1,K2," becomes ",K1,K2,"
                    ' and the key ",K2," is found. A key is recorded only when field 8 is numeric,
                    ' so a movement with a non-numeric field 8 is passed over without blocking
                    ' later movements with the same key.
                    If InStr(1, "," & mifrablevieja.ToString, "," & mivieja & ",") = 0 Then
                        If IsNumeric(oExt.KField(8, 0)) Then
                            mifrablevieja.Append(mivieja + ",")
                            ' IVA01 records with the movement's date and entry number; whether any
                            ' exist decides between the direct extra path and the IVA01 path.
                            oFic.Filter("FECHA CONTABLE =" & oExt.KField(1, 0) & " and ASIENTO (DOC) CONTABLE =" & oExt.KField(3, 0), 0, 2000000000, "", "")

                            oFic.MoveFirst()
                            ' No IVA01 record: each extra row with the same date, entry and
                            ' account becomes one output row built from the movement itself, with
                            ' zero tax rates and quotas.
                            If oFic.RecordCount = 0 Then
                                osii.Filter("Fecha =" & oExt.KField(1, 0) & " and ASIENTO =" & oExt.KField(3, 0) & " and cuenta =" & oExt.KField(2, 0), 0, 2000000000, "", "")
                                osii.MoveFirst()
                                Do While Not osii.Eof

                                    nulolocal = nulolocal + 1
                                    Dim impo As Double
                                    ' Mode 0 writes field 6 negated, e.g. 250 becomes -250, and
                                    ' mode 1 writes it unchanged. The same value fills the
                                    ' computable amount, total and base columns.
                                    If AADMIN = 0 Then
                                        impo = CDbl(osii.KField(6, 0)) * -1
                                    Else
                                        impo = CDbl(osii.KField(6, 0))
                                    End If
                                    tipodenif = "F1"

                                    lineas.Append(ejercicio)

                                    lineas.Append(carasig)

                                    ' The period comes from GetPeriodoRetenciones on fields 3 and
                                    ' 1 of the row, unlike the IVA01 path, which copies field 38.
                                    Periodo = GetPeriodoRetenciones(osii.KField(3, 0), osii.KField(1, 0), Datosdir, Empresacn)

                                    lineas.Append(Periodo)
                                    lineas.Append(carasig)

                                    ' With more than one group, each row takes its group from
                                    ' field 14 of its own record, and an empty slot blanks both
                                    ' columns. With one group or none, pre and ej keep the
                                    ' principal values. Field 14 indexes the array through
                                    ' implicit conversion, so a non-numeric value throws.
                                    If gest > 1 Then
                                        If Trim(Elementosderetorno(osii.KField(14, 0))) <> "" Then
                                            pre = Mid(Trim(Elementosderetorno(osii.KField(14, 0))), 1, 1)
                                            ej = Mid(Trim(Elementosderetorno(osii.KField(14, 0))), 2)
                                        Else
                                            pre = ""
                                            ej = ""
                                        End If
                                    Else
                                        pre = pre
                                        ej = ej
                                    End If

                                    ' The Código column is left empty; pre goes under the first
                                    ' Tipo heading, and the first four characters of ej under the
                                    ' group heading.
                                    lineas.Append("")
                                    lineas.Append(carasig)


                                    lineas.Append(pre)
                                    lineas.Append(carasig)
                                    lineas.Append(Microsoft.VisualBasic.Left(ej, 4))
                                    lineas.Append(carasig)


                                    esinv = False
                                    tipodenif = "F1"
                                    ' The type comes from chart field 27; a blank value or one
                                    ' containing a NUL character falls back to the account code
                                    ' and logs a message. This path keeps the full text, while the
                                    ' IVA01 path cuts it to three characters.
                                    tipo = Trim(ods.KField(27, 0))

                                    If Trim(tipo) = "" Or InStr(tipo, Chr(0)) <> 0 Then
                                        tipo = ods.KField(1, 0)
                                        CifyTiposAdmitidos.Append("La cuenta " & ods.KField(1, 0) & " " & Trim(ods.KField(2, 0)) & " no tiene asignada el tipo de Ingreso/Gasto")
                                        CifyTiposAdmitidos.Append(Chr(10))

                                    End If


                                    ' Field 3 of the row is the key handed to DatosCliente, whose
                                    ' outputs tipodenif, nifx, nif, pais and tdoc are written
                                    ' below. A blank name falls back to GetTitulo on field 2.
                                    vrias = osii.KField(3, 0)

                                    Call DatosCliente(vrias, tipodenif, nifx, nif, pais, tdoc, ofd, oMov, CtaIva, Datosdir, Empresacn, Globaldatadir)
                                    If Trim(nifx) = "" Then
                                        nifx = GetTitulo(osii.KField(2, 0), Datosdir, Empresacn)
                                    End If

                                    lineas.Append(tipodenif)
                                    lineas.Append(carasig)
                                    lineas.Append(tipo)
                                    lineas.Append(carasig)

                                    lineas.Append(impo)
                                    lineas.Append(carasig)
                                    lineas.Append(osii.KField(1, 0))
                                    lineas.Append(carasig)
                                    lineas.Append(osii.KField(1, 0))
                                    lineas.Append(carasig)
                                    ' Both dates are field 1. Mode 0 then writes an empty field,
                                    ' field 22 cut to 20 characters and another empty field. Mode
                                    ' 1 writes five fields with field 22 second and the rest
                                    ' empty.
                                    Select Case AADMIN
                                        Case Is = 0
                                            lineas.Append("")
                                            lineas.Append(carasig)

                                            lineas.Append(Microsoft.VisualBasic.Left(Trim(osii.KField(22, 0)), 20))
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)

                                        Case 1
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append(Microsoft.VisualBasic.Left(Trim(osii.KField(22, 0)), 20))
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)

                                    End Select
                                    ' A document type that Val reads as 0, including empty or
                                    ' non-numeric text, defaults to "02".
                                    If Val(tdoc) = 0 Then
                                        tdoc = "02"
                                    End If
                                    lineas.Append(tdoc)
                                    lineas.Append(carasig)
                                    ' Country is cut to two characters and uppercased, e.g. "es"
                                    ' becomes "ES".
                                    lineas.Append(UCase(Microsoft.VisualBasic.Left(pais, 2)))
                                    lineas.Append(carasig)
                                    lineas.Append(nif)
                                    lineas.Append(carasig)

                                    lineas.Append(nifx)
                                    lineas.Append(carasig)
                                    lineas.Append("")
                                    lineas.Append(carasig)
                                    ' Empty key and classification columns, with more empties in
                                    ' mode 1 for its longer header.
                                    Select Case AADMIN
                                        Case Is = 0
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")

                                        Case 1
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                    End Select

                                    lineas.Append(carasig)
                                    lineas.Append(impo)
                                    lineas.Append(carasig)
                                    lineas.Append(impo)
                                    lineas.Append(carasig)

                                    ' Rates and quotas are written as zero on this path; mode 1
                                    ' has one extra zero for its deductible-quota column.
                                    lineas.Append("0")
                                    lineas.Append(carasig)
                                    lineas.Append("0")
                                    lineas.Append(carasig)
                                    If AADMIN = 1 Then
                                        lineas.Append("0")
                                        lineas.Append(carasig)
                                    End If
                                    lineas.Append("0")
                                    lineas.Append(carasig)
                                    lineas.Append("0")

                                    lineas.Append(carasig)
                                    lineas.Append("")
                                    lineas.Append(carasig)
                                    lineas.Append("")
                                    lineas.Append(carasig)
                                    lineas.Append("")
                                    lineas.Append(carasig)
                                    lineas.Append("")
                                    ' Values for selectors 13 and 29 come from GetDatoRetenciones
                                    ' with the row's field 1 and entry key; on this path both are
                                    ' written even when zero.
                                    impretencion = GetDatoRetenciones(13, osii.KField(1, 0), vrias, Datosdir, Empresacn, "")
                                    cuotaiva = GetDatoRetenciones(29, osii.KField(1, 0), vrias, Datosdir, Empresacn, "")


                                    lineas.Append(carasig)
                                    lineas.Append(impretencion)
                                    lineas.Append(carasig)
                                    lineas.Append(cuotaiva)
                                    lineas.Append(carasig)

                                    lineas.Append("")

                                    lineas.Append(vbLf)

                                    osii.MoveNext(True)
                                Loop

                            Else
                                ' Each entry number (field 3 alone) is handled once for the whole
                                ' report. A later movement with the same entry, even on another
                                ' account or date, does not write its IVA01 records again.
                                If InStr(1, "," & mifraanual.ToString, "," & miasi & ",") = 0 Then
                                    mifraanual.Append(miasi + ",")
                                    Dim estasifec As Boolean = False
                                    Do While Not oFic.Eof
                                        ' A record is left out only in mode 0, when its group line
                                        ' from TiposdIva (picked by field 7) starts with "I" and
                                        ' its account does not start with 430. Every other record
                                        ' is written.
                                        If (Mid(Trim(GruposEpigrafes(oFic.KField(7, 0))), 1, 1) = "I") And AADMIN = 0 And Mid(oFic.KField(1, 0), 1, 3) <> "430" Then
                                            esarmortizacion = False
                                        Else
                                            esarmortizacion = True
                                        End If

                                        If esarmortizacion Then 'No se declaran ni los cobros ni los pagos
                                            nulolocal = nulolocal + 1


                                            Dim tipomov As Integer
                                            ' Types F, G, K and L reverse the sign of every amount
                                            ' on the row. InStr on this literal also returns a
                                            ' position for an empty field or a substring such as
                                            ' "GK".
                                            If InStr("FGKL", oFic.KField(10, 0)) Then
                                                tipomov = -1
                                            Else
                                                tipomov = 1
                                            End If

                                            ' Worked example: fields 6=100, 17=21, 18=0 and 29=15
                                            ' with type F give base -100, quota -21, retention -15
                                            ' and total -100-21+0+15 = -106; any other type gives
                                            ' 106.
                                            baseimpo = oFic.KField(6, 0) * tipomov
                                            impbases = oFic.KField(17, 0) * tipomov
                                            impreten = oFic.KField(29, 0) * tipomov
                                            apor = baseimpo + impbases + oFic.KField(18, 0) * tipomov - impreten
                                            If CDbl(oFic.KField(23, 0)) = 0 Then
                                                cuoded = 0
                                            Else
                                                cuoded = oFic.KField(23, 0)
                                            End If

                                            cutes = oFic.KField(18, 0)
                                            tipodenif = "F1"

                                            'Registro de acuerdos
                                            lineas.Append(ejercicio)
                                            lineas.Append(carasig)

                                            ' The period is field 38 of the IVA01 record, written
                                            ' empty when blank.
                                            If Trim(oFic.KField(38, 0)) = "" Then
                                                lineas.Append("")
                                            Else
                                                lineas.Append(oFic.KField(38, 0))
                                            End If
                                            ' Here the per-record group comes from field 14 of the
                                            ' movement in oExt, not of the IVA01 record.
                                            If gest > 1 Then
                                                If Trim(Elementosderetorno(oExt.KField(14, 0))) <> "" Then
                                                    pre = Mid(Trim(Elementosderetorno(oExt.KField(14, 0))), 1, 1)
                                                    ej = Mid(Trim(Elementosderetorno(oExt.KField(14, 0))), 2)
                                                Else
                                                    pre = ""
                                                    ej = ""
                                                End If
                                            Else
                                                pre = pre
                                                ej = ej
                                            End If
                                            lineas.Append(carasig)
                                            lineas.Append("")
                                            lineas.Append(carasig)

                                            lineas.Append(pre)
                                            lineas.Append(carasig)
                                            lineas.Append(Microsoft.VisualBasic.Left(ej, 4))
                                            lineas.Append(carasig)

                                            esinv = False

                                            ' A non-zero field 35 looks up NSSII by ID and uses
                                            ' its field 12. An unmatched ID, a blank field 12 or a
                                            ' zero field 35 derives the type from the record's
                                            ' group line instead, through TipoOperacionEmitidas in
                                            ' mode 0 or TipoOperacionRecibidas in mode 1.
                                            If Val(oFic.KField(35, 0)) <> 0 Then
                                                ivai.Filter("ID =" & oFic.KField(35, 0), 0, 2000000000, "", "")
                                                ivai.MoveFirst()
                                                If ivai.RecordCount <> 0 Then
                                                    tipodenif = Trim(ivai.KField(12, 0))
                                                    If Trim(tipodenif) = "" Then
                                                        esinv = True
                                                    End If
                                                Else
                                                    esinv = True
                                                End If
                                            Else
                                                esinv = True
                                            End If

                                            If esinv = True Then
                                                If AADMIN = 0 Then
                                                    tipodenif = TipoOperacionEmitidas(GruposEpigrafes(oFic.KField(7, 0)), "", False)
                                                Else
                                                    tipodenif = TipoOperacionRecibidas(GruposEpigrafes(oFic.KField(7, 0)), nrego, oFic.KField(1, 0))
                                                End If
                                            End If


                                            Dim csii As Integer
                                            ' GetDatosCuentaPlan returns a flag for the record's
                                            ' account. A flag of 1 forces F2 over any type chosen
                                            ' above, and an F2 row leaves its identifier column
                                            ' empty.
                                            Call GetDatosCuentaPlan(Trim(oFic.KField(1, 0)), "", "", Datosdir, Empresacn, 0, 0, csii)
                                            If csii = 1 Then
                                                tipodenif = "F2"
                                            End If


                                            ' Same fallback as the direct path, but the type is
                                            ' first limited to three characters, e.g. "I01X"
                                            ' becomes "I01".
                                            tipo = Trim(ods.KField(27, 0))
                                            If Len(tipo) > 3 Then
                                                tipo = Mid(Trim(tipo), 1, 3)
                                            End If

                                            If Trim(tipo) = "" Or InStr(tipo, Chr(0)) <> 0 Then
                                                tipo = ods.KField(1, 0)
                                                CifyTiposAdmitidos.Append("La cuenta " & ods.KField(1, 0) & " " & Trim(ods.KField(2, 0)) & " no tiene asignada el tipo de Ingreso/Gasto")
                                                CifyTiposAdmitidos.Append(Chr(10))

                                            End If

                                            lineas.Append(tipodenif)
                                            lineas.Append(carasig)
                                            lineas.Append(tipo)
                                            lineas.Append(carasig)

                                            ' Base first, then field 11 as both issue and
                                            ' operation dates.
                                            lineas.Append(baseimpo)
                                            lineas.Append(carasig)
                                            lineas.Append(oFic.KField(11, 0))
                                            lineas.Append(carasig)
                                            lineas.Append(oFic.KField(11, 0))
                                            lineas.Append(carasig)
                                            ' Mode 0 writes fields 24 and 36 as separate
                                            ' 20-character columns. Mode 1 joins them with a
                                            ' space, cuts to 40 and trims, so "A" and "15" give "A
                                            ' 15", then pads four empty columns.
                                            Select Case AADMIN
                                                Case Is = 0
                                                    lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(24, 0)), 20))
                                                    lineas.Append(carasig)
                                                    lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(36, 0)), 20))
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                Case 1
                                                    lineas.Append(Trim(Microsoft.VisualBasic.Left(Trim(oFic.KField(24, 0)) & " " & Trim(oFic.KField(36, 0)), 40)))
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                            End Select

                                            ' Country and document type default to ES and 02. A
                                            ' record with a NIF in field 3 resolves them once
                                            ' through CompruebaEnDatosGLOBALES and caches them, so
                                            ' later records with the same NIF reuse the cached
                                            ' pair.
                                            tdoc = "02"

                                            pais = "ES"
                                            If Trim(oFic.KField(3, 0)) <> "" Then
                                                ' Case-insensitive plain substring search over the
                                                ' whole cache text.
                                                If InStr(UCase(mirecepcion.ToString), UCase(Trim(oFic.KField(3, 0)))) = 0 Then
                                                    Call CompruebaEnDatosGLOBALES(Trim(oFic.KField(3, 0)), "", "", "", pais, Globaldatadir, ofd, "", "", "", 0, "", tdoc, False)
                                                    mirecepcion.Append(Trim(oFic.KField(3, 0)) + "-" + Microsoft.VisualBasic.Left(pais, 2) + "-" + tdoc + "~")
                                                Else
                                                    ' Takes the cache text from the match up to the next
                                                    ' ~ and splits it on -, e.g. "X1-ES-02~" yields
                                                    ' country ES and type 02.
                                                    recepci = Mid(mirecepcion.ToString, InStr(UCase(mirecepcion.ToString), UCase(Trim(oFic.KField(3, 0)))))
                                                    recepci = Mid(recepci, 1, InStr(1, recepci, "~") - 1)
                                                    Dim iva() As String
                                                    iva = Split(recepci, "-")
                                                    pais = iva(1)
                                                    tdoc = iva(2)
                                                End If
                                                If Val(tdoc) = 0 Then
                                                    tdoc = "02"
                                                End If

                                            Else
                                                pais = "ES"
                                                tdoc = "02"
                                            End If


                                            lineas.Append(tdoc)
                                            lineas.Append(carasig)
                                            lineas.Append(UCase(Microsoft.VisualBasic.Left(pais, 2)))
                                            lineas.Append(carasig)
                                            ' F2 rows omit the identifier; otherwise the NIF is
                                            ' cut to 20 characters, and the name from field 2 to
                                            ' 40.
                                            If tipodenif = "F2" Then
                                                lineas.Append("")
                                            Else
                                                lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(3, 0)), 20))
                                            End If
                                            lineas.Append(carasig)
                                            lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(2, 0)), 40))
                                            lineas.Append(carasig)

                                            ' Field 25 equal to Z fills the operation-key column
                                            ' with 07; anything else leaves it empty.
                                            If oFic.KField(25, 0) = "Z" Then
                                                lineas.Append("07")
                                            Else
                                                lineas.Append("")
                                            End If
                                            lineas.Append(carasig)
                                            Select Case AADMIN
                                                Case Is = 0
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                Case 1
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                            End Select

                                            ' Total is apor, followed by the signed base, field 13
                                            ' as written, and the signed quota impbases.
                                            lineas.Append(carasig)
                                            lineas.Append(apor)
                                            lineas.Append(carasig)
                                            lineas.Append(baseimpo)

                                            lineas.Append(carasig)
                                            lineas.Append(oFic.KField(13, 0))
                                            lineas.Append(carasig)
                                            lineas.Append(impbases)
                                            lineas.Append(carasig)
                                            ' Only mode 1 has the deductible column. It is 0 under
                                            ' the simplified regime, otherwise field 23 when
                                            ' non-zero. When field 23 is zero, impbases minus zero
                                            ' writes the full quota, e.g. -21 for the example
                                            ' above.
                                            If AADMIN = 1 Then
                                                If esrecsimplificada Then
                                                    lineas.Append("0")
                                                    lineas.Append(carasig)
                                                Else
                                                    If CDbl(oFic.KField(23, 0)) <> 0 Then
                                                        lineas.Append(CDbl(oFic.KField(23, 0)))
                                                        lineas.Append(carasig)
                                                    Else
                                                        lineas.Append(impbases - oFic.KField(23, 0))
                                                        lineas.Append(carasig)
                                                    End If
                                                End If


                                            End If
                                            ' Field 14, then field 18 with the row's sign applied.
                                            lineas.Append(oFic.KField(14, 0))
                                            lineas.Append(carasig)
                                            lineas.Append((oFic.KField(18, 0) * tipomov))
                                            lineas.Append(carasig)
                                            ' Types V, W, X and Y write fields 26, 15 and 27 and
                                            ' field 28 cut to 34 characters; other types get four
                                            ' empty columns.
                                            If InStr("VWXY", oFic.KField(10, 0)) Then
                                                lineas.Append(oFic.KField(26, 0))
                                                lineas.Append(carasig)
                                                lineas.Append(oFic.KField(15, 0))
                                                lineas.Append(carasig)
                                                lineas.Append(oFic.KField(27, 0))
                                                lineas.Append(carasig)
                                                lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(28, 0)), 34))
                                            Else
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                            End If

                                            ' Selectors 13 and 29 are read with fields 21 and 8.
                                            ' Both are written only when the second is non-zero;
                                            ' otherwise both columns are 0.
                                            impretencion = GetDatoRetenciones(13, oFic.KField(21, 0), oFic.KField(8, 0), Datosdir, Empresacn, "")
                                            cuotaiva = GetDatoRetenciones(29, oFic.KField(21, 0), oFic.KField(8, 0), Datosdir, Empresacn, "")


                                            If cuotaiva <> 0 Then
                                                lineas.Append(carasig)
                                                lineas.Append(impretencion)
                                                lineas.Append(carasig)

                                                lineas.Append(cuotaiva)
                                            Else
                                                lineas.Append(carasig)
                                                lineas.Append("0")
                                                lineas.Append(carasig)

                                                lineas.Append("0")
                                            End If

                                            ' The last column, the agreement register, is left
                                            ' empty, and LF ends the row.
                                            lineas.Append(carasig)
                                            lineas.Append("")

                                            lineas.Append(vbLf)
                                            estasifec = False
                                            ' A second row follows only in mode 1: under the
                                            ' simplified regime with a non-zero quota, or when
                                            ' field 23 is non-zero and the uppercased type is one
                                            ' of S, T, A, G, L, V or X.
                                            If esrecsimplificada And AADMIN = 1 And impbases <> 0 Then
                                                estasifec = True
                                            ElseIf CDbl(oFic.KField(23, 0)) <> 0 And InStr(1, "STAGLVX", UCase(oFic.KField(10, 0))) <> 0 And AADMIN = 1 Then
                                                estasifec = True
                                            End If
                                            If estasifec Then
                                                ' The second row repeats year, period, group and
                                                ' tipodenif and carries only a concept and an
                                                ' amount. Every other column stays empty but keeps
                                                ' the first row's column count.
                                                nulolocal = nulolocal + 1
                                                lineas.Append(ejercicio)
                                                lineas.Append(carasig)
                                                If Trim(oFic.KField(38, 0)) = "" Then
                                                    lineas.Append("")
                                                Else
                                                    lineas.Append(oFic.KField(38, 0))
                                                End If
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)

                                                lineas.Append(pre)
                                                lineas.Append(carasig)
                                                lineas.Append(Microsoft.VisualBasic.Left(ej, 4))
                                                lineas.Append(carasig)

                                                esinv = False

                                                lineas.Append(tipodenif)
                                                lineas.Append(carasig)
                                                If AADMIN = 0 Then
                                                    lineas.Append("I05")
                                                    lineas.Append(carasig)
                                                    lineas.Append(oFic.KField(17, 0))
                                                Else
                                                    ' In mode 1 the amount is the quota left after field
                                                    ' 23, plus field 18; e.g. impbases 21, field 23 = 10
                                                    ' and field 18 = 0 give 11.
                                                    lineas.Append("G25")
                                                    lineas.Append(carasig)
                                                    lineas.Append(impbases - oFic.KField(23, 0) + oFic.KField(18, 0))
                                                End If

                                                lineas.Append(carasig)
                                                lineas.Append(oFic.KField(11, 0))
                                                lineas.Append(carasig)
                                                lineas.Append(oFic.KField(11, 0))
                                                lineas.Append(carasig)
                                                Select Case AADMIN
                                                    Case Is = 0
                                                        lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(24, 0)), 20))
                                                        lineas.Append(carasig)
                                                        lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(36, 0)), 20))
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                    Case 1
                                                        lineas.Append(Trim(Microsoft.VisualBasic.Left(Trim(oFic.KField(24, 0)) & " " & Trim(oFic.KField(36, 0)), 40)))
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                End Select

                                                ' Only mode 1 repeats document type, country, NIF
                                                ' and name; mode 0 leaves those four columns empty.
                                                If AADMIN = 1 Then
                                                    If Val(tdoc) = 0 Then
                                                        tdoc = "02"
                                                    End If
                                                    lineas.Append(tdoc)
                                                    lineas.Append(carasig)
                                                    lineas.Append(UCase(Microsoft.VisualBasic.Left(pais, 2)))
                                                    lineas.Append(carasig)
                                                    lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(3, 0)), 20))
                                                    lineas.Append(carasig)
                                                    lineas.Append(Microsoft.VisualBasic.Left(Trim(oFic.KField(2, 0)), 40))
                                                    lineas.Append(carasig)
                                                Else
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)

                                                End If

                                                If oFic.KField(25, 0) = "Z" Then
                                                    lineas.Append("")
                                                Else
                                                    lineas.Append("")
                                                End If
                                                lineas.Append(carasig)
                                                Select Case AADMIN
                                                    Case Is = 0
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                    Case 1
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")
                                                        lineas.Append(carasig)
                                                        lineas.Append("")

                                                End Select

                                                ' Padding for the remaining columns; the extra mode
                                                ' 1 empty lines up with the deductible column of the
                                                ' first row.
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                If AADMIN = 1 Then
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                End If
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                If InStr("VWXY", oFic.KField(10, 0)) Then
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                Else
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                    lineas.Append(carasig)
                                                    lineas.Append("")
                                                End If
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")
                                                lineas.Append(carasig)
                                                lineas.Append("")

                                                lineas.Append(vbLf)

                                            End If
                                        End If

                                        ' Next IVA01 record of the same date and entry.
                                        oFic.MoveNext(True)
                                    Loop
                                End If

                            End If
                        End If
                    End If
                    oExt.MoveNext(True)
                Loop
                esini = esini + 1

                ods.MoveNext(True)
            Loop


            ' Header and rows are joined by /~/, so a caller splits on that marker. With no
            ' qualifying records the result is the header followed by /~/.
            InformeRequerimientos = linea & "/~/" & lineas.ToString
            Exit Function
        Catch ex As Exception

        Finally
            ' Runs on every exit from the Try, including the early return for a missing principal
            ' group and after a caught exception.
            oFic.CloseDB()
            ofd.CloseDB()
            ivai.CloseDB()

            ods.CloseDB()
            oExt.CloseDB()
            oMov.CloseDB()
            osii.CloseDB()

        End Try
        ' Reached only after a caught exception, since both other paths exit earlier; the caller
        ' then gets an empty string with no message.
        InformeRequerimientos = ""

    End Function

End Module
