' Reads the IVA01 tax-book table for a date range, groups its lines into invoices and passes each
' finished invoice to IMPUESTOADDFACTURA, returning "OK" or a message. The filter string picks the
' issued or received book and its two date bounds. The table is sorted so that the lines of one
' invoice arrive next to each other. A running key, built from fields 24 and 36 plus the first
' part of field (20,6), is compared together with the NIF to decide when an invoice ends. Each
' accepted line becomes a DETIVAIGIC inside the open COLIVAIGIC. While reading, the method also
' writes back to the table: the invoice id from AsignaId goes into field 35, and today's date goes
' into field (20,1) when that field holds no valid date.
Imports System.Text
Imports System.Web
Imports NSFileControl4
Imports Newtonsoft.Json

Partial Public Class CNSII

    ''' <summary>
    ''' Filtro is expected as "EMITIDAS|from|to" or "RECIBIDAS|from|to", and both dates are pasted
    ''' as they are into the filter text of the table. LetrasBuscadas lists the book letters
    ''' accepted from field 10. Sberrores is not used here except to pass it on to
    ''' IMPUESTOADDFACTURA. The result is "OK", a text starting with "ERROR", or a notice for an
    ''' unsupported book option.
    ''' </summary>
    Public Function LeerLibroImpuestos(ByVal Filtro As String, ByVal LetrasBuscadas As String, ByRef Sberrores() As StringBuilder) As String
        ' The result starts empty and means success until the end, where an empty result becomes
        ' "OK"; any text set along the way is returned unchanged.
        LeerLibroImpuestos = ""
        Dim MyFilter As String() = Split(Filtro, "|")
        Dim FCliente As New NSFileControl4.NSFile
        ' COLIVAIGIC holds the invoice that is currently open, and DetalleIVA holds the tax line
        ' being built for it; both are replaced with new instances whenever a new invoice or line
        ' starts.
        Dim COLIVAIGIC As New COLIVAIGIC
        Dim DetalleIVA As New DETIVAIGIC
        ' NumFacturaActual is the key of the current line, NumFacturAnterior is the key of the
        ' open invoice (empty until the first accepted line), and IdSiiActual is the id shared by
        ' every line of the open invoice.
        Dim NumFacturaActual = ""
        Dim NumFacturAnterior = ""
        Dim IdSiiActual = ""
        ' MisFacturas receives the two halves of a "first|last" value in field (20,6).
        Dim MisFacturas As String()

        ' Cif and cifanterior hold the NIF of the current line and of the open invoice; a line
        ' joins the open invoice only when both its key and its NIF match.
        Dim Cif As String = ""
        Dim cifanterior As String = ""
        ' With fewer than three pipe-separated parts, for example "EMITIDAS|d1", the method
        ' returns before the table is opened, so there is nothing to close.
        If MyFilter.Length < 3 Then LeerLibroImpuestos = "ERROR FALTA PARÁMETROS DE FILTRO PARA LEER EL LIBRO DE IMPUESTOS" : Exit Function

        ' Opens the table into FCliente; every exit from inside the Try below goes through the
        ' Finally block that closes it.
        MainMenu.SharedSubs.OpenTable(FCliente, Empresa, "IVA01", DatosDir)

        Dim RecCount As Long = FCliente.RecordCount
        Try

            ' MyFilter(0) is compared exactly, so a lower-case "emitidas" falls into Case Else.
            Select Case MyFilter(0)
                Case "EMITIDAS"

                    ' Both date bounds are inclusive. The sort puts lines with the same invoice
                    ' number, series, NIF and tax type together, and the grouping below depends on
                    ' that order; without it, one invoice could be split into several groups.
                    FCliente.Filter("FECHA CONTABLE >= " & MyFilter(1) & " AND FECHA CONTABLE <=" & MyFilter(2), 0, 2000000000, "", "")

                    FCliente.Sort("FACTURA No.+SERIE FACTURAS+N.I.F.+TIPO IVA/IGIC")

                    FCliente.MoveFirst()

                Case "RECIBIDAS"
                    ' RECIBIDASFILTROPORASIENTO chooses whether received invoices are selected by
                    ' FECHA CONTABLE or by FECHA GRABACION.
                    If RECIBIDASFILTROPORASIENTO Then
                        FCliente.Filter("FECHA CONTABLE >= " & MyFilter(1) & " AND FECHA CONTABLE <=" & MyFilter(2), 0, 2000000000, "", "")
                    Else
                        FCliente.Filter("FECHA GRABACION >= " & MyFilter(1) & " AND FECHA GRABACION <=" & MyFilter(2), 0, 2000000000, "", "")
                    End If
                    FCliente.Sort("FACTURA No.+SERIE FACTURAS+N.I.F.+TIPO IVA/IGIC")
                    FCliente.MoveFirst()

                Case Else
                    ' The GoTo leaves the Try, so Finally still closes the table, and this notice
                    ' is returned instead of "OK".
                    LeerLibroImpuestos = "CNSII Webservice: Opción " & MyFilter(0) & " en desarollo"
                    GoTo FinLeerLibroImpuestos
            End Select

            ' Walks the filtered, sorted cursor once. Every path through the body ends at the
            ' MoveNext below.
            Do While Not FCliente.Eof

                ' A line with no tax type is kept, so that CrearColEmitidas reports it as a serious error.
                If Trim(FCliente.KField(7, 0)) = "" Or Trim(FCliente.KField(7, 0)) = "00" Then GoTo NextRegFC


NextRegFC:
                ' Se tiene en cuenta o no registro según letras del libro que está leyendo
                If UCase(Trim(FCliente.KField(10, 0))) = "" OrElse InStr(1, LetrasBuscadas, UCase(Trim(FCliente.KField(10, 0)))) = False Then GoTo RegFCNoValido

                ' A line whose field 38, which is later copied into IVAPRESENTACION, has any
                ' content is left out of the book and is not written back to.
                If Trim(FCliente.KField(38, 0)) <> "" Then GoTo RegFCNoValido
                ' An empty previous key means no invoice is open yet, so the first accepted line
                ' opens one.
                If NumFacturAnterior = "" Then

                    COLIVAIGIC = New COLIVAIGIC
                    COLIVAIGIC.IMPUESTONIF = Trim(FCliente.KField(3, 0))
                    ' The outer Trim drops the joining space when field 24 is empty. For example,
                    ' field 24 "A" and field 36 "123" give "A 123". With field (20,6) set to
                    ' "500|510", the key becomes "A 123 500" and the end of the summary range
                    ' becomes "A 123 500 510".
                    NumFacturaActual = Trim(FCliente.KField(24, 0) & " " & Trim(FCliente.KField(36, 0)))
                    If Trim(FCliente.KField(20, 6)) <> "" Then

                        ' A non-zero InStr counts as True. Without a pipe, the whole of field
                        ' (20,6) is appended to the key and the summary range end is cleared.
                        If InStr(FCliente.KField(20, 6), "|") Then
                            MisFacturas = Split(FCliente.KField(20, 6), "|")
                            NumFacturaActual &= " " & Trim(MisFacturas(0))
                            COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN = NumFacturaActual & " " & Trim(MisFacturas(1))
                        Else
                            NumFacturaActual &= " " & Trim(FCliente.KField(20, 6))
                            COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN = ""
                        End If
                    End If
                    ' The key and NIF are kept so that the following lines of the same invoice can
                    ' be recognised.
                    NumFacturAnterior = NumFacturaActual
                    cifanterior = Trim(FCliente.KField(3, 0))
                    COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISOR = NumFacturaActual
                    COLIVAIGIC.IMPUESTOFECHAFACTURA = FCliente.KField(11, 0)
                    COLIVAIGIC.IMPUESTONOMBRE = Trim(FCliente.KField(2, 0))

                    ' IdSiiActual is still empty here, as it is for every new invoice further
                    ' down. The value AsignaId returns becomes the id of the invoice and of each
                    ' of its detail lines.
                    IdSiiActual = AsignaId(IdSiiActual)
                    COLIVAIGIC.IDSII = IdSiiActual
                    DetalleIVA = New DETIVAIGIC
                    ' Each value is trimmed and has any NUL characters removed before it is copied
                    ' into the detail.
                    DetalleIVA.IVACLIENTEPROVEEDOR = Replace(Trim(FCliente.KField(1, 0)), Chr(0), "")
                    DetalleIVA.IVABASE = Replace(Trim(FCliente.KField(6, 0)), Chr(0), "")
                    DetalleIVA.IVATIPOIVAIGIC = Replace(Trim(FCliente.KField(7, 0)), Chr(0), "")
                    DetalleIVA.IVAPRORRATA = Replace(Trim(FCliente.KField(16, 0)), Chr(0), "")
                    DetalleIVA.IVAASIENTODOCCONTABLE = Replace(Trim(FCliente.KField(8, 0)), Chr(0), "")
                    DetalleIVA.IVACUENTAIVA = Replace(Trim(FCliente.KField(9, 0)), Chr(0), "")
                    DetalleIVA.IVASRTC = Replace(UCase(Trim(FCliente.KField(10, 0))), Chr(0), "")
                    DetalleIVA.IVANUMERODEORDEN = Replace(Trim(FCliente.KField(12, 0)), Chr(0), "")
                    DetalleIVA.IVAPORCIVAIGIC = Replace(Trim(FCliente.KField(13, 0)), Chr(0), "")
                    DetalleIVA.IVARE = Replace(Trim(FCliente.KField(14, 0)), Chr(0), "")
                    DetalleIVA.IVATOTAL = Replace(Trim(FCliente.KField(15, 0)), Chr(0), "")
                    DetalleIVA.IVACUOTAIVAIGIC = Replace(Trim(FCliente.KField(17, 0)), Chr(0), "")
                    DetalleIVA.IVACUOTARE = Replace(Trim(FCliente.KField(18, 0)), Chr(0), "")
                    DetalleIVA.IVAPUNTEO = Replace(Trim(FCliente.KField(19, 0)), Chr(0), "")
                    DetalleIVA.IVAFECHACONTABLE = Replace(Trim(FCliente.KField(21, 0)), Chr(0), "")
                    DetalleIVA.IVAREFERENCIA = Replace(Trim(FCliente.KField(22, 0)), Chr(0), "")
                    DetalleIVA.IVACUOTAPRORATA = Replace(Trim(FCliente.KField(23, 0)), Chr(0), "")
                    DetalleIVA.IVASERIEFACTURAS = Replace(Trim(FCliente.KField(24, 0)), Chr(0), "")
                    DetalleIVA.IVACLAVEOPERACION = Replace(Trim(FCliente.KField(25, 0)), Chr(0), "")
                    ' A payment date that is not a valid date is left unset on the detail rather
                    ' than copied.
                    If IsDate(FCliente.KField(26, 0)) Then
                        DetalleIVA.IVAFECHACOBRO = Replace(Trim(FCliente.KField(26, 0)), Chr(0), "")
                    End If
                    DetalleIVA.IVAMEDIODECOBRO = Replace(Trim(FCliente.KField(27, 0)), Chr(0), "")
                    DetalleIVA.IVADESCRIPCIONCOBRO = Replace(Trim(FCliente.KField(28, 0)), Chr(0), "")
                    DetalleIVA.IVARETENCION = Replace(Trim(FCliente.KField(29, 0)), Chr(0), "")
                    DetalleIVA.IVAESPECIAL = Replace(Trim(FCliente.KField(30, 0)), Chr(0), "")
                    DetalleIVA.IVALIQUIDO = Replace(Trim(FCliente.KField(31, 0)), Chr(0), "")
                    DetalleIVA.IVAORIGENPRORRATA = Replace(Trim(FCliente.KField(32, 0)), Chr(0), "")
                    DetalleIVA.IVACODIGOSII = Replace(Trim(FCliente.KField(33, 0)), Chr(0), "")
                    DetalleIVA.IVADESCDOCUMENTO = Replace(Trim(FCliente.KField(34, 0)), Chr(0), "")
                    ' Field 35 is rewritten only when it differs from the invoice id, which avoids
                    ' an Edit/Update when the row already holds that id; in both branches the
                    ' detail ends up with the same value.
                    If Trim(FCliente.KField(35, 0)) <> IdSiiActual Then
                        FCliente.Edit()
                        FCliente.KField(35, 0) = IdSiiActual
                        FCliente.Update()
                        DetalleIVA.IVAIDSII = IdSiiActual
                    Else
                        DetalleIVA.IVAIDSII = Replace(Trim(FCliente.KField(35, 0)), Chr(0), "")
                    End If
                    DetalleIVA.IVAFACTURARECTDUA = Replace(Trim(FCliente.KField(37, 0)), Chr(0), "")
                    DetalleIVA.IVAPRESENTACION = Replace(Trim(FCliente.KField(38, 0)), Chr(0), "")
                    DetalleIVA.IVAPAIS = Replace(Trim(FCliente.KField(20, 0)), Chr(0), "")
                    ' A line without a valid date in field (20,1) is stamped with today's date as
                    ' dd/MM/yy and saved before the field is copied into IVAFECHAGRABACION.
                    If Not IsDate(FCliente.KField(20, 1)) Then
                        FCliente.Edit()
                        FCliente.KField(20, 1) = Format(Now, "dd/MM/yy")
                        FCliente.Update()
                    End If
                    DetalleIVA.IVAFECHAGRABACION = Replace(Trim(FCliente.KField(20, 1)), Chr(0), "")
                    DetalleIVA.IVACARGAIMPOSITIVA = Replace(Trim(FCliente.KField(20, 2)), Chr(0), "")
                    DetalleIVA.IVACUOTARECARGOMINORISTA = Replace(Trim(FCliente.KField(20, 3)), Chr(0), "")
                    DetalleIVA.IVAPORCENTAJEREAGYP = Replace(Trim(FCliente.KField(20, 4)), Chr(0), "")
                    DetalleIVA.IVAIMPORTEREAGYP = Replace(Trim(FCliente.KField(20, 5)), Chr(0), "")
                    DetalleIVA.IVAFACTURASRESUMEN = Replace(Trim(FCliente.KField(20, 6)), Chr(0), "")
                    DetalleIVA.IVAMARCA = Replace(Trim(FCliente.KField(20, 7)), Chr(0), "")
                    DetalleIVA.IVAPAGOANTICIPADOART25 = Replace(Trim(FCliente.KField(20, 8)), Chr(0), "")
                    DetalleIVA.IVATIPOBIENART25 = Replace(Trim(FCliente.KField(20, 9)), Chr(0), "")
                    DetalleIVA.IVAFECHAMF = Replace(Trim(FCliente.KField(20, 10)), Chr(0), "")
                    DetalleIVA.IVATIPODOCART25 = Replace(Trim(FCliente.KField(20, 11)), Chr(0), "")
                    DetalleIVA.IVANUMPROTOCOLO = Replace(Trim(FCliente.KField(20, 12)), Chr(0), "")
                    DetalleIVA.IVAAPENOMNOTARIO = Replace(Trim(FCliente.KField(20, 13)), Chr(0), "")
                    ' For book letters F, G, K or L the amount fields are negated, so a base of
                    ' 100 becomes -100; percentages and the other fields keep their values. The
                    ' test is a substring match, so a multi-letter value such as "FG" also
                    ' matches.
                    If InStr("FGKL", DetalleIVA.IVASRTC) Then
                        DetalleIVA.IVABASE = DetalleIVA.IVABASE * -1
                        DetalleIVA.IVATOTAL = DetalleIVA.IVATOTAL * -1
                        DetalleIVA.IVACUOTAIVAIGIC = DetalleIVA.IVACUOTAIVAIGIC * -1
                        DetalleIVA.IVACUOTARE = DetalleIVA.IVACUOTARE * -1
                        DetalleIVA.IVACUOTAPRORATA = DetalleIVA.IVACUOTAPRORATA * -1
                        DetalleIVA.IVACARGAIMPOSITIVA = DetalleIVA.IVACARGAIMPOSITIVA * -1
                        DetalleIVA.IVACUOTARECARGOMINORISTA = DetalleIVA.IVACUOTARECARGOMINORISTA * -1
                        DetalleIVA.IVAIMPORTEREAGYP = DetalleIVA.IVAIMPORTEREAGYP * -1
                    End If
                    ' The detail is attached to the open invoice. The invoice itself is passed on
                    ' only when a later key change, or the end of the loop, closes it.
                    COLIVAIGIC.IMPUESTODETALLES.Add(DetalleIVA)
                Else
                    ' Later lines rebuild the key in the same way but leave the summary range end
                    ' alone, because it is not yet known whether they start a new invoice.
                    NumFacturaActual = ""
                    NumFacturaActual = Trim(FCliente.KField(24, 0) & " " & Trim(FCliente.KField(36, 0)))
                    If Trim(FCliente.KField(20, 6)) <> "" Then

                        If InStr(FCliente.KField(20, 6), "|") Then
                            MisFacturas = Split(FCliente.KField(20, 6), "|")
                            NumFacturaActual &= " " & Trim(MisFacturas(0))
                        Else
                            NumFacturaActual &= " " & Trim(FCliente.KField(20, 6))

                        End If
                    End If
                    Cif = Trim(FCliente.KField(3, 0))
                    ' The same key and the same NIF mean another tax line of the open invoice, for
                    ' example a second rate on one invoice. The detail is built exactly as in the
                    ' first branch and reuses IdSiiActual. The three detail-building blocks are
                    ' copies of one another, so a change to one has to be repeated in the other
                    ' two.
                    If NumFacturAnterior = NumFacturaActual And Cif = cifanterior Then

                        DetalleIVA = New DETIVAIGIC
                        DetalleIVA.IVACLIENTEPROVEEDOR = Replace(Trim(FCliente.KField(1, 0)), Chr(0), "")
                        DetalleIVA.IVABASE = Replace(Trim(FCliente.KField(6, 0)), Chr(0), "")
                        DetalleIVA.IVATIPOIVAIGIC = Replace(Trim(FCliente.KField(7, 0)), Chr(0), "")
                        DetalleIVA.IVAPRORRATA = Replace(Trim(FCliente.KField(16, 0)), Chr(0), "")
                        DetalleIVA.IVAASIENTODOCCONTABLE = Replace(Trim(FCliente.KField(8, 0)), Chr(0), "")
                        DetalleIVA.IVACUENTAIVA = Replace(Trim(FCliente.KField(9, 0)), Chr(0), "")
                        DetalleIVA.IVASRTC = Replace(UCase(Trim(FCliente.KField(10, 0))), Chr(0), "")
                        DetalleIVA.IVANUMERODEORDEN = Replace(Trim(FCliente.KField(12, 0)), Chr(0), "")
                        DetalleIVA.IVAPORCIVAIGIC = Replace(Trim(FCliente.KField(13, 0)), Chr(0), "")
                        DetalleIVA.IVARE = Replace(Trim(FCliente.KField(14, 0)), Chr(0), "")
                        DetalleIVA.IVATOTAL = Replace(Trim(FCliente.KField(15, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTAIVAIGIC = Replace(Trim(FCliente.KField(17, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTARE = Replace(Trim(FCliente.KField(18, 0)), Chr(0), "")
                        DetalleIVA.IVAPUNTEO = Replace(Trim(FCliente.KField(19, 0)), Chr(0), "")
                        DetalleIVA.IVAFECHACONTABLE = Replace(Trim(FCliente.KField(21, 0)), Chr(0), "")
                        DetalleIVA.IVAREFERENCIA = Replace(Trim(FCliente.KField(22, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTAPRORATA = Replace(Trim(FCliente.KField(23, 0)), Chr(0), "")
                        DetalleIVA.IVASERIEFACTURAS = Replace(Trim(FCliente.KField(24, 0)), Chr(0), "")
                        DetalleIVA.IVACLAVEOPERACION = Replace(Trim(FCliente.KField(25, 0)), Chr(0), "")
                        If IsDate(FCliente.KField(26, 0)) Then
                            DetalleIVA.IVAFECHACOBRO = Replace(Trim(FCliente.KField(26, 0)), Chr(0), "")
                        End If
                        DetalleIVA.IVAMEDIODECOBRO = Replace(Trim(FCliente.KField(27, 0)), Chr(0), "")
                        DetalleIVA.IVADESCRIPCIONCOBRO = Replace(Trim(FCliente.KField(28, 0)), Chr(0), "")
                        DetalleIVA.IVARETENCION = Replace(Trim(FCliente.KField(29, 0)), Chr(0), "")
                        DetalleIVA.IVAESPECIAL = Replace(Trim(FCliente.KField(30, 0)), Chr(0), "")
                        DetalleIVA.IVALIQUIDO = Replace(Trim(FCliente.KField(31, 0)), Chr(0), "")
                        DetalleIVA.IVAORIGENPRORRATA = Replace(Trim(FCliente.KField(32, 0)), Chr(0), "")
                        DetalleIVA.IVACODIGOSII = Replace(Trim(FCliente.KField(33, 0)), Chr(0), "")
                        DetalleIVA.IVADESCDOCUMENTO = Replace(Trim(FCliente.KField(34, 0)), Chr(0), "")
                        If Trim(FCliente.KField(35, 0)) <> IdSiiActual Then
                            FCliente.Edit()
                            FCliente.KField(35, 0) = IdSiiActual
                            FCliente.Update()
                            DetalleIVA.IVAIDSII = IdSiiActual
                        Else
                            DetalleIVA.IVAIDSII = Replace(Trim(FCliente.KField(35, 0)), Chr(0), "")
                        End If
                        DetalleIVA.IVAFACTURARECTDUA = Replace(Trim(FCliente.KField(37, 0)), Chr(0), "")
                        DetalleIVA.IVAPRESENTACION = Replace(Trim(FCliente.KField(38, 0)), Chr(0), "")
                        DetalleIVA.IVAPAIS = Replace(Trim(FCliente.KField(20, 0)), Chr(0), "")
                        If Not IsDate(FCliente.KField(20, 1)) Then
                            FCliente.Edit()
                            FCliente.KField(20, 1) = Format(Now, "dd/MM/yy")
                            FCliente.Update()
                        End If
                        DetalleIVA.IVAFECHAGRABACION = Replace(Trim(FCliente.KField(20, 1)), Chr(0), "")
                        DetalleIVA.IVACARGAIMPOSITIVA = Replace(Trim(FCliente.KField(20, 2)), Chr(0), "")
                        DetalleIVA.IVACUOTARECARGOMINORISTA = Replace(Trim(FCliente.KField(20, 3)), Chr(0), "")
                        DetalleIVA.IVAPORCENTAJEREAGYP = Replace(Trim(FCliente.KField(20, 4)), Chr(0), "")
                        DetalleIVA.IVAIMPORTEREAGYP = Replace(Trim(FCliente.KField(20, 5)), Chr(0), "")
                        DetalleIVA.IVAFACTURASRESUMEN = Replace(Trim(FCliente.KField(20, 6)), Chr(0), "")
                        DetalleIVA.IVAMARCA = Replace(Trim(FCliente.KField(20, 7)), Chr(0), "")
                        DetalleIVA.IVAPAGOANTICIPADOART25 = Replace(Trim(FCliente.KField(20, 8)), Chr(0), "")
                        DetalleIVA.IVATIPOBIENART25 = Replace(Trim(FCliente.KField(20, 9)), Chr(0), "")
                        DetalleIVA.IVAFECHAMF = Replace(Trim(FCliente.KField(20, 10)), Chr(0), "")
                        DetalleIVA.IVATIPODOCART25 = Replace(Trim(FCliente.KField(20, 11)), Chr(0), "")
                        DetalleIVA.IVANUMPROTOCOLO = Replace(Trim(FCliente.KField(20, 12)), Chr(0), "")
                        DetalleIVA.IVAAPENOMNOTARIO = Replace(Trim(FCliente.KField(20, 13)), Chr(0), "")
                        If InStr("FGKL", DetalleIVA.IVASRTC) Then
                            DetalleIVA.IVABASE = DetalleIVA.IVABASE * -1
                            DetalleIVA.IVATOTAL = DetalleIVA.IVATOTAL * -1
                            DetalleIVA.IVACUOTAIVAIGIC = DetalleIVA.IVACUOTAIVAIGIC * -1
                            DetalleIVA.IVACUOTARE = DetalleIVA.IVACUOTARE * -1
                            DetalleIVA.IVACUOTAPRORATA = DetalleIVA.IVACUOTAPRORATA * -1
                            DetalleIVA.IVACARGAIMPOSITIVA = DetalleIVA.IVACARGAIMPOSITIVA * -1
                            DetalleIVA.IVACUOTARECARGOMINORISTA = DetalleIVA.IVACUOTARECARGOMINORISTA * -1
                            DetalleIVA.IVAIMPORTEREAGYP = DetalleIVA.IVAIMPORTEREAGYP * -1
                        End If
                        COLIVAIGIC.IMPUESTODETALLES.Add(DetalleIVA)
                    Else
                        ' A different key or NIF closes the open invoice: it is passed with its
                        ' key and Sberrores to IMPUESTOADDFACTURA, and a new COLIVAIGIC is then
                        ' started from the current line.
                        IMPUESTOADDFACTURA(COLIVAIGIC, NumFacturAnterior, Sberrores)

                        COLIVAIGIC = New COLIVAIGIC
                        COLIVAIGIC.IMPUESTONIF = Trim(FCliente.KField(3, 0))
                        COLIVAIGIC.IMPUESTONOMBRE = Trim(FCliente.KField(2, 0))
                        NumFacturaActual = ""
                        NumFacturaActual = Trim(FCliente.KField(24, 0) & " " & Trim(FCliente.KField(36, 0)))
                        If Trim(FCliente.KField(20, 6)) <> "" Then

                            If InStr(FCliente.KField(20, 6), "|") Then
                                MisFacturas = Split(FCliente.KField(20, 6), "|")
                                NumFacturaActual &= " " & Trim(MisFacturas(0))
                                COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN = NumFacturaActual & " " & Trim(MisFacturas(1))
                            Else
                                NumFacturaActual &= " " & Trim(FCliente.KField(20, 6))
                                COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN = ""
                            End If
                        End If
                        NumFacturAnterior = NumFacturaActual
                        cifanterior = Trim(FCliente.KField(3, 0))
                        COLIVAIGIC.IMPUESTONUMSERIEFACTURAEMISOR = NumFacturaActual
                        COLIVAIGIC.IMPUESTOFECHAFACTURA = FCliente.KField(11, 0)
                        ' AsignaId is called with an empty value, as it is for the first invoice,
                        ' so the new invoice does not start from the previous invoice's id.
                        IdSiiActual = ""
                        IdSiiActual = AsignaId(IdSiiActual)
                        COLIVAIGIC.IDSII = IdSiiActual
                        DetalleIVA = New DETIVAIGIC
                        DetalleIVA.IVACLIENTEPROVEEDOR = Replace(Trim(FCliente.KField(1, 0)), Chr(0), "")
                        DetalleIVA.IVABASE = Replace(Trim(FCliente.KField(6, 0)), Chr(0), "")
                        DetalleIVA.IVATIPOIVAIGIC = Replace(Trim(FCliente.KField(7, 0)), Chr(0), "")
                        DetalleIVA.IVAPRORRATA = Replace(Trim(FCliente.KField(16, 0)), Chr(0), "")
                        DetalleIVA.IVAASIENTODOCCONTABLE = Replace(Trim(FCliente.KField(8, 0)), Chr(0), "")
                        DetalleIVA.IVACUENTAIVA = Replace(Trim(FCliente.KField(9, 0)), Chr(0), "")
                        DetalleIVA.IVASRTC = Replace(UCase(Trim(FCliente.KField(10, 0))), Chr(0), "")
                        DetalleIVA.IVANUMERODEORDEN = Replace(Trim(FCliente.KField(12, 0)), Chr(0), "")
                        DetalleIVA.IVAPORCIVAIGIC = Replace(Trim(FCliente.KField(13, 0)), Chr(0), "")
                        DetalleIVA.IVARE = Replace(Trim(FCliente.KField(14, 0)), Chr(0), "")
                        DetalleIVA.IVATOTAL = Replace(Trim(FCliente.KField(15, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTAIVAIGIC = Replace(Trim(FCliente.KField(17, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTARE = Replace(Trim(FCliente.KField(18, 0)), Chr(0), "")
                        DetalleIVA.IVAPUNTEO = Replace(Trim(FCliente.KField(19, 0)), Chr(0), "")
                        DetalleIVA.IVAFECHACONTABLE = Replace(Trim(FCliente.KField(21, 0)), Chr(0), "")
                        DetalleIVA.IVAREFERENCIA = Replace(Trim(FCliente.KField(22, 0)), Chr(0), "")
                        DetalleIVA.IVACUOTAPRORATA = Replace(Trim(FCliente.KField(23, 0)), Chr(0), "")
                        DetalleIVA.IVASERIEFACTURAS = Replace(Trim(FCliente.KField(24, 0)), Chr(0), "")
                        DetalleIVA.IVACLAVEOPERACION = Replace(Trim(FCliente.KField(25, 0)), Chr(0), "")
                        If IsDate(FCliente.KField(26, 0)) Then
                            DetalleIVA.IVAFECHACOBRO = Replace(Trim(FCliente.KField(26, 0)), Chr(0), "")
                        End If
                        DetalleIVA.IVAMEDIODECOBRO = Replace(Trim(FCliente.KField(27, 0)), Chr(0), "")
                        DetalleIVA.IVADESCRIPCIONCOBRO = Replace(Trim(FCliente.KField(28, 0)), Chr(0), "")
                        DetalleIVA.IVARETENCION = Replace(Trim(FCliente.KField(29, 0)), Chr(0), "")
                        DetalleIVA.IVAESPECIAL = Replace(Trim(FCliente.KField(30, 0)), Chr(0), "")
                        DetalleIVA.IVALIQUIDO = Replace(Trim(FCliente.KField(31, 0)), Chr(0), "")
                        DetalleIVA.IVAORIGENPRORRATA = Replace(Trim(FCliente.KField(32, 0)), Chr(0), "")
                        DetalleIVA.IVACODIGOSII = Replace(Trim(FCliente.KField(33, 0)), Chr(0), "")
                        DetalleIVA.IVADESCDOCUMENTO = Replace(Trim(FCliente.KField(34, 0)), Chr(0), "")
                        If Trim(FCliente.KField(35, 0)) <> IdSiiActual Then
                            FCliente.Edit()
                            FCliente.KField(35, 0) = IdSiiActual
                            FCliente.Update()
                            DetalleIVA.IVAIDSII = IdSiiActual
                        Else
                            DetalleIVA.IVAIDSII = Replace(Trim(FCliente.KField(35, 0)), Chr(0), "")
                        End If
                        DetalleIVA.IVAFACTURARECTDUA = Replace(Trim(FCliente.KField(37, 0)), Chr(0), "")
                        DetalleIVA.IVAPRESENTACION = Replace(Trim(FCliente.KField(38, 0)), Chr(0), "")
                        DetalleIVA.IVAPAIS = Replace(Trim(FCliente.KField(20, 0)), Chr(0), "")
                        If Not IsDate(FCliente.KField(20, 1)) Then
                            FCliente.Edit()
                            FCliente.KField(20, 1) = Format(Now, "dd/MM/yy")
                            FCliente.Update()
                        End If
                        DetalleIVA.IVAFECHAGRABACION = Replace(Trim(FCliente.KField(20, 1)), Chr(0), "")
                        DetalleIVA.IVACARGAIMPOSITIVA = Replace(Trim(FCliente.KField(20, 2)), Chr(0), "")
                        DetalleIVA.IVACUOTARECARGOMINORISTA = Replace(Trim(FCliente.KField(20, 3)), Chr(0), "")
                        DetalleIVA.IVAPORCENTAJEREAGYP = Replace(Trim(FCliente.KField(20, 4)), Chr(0), "")
                        DetalleIVA.IVAIMPORTEREAGYP = Replace(Trim(FCliente.KField(20, 5)), Chr(0), "")
                        DetalleIVA.IVAFACTURASRESUMEN = Replace(Trim(FCliente.KField(20, 6)), Chr(0), "")
                        DetalleIVA.IVAMARCA = Replace(Trim(FCliente.KField(20, 7)), Chr(0), "")
                        DetalleIVA.IVAPAGOANTICIPADOART25 = Replace(Trim(FCliente.KField(20, 8)), Chr(0), "")
                        DetalleIVA.IVATIPOBIENART25 = Replace(Trim(FCliente.KField(20, 9)), Chr(0), "")
                        DetalleIVA.IVAFECHAMF = Replace(Trim(FCliente.KField(20, 10)), Chr(0), "")
                        DetalleIVA.IVATIPODOCART25 = Replace(Trim(FCliente.KField(20, 11)), Chr(0), "")
                        DetalleIVA.IVANUMPROTOCOLO = Replace(Trim(FCliente.KField(20, 12)), Chr(0), "")
                        DetalleIVA.IVAAPENOMNOTARIO = Replace(Trim(FCliente.KField(20, 13)), Chr(0), "")
                        If InStr("FGKL", DetalleIVA.IVASRTC) Then
                            DetalleIVA.IVABASE = DetalleIVA.IVABASE * -1
                            DetalleIVA.IVATOTAL = DetalleIVA.IVATOTAL * -1
                            DetalleIVA.IVACUOTAIVAIGIC = DetalleIVA.IVACUOTAIVAIGIC * -1
                            DetalleIVA.IVACUOTARE = DetalleIVA.IVACUOTARE * -1
                            DetalleIVA.IVACUOTAPRORATA = DetalleIVA.IVACUOTAPRORATA * -1
                            DetalleIVA.IVACARGAIMPOSITIVA = DetalleIVA.IVACARGAIMPOSITIVA * -1
                            DetalleIVA.IVACUOTARECARGOMINORISTA = DetalleIVA.IVACUOTARECARGOMINORISTA * -1
                            DetalleIVA.IVAIMPORTEREAGYP = DetalleIVA.IVAIMPORTEREAGYP * -1
                        End If
                        COLIVAIGIC.IMPUESTODETALLES.Add(DetalleIVA)
                    End If
                End If
' Skipped lines jump here so that the cursor still advances; without this, the loop would keep
' rereading the same line.
RegFCNoValido:
                FCliente.MoveNext(True)
            Loop
            If FCliente.Eof Then
                ' The last open invoice has no following key change, so it is closed here. An
                ' empty key means no line was accepted, and nothing is added.
                If NumFacturaActual <> "" Then

                    IMPUESTOADDFACTURA(COLIVAIGIC, NumFacturAnterior, Sberrores)

                End If

            End If
            ' Jumping out of the Try still runs Finally, which closes the table.
            GoTo FinLeerLibroImpuestos


        Catch ex As Exception
            ' Any exception, including one raised while writing fields back, ends the read.
            ' Invoices already passed to IMPUESTOADDFACTURA stay passed, and the invoice that was
            ' still open is not added.
            LeerLibroImpuestos = "ERROR " & ex.Message
        Finally
            ' Runs on every way out of the Try: normal end, error or unsupported option.
            FCliente.CloseDB()
        End Try
FinLeerLibroImpuestos:
        ' Only an untouched result becomes "OK", so error texts and the unsupported-option notice
        ' reach the caller as they are.
        If LeerLibroImpuestos = "" Then LeerLibroImpuestos = "OK"
        LeerLibroImpuestos = LeerLibroImpuestos
    End Function
End Class
