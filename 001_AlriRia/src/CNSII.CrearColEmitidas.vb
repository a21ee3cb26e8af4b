' Turns the IVA/IGIC ledger (ELLIBROIVAIGIC) into issued-invoice records for the SII. For each
' ledger invoice it builds one COLEMITIDAS header and one DETEMITIDAS breakdown from the invoice's
' tax lines, then passes the header to COLEMADDEMITIDA. Invoices whose first line carries a
' recipient-settled key are skipped unless the client account matches a CuentasRepercutido prefix.
' Helper methods of the class assign keys, the counterparty, the breakdown and the
' rectified-invoice data, and they share the Clave, Regimen and amount locals passed to them. Each
' problem goes to one of three builders by severity and to the invoice's incidencias text, and it
' raises COLEM00ESTADOFACTURA.
Partial Public Class CNSII
    ''' <summary>
    ''' Sberrores needs at least three builders: index 0 takes AVISO lines, index 1 ERROR lines and
    ''' index 2 ERROR GRAVE lines, each prefixed by the tab-separated Linea. Returns "OK" after the
    ''' last invoice, or the exception message if any step throws. Invoices already passed to
    ''' COLEMADDEMITIDA before a failure are not undone here.
    ''' </summary>
    Function CrearColEmitidas(ByRef Sberrores As System.Text.StringBuilder()) As String
        Dim ErrorFactura As Long
        Dim TotalCuotaDeducible As Double
        Dim CuotaIva As Double
        Dim IvaBase As Double
        Dim IvaTotal As Double
        Dim ImpTotalRet As Double
        Dim COLEM As New COLEMITIDAS
        Dim DetEm As New DETEMITIDAS
        Dim Clave1 As String = ""
        Dim Clave2 As String = ""
        Dim Clave3 As String = ""
        Dim Linea As String = ""
        Dim Mensaje As String = ""
        Dim ClaveTrasc1 As String = ""
        Dim ClaveTrasc2 As String = ""
        Dim ClaveTrasc3 As String = ""
        Dim ClaveRegimenIva As String = ""
        Dim ClaveRegimen2Iva As String = ""
        Dim ClaveRegimen3Iva As String = ""
        Dim NumRegistroAcuerdo As String = ""
        Dim Clavep3 As String = ""
        Dim TipoIDContraparte As String = ""
        Dim PaisContraparte As String = ""
        Dim FechaFacturaRect As String = ""
        Dim CadenaVueltaTributos As String()
        Dim sDatosCli As String()
        Dim CadenaVuelta As String()
        Dim CambioTipoClave As Boolean = False
        Dim SoloAviso As Boolean = False
        Dim ESExportacion As Boolean = False
        Dim DetDatosArt25 As New DETDATOSART25
        Dim DetEmSujEx As New DETEMSUJEX
        Dim DetEmSujNoEx As New DETEMSUJNOEX
        Dim DetEmPsSuEx As New DETEMPSSUEX
        Dim DetEmPsSuNoEx As New DETEMPSSUJNOEX
        Dim DetEmEnSuEx As New DETEMENSUEX
        Dim DetEmEnSuNoEx As New DETEMENSUNOEX
        Dim LiquidadoDestinatario As Boolean
        Dim sTiposDeNoSujecion As String = "|I|II|IE|P|PI|PS|"

        ' Both loads run before the loop because the key tables and the Pais array read below come
        ' from them.
        AsignaTiposiva()
        Leer_Paises(Pais, Mundo)
        ' A blank or whitespace-only registration number leaves NumRegistroAcuerdo empty, so
        ' COLEM20 is never written for any invoice.
        If NumRegistroAutorizacionFacturacion IsNot Nothing Then
            If NumRegistroAutorizacionFacturacion.Trim <> "" Then
                NumRegistroAcuerdo = NumRegistroAutorizacionFacturacion.Trim
            End If
        End If

        Try

            ' Iva is late-bound, so misspelt member names only fail at run time, inside the Try. A
            ' fresh COLEMITIDAS per invoice keeps header fields from leaking between invoices.
            For Each Iva As Object In ELLIBROIVAIGIC

                COLEM = New COLEMITIDAS

                ' Resets every per-invoice key, amount and message local, because they are
                ' declared once outside the loop and would otherwise carry over from the previous
                ' invoice.
                Call LimpiarValores(Clave1, Clave2, CambioTipoClave, Clave3, ClaveTrasc1, ClaveTrasc2, ClaveTrasc3, ClaveRegimenIva, ClaveRegimen2Iva, ClaveRegimen3Iva, IvaBase, ImpTotalRet, TotalCuotaDeducible, CuotaIva, IvaTotal, Clavep3, TipoIDContraparte, PaisContraparte, FechaFacturaRect, Linea, Mensaje, ErrorFactura, SoloAviso, ESExportacion)
                ' This screening key is looked up with the raw IVATIPOIVAIGIC of the detail at
                ' Item(1). The per-line lookup further down converts the type with
                ' Val(ValTIVA(...)) first, so the two lookups can differ for the same line.
                Clave1 = ClavesOpTiposIVAIGIC(Iva.impuestodetalles.Item(1).IVATIPOIVAIGIC)
                ' Strips NUL characters that the key table may hold, so the comparisons against
                ' literal keys such as "I" or "P" can match.
                Clave1 = Replace(Clave1, Chr(0), "")
                LiquidadoDestinatario = False
                ' For these keys the invoice is treated as settled by the recipient and skipped.
                ' It is kept only when the client account starts with one of the comma-separated
                ' prefixes the loop compares against. For example, with CuentasRepercutido
                ' "430,431," a client "43000012" matches "430" and is kept.
                If Clave1 = "I" Or Clave1 = "IA" Or Clave1 = "IE" Or Clave1 = "II" Or Clave1 = "IB" Then
                    LiquidadoDestinatario = True
                    Dim CuentasRep As String() = Split(CuentasRepercutido, ",")
                    For C1 As Integer = 0 To UBound(CuentasRep) - 1
                        If Mid(Iva.IMPUESTODETALLES.Item(1).IVACLIENTEPROVEEDOR, 1, Len(Trim(CuentasRep(C1)))) = Trim(CuentasRep(C1)) Then
                            LiquidadoDestinatario = False
                            Exit For
                        End If
                    Next
                End If


                If Clave1 = "P" Then
                    LiquidadoDestinatario = True
                    Dim CuentasRepP As String() = Split(CuentasRepercutido, ",")
                    For C1 As Integer = 0 To UBound(CuentasRepP) - 1
                        If Mid(Iva.IMPUESTODETALLES.Item(1).IVACLIENTEPROVEEDOR, 1, Len(Trim(CuentasRepP(C1)))) = Trim(CuentasRepP(C1)) Then
                            LiquidadoDestinatario = False
                            Exit For
                        End If
                    Next
                End If

                ' Skipped invoices never reach COLEMADDEMITIDA and produce no message at all.
                If Not LiquidadoDestinatario Then


                    ' The second reset discards the screening Clave1. From here on the keys are
                    ' recomputed line by line.
                    Call LimpiarValores(Clave1, Clave2, CambioTipoClave, Clave3, ClaveTrasc1, ClaveTrasc2, ClaveTrasc3, ClaveRegimenIva, ClaveRegimen2Iva, ClaveRegimen3Iva, IvaBase, ImpTotalRet, TotalCuotaDeducible, CuotaIva, IvaTotal, Clavep3, TipoIDContraparte, PaisContraparte, FechaFacturaRect, Linea, Mensaje, ErrorFactura, SoloAviso, ESExportacion)
                    ' Only a parseable date fills the period. For example, 15/03/2023 gives year
                    ' 2023 and month "03", padded to two digits by the "00" format. An unparseable
                    ' date leaves both period fields at their defaults.
                    If IsDate(Iva.IMPUESTOFECHAFACTURA) Then
                        COLEM.COLEM01PERIODOLIQUIDACIONEJERCICIO = Year(CDate(Iva.IMPUESTOFECHAFACTURA))
                        COLEM.COLEM02PERIODOLIQUIDACIONPERIODO = Format(Month(CDate(Iva.IMPUESTOFECHAFACTURA)), "00")
                    End If
                    COLEM.COLEM49IDSII = Iva.IDSII
                    COLEM.COLEM03IDFACTURAIDEMISORFACTURANIF = NifEmisor
                    COLEM.COLEM04NUMSERIEFACTURAEMISOR = Iva.IMPUESTONUMSERIEFACTURAEMISOR
                    COLEM.COLEM05NUMSERIEFACTURAEMISORRESUMENFIN = Iva.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN
                    COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR = Iva.IMPUESTOFECHAFACTURA
                    DetEm = New DETEMITIDAS
                    ' This pre-scan sets state 4 whenever any line's accounting document holds a
                    ' comma. It runs before the line loop, so later steps that assign 1, 2 or 3
                    ' outright can overwrite it.
                    For Each DetIva In Iva.IMPUESTODETALLES
                        If InStr(1, DetIva.IVAASIENTODOCCONTABLE, ",") <> 0 Then
                            COLEM.COLEM00ESTADOFACTURA = 4
                        End If
                    Next
                    ' All lines feed the same COLEM and DetEm. Keys, invoice type, rectification
                    ' data and totals are therefore merged across lines, and later lines can
                    ' override earlier ones.
                    For Each DetIva In Iva.IMPUESTODETALLES


                        ' Linea prefixes every message from this line: account, name, date, order
                        ' number and accounting document, tab-separated and ending with a tab.
                        Linea = DetIva.IVACLIENTEPROVEEDOR & vbTab & Iva.IMPUESTONOMBRE & vbTab & Iva.IMPUESTOFECHAFACTURA & vbTab & DetIva.IVANUMERODEORDEN & vbTab & DetIva.IVAASIENTODOCCONTABLE & vbTab

                        ' Sixty characters is the limit the message cites. The check sits inside
                        ' the line loop, so an invoice with n lines logs it n times.
                        If Len(COLEM.COLEM04NUMSERIEFACTURAEMISOR) > 60 Then
                            Mensaje = "ERROR GRAVE: EL NUMERO DE SERIE MÁS NÚMERO DE FACTURA TIENE MÁS DE 60 CARACTERES MIENTRAS QUE HACIENDA SÓLO PERMITE 60, ESTO PUEDE CAUSAR ERRORES DE PRESENTACIÓN, GRABADO Y CONCILIACIÓN" & vbCrLf
                            Sberrores(2).Append(Linea & Mensaje)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                            COLEM.COLEM00ESTADOFACTURA = 3

                        End If

                        ' These invoice-level checks sit inside the line loop, so an invoice with
                        ' three tax lines records the same message three times. Both checks
                        ' only return True with level 3, so the state is set straight to ErrorFactura.
                        If CompruebaIlegalesFacturaEmitida(COLEM.COLEM04NUMSERIEFACTURAEMISOR, COLEM.COLEM05NUMSERIEFACTURAEMISORRESUMENFIN, ErrorFactura, Mensaje) Then
                            COLEM.COLEM00ESTADOFACTURA = ErrorFactura
                            Sberrores(ErrorFactura - 1).Append(Linea & Mensaje & vbCrLf)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje & vbCrLf
                        End If

                        If CompruebaFechaEmitidas(COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR, ErrorFactura, Mensaje) Then
                            COLEM.COLEM00ESTADOFACTURA = ErrorFactura
                            Sberrores(ErrorFactura - 1).Append(Linea & Mensaje & vbCrLf)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje & vbCrLf
                        End If


                        ' CambioTipoClave marks an invoice without an identified recipient. That
                        ' covers cash-client accounts and lines whose key is J or A. It skips the
                        ' counterparty assignment and later sets COLEM39 to "S".
                        If CuentaEnLista(CuentasClientesContado, DetIva.IVACLIENTEPROVEEDOR) Then
                            CambioTipoClave = True
                        Else
                            If Trim(UCase(ClavesOpTiposIVAIGIC(Val(ValTIVA(DetIva.IVATIPOIVAIGIC))))) = "J" Or (Trim(UCase(ClavesOpTiposIVAIGIC(Val(ValTIVA(DetIva.IVATIPOIVAIGIC))))) = "A") Then
                                CambioTipoClave = True
                            Else
                                CambioTipoClave = False

                            End If

                        End If
                        If Not CambioTipoClave Then
                            ' AsignarContraparte fills the counterparty fields of COLEM and
                            ' reports through the ByRef-style arguments it is given. ESExportacion
                            ' and TipoIDContraparte are read right after it.
                            Call AsignarContraparte(COLEM, Iva, DetIva, Clavep3, PaisContraparte, TipoIDContraparte, SoloAviso, Sberrores, Linea, Mensaje, ErrorFactura, ESExportacion)

                            ' An export only raises the state to 1 when it is still below 2. If
                            ' TipoIDContraparte came back blank, the warning names the ID type
                            ' already stored in COLEM44.
                            If ESExportacion Then
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                                If Trim(TipoIDContraparte) = "" Then
                                    Mensaje = "AVISO: EL TIPO DE ID DEL CLIENTE NO ESTÁ EN SUS DATOS, SE LE HA ASIGNADO " & COLEM.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE & " Y EL CLIENTE SE RESPONSABILIZA DE PRESENTARLO ASI ANTE HACIENDA" & vbCrLf
                                Else
                                    Mensaje = "AVISO: EL TIPO DE ID DEL CLIENTE NO ESTÁ EN SUS DATOS, SE LE HA ASIGNADO " & TipoIDContraparte & " Y EL CLIENTE SE RESPONSABILIZA DE PRESENTARLO ASI ANTE HACIENDA" & vbCrLf
                                End If
                                Sberrores(1).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                            End If


                            If CompruebaIlegalesNombreEmitida(COLEM.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON, ErrorFactura, Mensaje) Then
                                COLEM.COLEM00ESTADOFACTURA = ErrorFactura
                                Sberrores(ErrorFactura - 1).Append(Linea & Mensaje & vbCrLf)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje & vbCrLf
                            End If
                        End If


                        ' A blank or "00" type cannot be looked up, so the line is graded 3 and
                        ' key assignment is skipped. The steps below still run with the keys left
                        ' from earlier.
                        If DetIva.IVATIPOIVAIGIC = "" Or DetIva.IVATIPOIVAIGIC = "00" Then
                            COLEM.COLEM00ESTADOFACTURA = 3
                            Mensaje = "ERROR GRAVE: LA FACTURA NO TIENE UN TIPO DE IVA/IGIC VÁLIDO ASIGNADO, NO SE PUEDE PROCESAR PARA EL SII." & vbCrLf
                            Sberrores(2).Append(Linea & Mensaje & vbCrLf)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                        Else

                            ' Both keys are upper-cased, trimmed and cleaned of NUL characters, so
                            ' the Select Case and InStr tests below compare normalised text.
                            Clave1 = Trim(UCase(ClavesOpTiposIVAIGIC(Val(ValTIVA(DetIva.IVATIPOIVAIGIC)))))
                            Clave1 = Replace(Clave1, Chr(0), "")
                            Clave2 = Trim(UCase(ClavesOp2TiposIVAIGIC(Val(ValTIVA(DetIva.IVATIPOIVAIGIC)))))
                            Clave2 = Replace(Clave2, Chr(0), "")


                            ' A negative base with no keys but a rectified reference is forced to
                            ' key D and graded at least 2. For example, base -50.004 rounds to
                            ' -50.00, which is below 0, so a line with reference "F-12" becomes D.
                            ' The message says R5 for simplified invoices and R4 otherwise.
                            If Clave1 = "" And Clave2 = "" And RoundD(DetIva.IVABASE, 2) < 0 And Trim(DetIva.IVAFACTURARECTDUA) <> "" Then
                                Clave1 = "D"
                                If COLEM.COLEM00ESTADOFACTURA < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                                If CambioTipoClave Then
                                    Mensaje = "ERROR: FACTURA SIMPLIFICADA CON IMPORTE EN NEGATIVO SIN ASIGNAR CLAVE O LIBRO DE RECTIFICATIVAS. SE PRESENTARÁ COMO R5." & vbCrLf
                                    Sberrores(1).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje

                                Else
                                    Mensaje = "ERROR: FACTURA CON IMPORTE EN NEGATIVO SIN ASIGNAR CLAVE O LIBRO DE RECTIFICATIVAS. SE PRESENTARÁ COMO R4." & vbCrLf
                                    Sberrores(1).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                End If
                            End If


                            ' Runs after the default D above, so its own rules see Clave1 and
                            ' Clave2 as already adjusted.
                            AsignarClaveOperacionIncial(Iva, DetIva, CambioTipoClave, Clave1, Clave2)

                        End If

                        ' A NI key stops the line loop at once. Clave1 is still "NI" afterwards,
                        ' so the description default and the whole breakdown block are skipped,
                        ' but the invoice is still added.
                        If Clave1 = "NI" Then Exit For
                        ' The country defaults to ES when empty and is compared with the 31
                        ' entries Pais(0) to Pais(30). A miss is written only to the ERROR
                        ' builder: neither the state nor the incidencias text changes.
                        If InStr(sTiposDeNoSujecion, "|" & Clave1 & "|") <> 0 Then
                            Dim Existe As Boolean
                            Existe = False
                            If PaisContraparte = "" Then PaisContraparte = "ES"
                            For I As Integer = 0 To 30
                                If Trim(UCase(Pais(I))) = UCase(Trim(PaisContraparte)) Then Existe = True
                            Next
                            If Existe = False Then
                                Mensaje = "ERROR: FACTURA INTRACOMUNITARIA CON UN PAIS QUE NO ES DE LA COMUNIDAD EUROPEA." & vbCrLf
                                Sberrores(1).Append(Linea & Mensaje)

                            End If
                        End If


                        ' Clave3 is this line's invoice type. It is merged into COLEM07 as
                        ' follows: an empty or equal value is replaced, F1 gives way to any other
                        ' type, two different non-F1 types raise error 2 and keep the first, and a
                        ' later F1 replaces a non-F1 type. So lines R4 then F1 end as F1, while F1
                        ' then R4 end as R4.
                        Clave3 = AsignarTipoFraEmitidas(Clave1, Clave2, CambioTipoClave)

                        If COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA <> "" And COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA <> Clave3 Then

                            If COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA = "F1" And Clave3 <> "F1" Then
                                COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA = Clave3

                            Else
                                If COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA <> "F1" And Clave3 <> "F1" Then
                                    If COLEM.COLEM00ESTADOFACTURA <> 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                                    Mensaje = "ERROR: LA FACTURA TIENE MULTIPLES LINEAS DE IMPUESTO CON TIPOS DE FACTURA DIFERENTE: " & COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA & " Y " & Clave3 & "." & vbCrLf
                                    Sberrores(1).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje


                                Else
                                    COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA = Clave3
                                End If
                            End If
                        Else
                            COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA = Clave3
                        End If
                        ' A summary invoice (F4) needs the last number of the range. Without it
                        ' the invoice is graded 3.
                        If Clave3 = "F4" And Iva.IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN = "" Then
                            COLEM.COLEM00ESTADOFACTURA = 3
                            Mensaje = "ERROR GRAVE: LA FACTURA RESUMEN DE FACTURAS NO TIENE ASIGNADA LAS FACTURAS DEL RESUMEN" & vbCrLf
                            Sberrores(2).Append(Linea & Mensaje)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje

                        End If


                        If InStr("D|DA|DB|DI|DE|DR|D1|D2|D3|D4|D5|JR|K|KS|S1|S2|S3|S4|S5", Clave2) <> 0 And Clave2 <> "" Then
                            Select Case Clave2
                                Case "D", "DA", "DB", "DE", "DI", "DR", "D1", "D2", "D3", "D4", "D5", "JR", "K"
                                    COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "I"
                                Case "S1", "S2", "S3", "S4", "S5", "KS"
                                    COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "S"
                            End Select
                            COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = 0
                            COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = 0
                            COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = 0
                            COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = 0
                            If EsIVA Then COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = 0

                        ElseIf InStr("D|DA|DB|DI|DE|DR|D1|D2|D3|D4|D5|JR|K|KS|S1|S2|S3|S4|S5", Clave1) <> 0 And Clave1 <> "" Then
                            Select Case Clave1
                                Case "D", "DA", "DB", "DE", "DI", "DR", "D1", "D2", "D3", "D4", "D5", "JR", "K"
                                    COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "I"

                                Case "S1", "S2", "S3", "S4", "S5", "KS"
                                    COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "S"
                            End Select
                            COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = 0
                            COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = 0
                            COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = 0
                            COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = 0
                            If EsIVA Then COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = 0

                        End If


                        ' A substitution (S) cannot be built without a reference to the replaced
                        ' invoice, so an empty IVAFACTURARECTDUA is graded 3.
                        If COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "S" And DetIva.IVAFACTURARECTDUA = "" Then
                            Mensaje = "ERROR: NO SE HA ENCONTRADO LA FACTURA SUSTITUIDA " & DetIva.IVAFACTURARECTDUA & " POR LO QUE NO SE PUEDE ASIGNAR LA INFORMACIÓN OBLIGATORIA DE LA BASE Y CUOTA A RECTIFICAR" & vbCrLf
                            Sberrores(2).Append(Linea & Mensaje)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                            COLEM.COLEM00ESTADOFACTURA = 3

                        ElseIf COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "S" And DetIva.IVAFACTURARECTDUA <> "" Then

                            ' A piped reference needs at least three segments, and the third holds
                            ' the invoice number. For example, "X|Y|F-7" looks up F-7. If the
                            ' field also contains a vertical tab, only the text before it in that
                            ' segment is used, and the detail field is overwritten with that
                            ' number.
                            If InStr(DetIva.IVAFACTURARECTDUA, "|") <> 0 Then
                                CadenaVueltaTributos = Split(DetIva.IVAFACTURARECTDUA, "|")
                                If UBound(CadenaVueltaTributos) >= 2 Then
                                    If InStr(DetIva.IVAFACTURARECTDUA, vbVerticalTab) <> 0 Then
                                        sDatosCli = Split(CadenaVueltaTributos(2), vbVerticalTab)
                                        FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(sDatosCli(0)), True, DetIva.IVAPORCIVAIGIC)
                                        DetIva.IVAFACTURARECTDUA = Trim(sDatosCli(0))

                                    Else
                                        FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(CadenaVueltaTributos(2)), True, DetIva.IVAPORCIVAIGIC)
                                    End If
                                End If
                                ' Fewer than three segments, or an empty answer from
                                ' Saber_Fecha_Factura, means the substituted invoice is unknown,
                                ' and the invoice is graded 3.
                                If FechaFacturaRect = "" OrElse UBound(CadenaVueltaTributos) < 2 Then
                                    Mensaje = UCase("ERROR: NO SE HA ENCONTRADO LA FACTURA SUSTITUIDA " & If(UBound(CadenaVueltaTributos) >= 2, CadenaVueltaTributos(2), DetIva.IVAFACTURARECTDUA) & " POR LO QUE NO SE PUEDE ASIGNAR LA INFORMACIÓN OBLIGATORIA DE LA BASE Y CUOTA A RECTIFICAR") & vbCrLf
                                    Sberrores(2).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                    COLEM.COLEM00ESTADOFACTURA = 3
                                Else

                                    ' A found invoice comes back as "date|base|cuota|recargo". For
                                    ' example, "01/02/2023|100|21|0" stores the date as dd-MM-yyyy
                                    ' and the three amounts rounded to two decimals. COLEM11 takes
                                    ' the whole third segment of the reference.
                                    If InStr(FechaFacturaRect, "|") <> 0 Then
                                        CadenaVuelta = Split(FechaFacturaRect, "|")
                                        COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = CadenaVueltaTributos(2)
                                        COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(CadenaVuelta(0), "dd-MM-yyyy")
                                        COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = RoundD(CadenaVuelta(1), 2)
                                        COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = RoundD(CadenaVuelta(2), 2)
                                        COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = RoundD(CadenaVuelta(3), 2)

                                    ElseIf InStr(FechaFacturaRect, "|") = 0 Then

                                        Mensaje = "ERROR: NO SE HA ENCONTRADO LA FACTURA RECTIFICATIFICADA " & CadenaVueltaTributos(2) & " POR LO QUE NO SE PUEDE ASIGNAR LA INFORMACIÓN OBLIGATORIA DE LA BASE Y CUOTA A RECTIFICAR" & vbCrLf
                                        Sberrores(2).Append(Linea & Mensaje)
                                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                        COLEM.COLEM00ESTADOFACTURA = 3
                                    End If
                                End If

                            Else
                                ' Without pipes the whole field is the invoice number, optionally
                                ' followed by a vertical tab. Found amounts fill COLEM11 to
                                ' COLEM15 the same way as the piped case.
                                If InStr(DetIva.IVAFACTURARECTDUA, vbVerticalTab) <> 0 Then
                                    sDatosCli = Split(DetIva.IVAFACTURARECTDUA, vbVerticalTab)
                                    FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(sDatosCli(0)), True, DetIva.IVAPORCIVAIGIC)
                                    DetIva.IVAFACTURARECTDUA = Trim(sDatosCli(0))
                                Else
                                    FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(DetIva.IVAFACTURARECTDUA), True, DetIva.IVAPORCIVAIGIC)

                                End If

                                If FechaFacturaRect = "" Then
                                    Mensaje = UCase("ERROR: NO SE HA ENCONTRADO LA FACTURA SUSTITUIDA " & DetIva.IVAFACTURARECTDUA & " POR LO QUE NO SE PUEDE ASIGNAR LA INFORMACIÓN OBLIGATORIA DE LA BASE Y CUOTA A RECTIFICAR") & vbCrLf
                                    Sberrores(2).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                    COLEM.COLEM00ESTADOFACTURA = 3

                                ElseIf InStr(FechaFacturaRect, "|") <> 0 Then
                                    CadenaVuelta = Split(FechaFacturaRect, "|")
                                    COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = DetIva.IVAFACTURARECTDUA
                                    COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(CadenaVuelta(0), "dd-MM-yyyy")
                                    COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = RoundD(CadenaVuelta(1), 2)
                                    COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = RoundD(CadenaVuelta(2), 2)
                                    COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = RoundD(CadenaVuelta(3), 2)

                                ElseIf InStr(FechaFacturaRect, "|") = 0 Then

                                    Mensaje = "ERROR: NO SE HA ENCONTRADO LA FACTURA RECTIFICATIFICADA " & DetIva.IVAFACTURARECTDUA & " POR LO QUE NO SE PUEDE ASIGNAR LA INFORMACIÓN OBLIGATORIA DE LA BASE Y CUOTA A RECTIFICAR" & vbCrLf
                                    Sberrores(2).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                    COLEM.COLEM00ESTADOFACTURA = 3
                                End If


                            End If


                        ElseIf COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "I" And DetIva.IVAFACTURARECTDUA <> "" Then


                            ' A difference rectification (I) is looked up the same way as S. A
                            ' missing original is only a warning, graded at most 1, because the
                            ' amounts are not required here.
                            If InStr(DetIva.IVAFACTURARECTDUA, "|") <> 0 Then
                                CadenaVueltaTributos = Split(DetIva.IVAFACTURARECTDUA, "|")
                                If UBound(CadenaVueltaTributos) >= 2 Then
                                    If InStr(DetIva.IVAFACTURARECTDUA, vbVerticalTab) <> 0 Then
                                        sDatosCli = Split(CadenaVueltaTributos(2), vbVerticalTab)
                                        FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(sDatosCli(0)), True, DetIva.IVAPORCIVAIGIC)
                                        DetIva.IVAFACTURARECTDUA = Trim(sDatosCli(0))

                                    Else
                                        FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, CadenaVueltaTributos(2), True, DetIva.IVAPORCIVAIGIC)

                                    End If
                                End If
                                ' With fewer than three segments the warning says no rectified
                                ' invoice was assigned, otherwise that it was not found. The
                                ' incidencias text also names EmpresaAñoAnterior as the company
                                ' searched.
                                If FechaFacturaRect = "" Then
                                    If UBound(CadenaVueltaTributos) < 2 Then
                                        Mensaje = "AVISO: NO SE HA ASIGNADO LA FACTURA RECTIFICATIFICATIVA A " & COLEM.COLEM04NUMSERIEFACTURAEMISOR & vbCrLf
                                    Else
                                        Mensaje = "AVISO: NO SE HA ENCONTRADO LA FACTURA RECTIFICATIFICADA " & CadenaVueltaTributos(2) & vbCrLf
                                    End If

                                    Sberrores(0).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & "SE HA BUSCADO EN LA EMPRESA:" & EmpresaAñoAnterior & vbCrLf
                                    If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1


                                ElseIf InStr(FechaFacturaRect, "|") <> 0 Then
                                    CadenaVuelta = Split(FechaFacturaRect, "|")
                                    COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = CadenaVueltaTributos(2)
                                    COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(CadenaVuelta(0), "dd-MM-yyyy")
                                    COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = RoundD(CadenaVuelta(1), 2)
                                    COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = RoundD(CadenaVuelta(2), 2)
                                    COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = RoundD(CadenaVuelta(3), 2)


                                ElseIf InStr(FechaFacturaRect, "|") = 0 Then

                                    ' An answer without pipes is taken as a bare date. Number and
                                    ' date are stored, and the amounts keep the zeros set above.
                                    COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = CadenaVueltaTributos(2)
                                    COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(FechaFacturaRect, "dd-MM-yyyy")


                                End If

                            Else
                                If InStr(DetIva.IVAFACTURARECTDUA, vbVerticalTab) <> 0 Then
                                    sDatosCli = Split(DetIva.IVAFACTURARECTDUA, vbVerticalTab)
                                    FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, Trim(sDatosCli(0)), True, DetIva.IVAPORCIVAIGIC)
                                    DetIva.IVAFACTURARECTDUA = Trim(sDatosCli(0))

                                Else

                                    FechaFacturaRect = Saber_Fecha_Factura(DetIva.IVACLIENTEPROVEEDOR, Iva.IMPUESTONIF, DetIva.IVAFACTURARECTDUA, True, DetIva.IVAPORCIVAIGIC)

                                End If

                                If FechaFacturaRect = "" Then
                                    Mensaje = "AVISO: NO SE HA ENCONTRADO LA FACTURA RECTIFICATIFICADA " & DetIva.IVAFACTURARECTDUA & vbCrLf
                                    Sberrores(0).Append(Linea & Mensaje)
                                    COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                    If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1


                                ElseIf InStr(FechaFacturaRect, "|") <> 0 Then
                                    CadenaVuelta = Split(FechaFacturaRect, "|")
                                    COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = DetIva.IVAFACTURARECTDUA
                                    COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(CadenaVuelta(0), "dd-MM-yyyy")
                                    COLEM.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA = RoundD(CadenaVuelta(1), 2)
                                    COLEM.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA = RoundD(CadenaVuelta(2), 2)
                                    COLEM.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA = RoundD(CadenaVuelta(3), 2)


                                ElseIf InStr(FechaFacturaRect, "|") = 0 Then

                                    COLEM.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR = DetIva.IVAFACTURARECTDUA
                                    COLEM.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR = Format(FechaFacturaRect, "dd-MM-yyyy")


                                End If

                            End If

                        End If


                        ' For a grouped invoice (F3) the same reference field is reused as the
                        ' grouped invoice number.
                        If COLEM.COLEM07FACTURAEXPEDIDATIPOFACTURA = "F3" Then
                            COLEM.COLEM09FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDANUMSERIEFACTURAEMISOR = DetIva.IVAFACTURARECTDUA
                        End If


                        ' With PRESENTAPORMES the invoice date doubles as the operation date,
                        ' otherwise the field is cleared.
                        If PRESENTAPORMES Then
                            COLEM.COLEM16FACTURAEXPEDIDAFECHAOPERACION = Iva.IMPUESTOFECHAFACTURA
                        Else
                            COLEM.COLEM16FACTURAEXPEDIDAFECHAOPERACION = ""

                        End If


                        ' The first call derives up to three transcendence keys from IVASRTC and
                        ' the line keys. The second writes them into COLEM and reports problems.
                        ' ClaveRegimenIva, ClaveRegimen2Iva and ClaveRegimen3Iva are assigned in
                        ' this method only through these calls and LimpiarValores, and they are
                        ' read below for article 25 and REBU.
                        Call AsignarClavesTrascendentales(DetIva.IVASRTC, Clave1, Clave2, ClaveTrasc1, ClaveTrasc2, ClaveTrasc3)

                        Call AsignarClavesTrascendentalesFinal(COLEM, Sberrores, ClaveRegimenIva, ClaveRegimen2Iva, ClaveRegimen3Iva, ClaveTrasc1, ClaveTrasc2, ClaveTrasc3, Linea, Mensaje)


                        '09/03/2016
                        If NumRegistroAcuerdo <> "" Then
                            COLEM.COLEM20FACTURAEXPEDIDANUMREGISTROACUERDOFACTURACION = NumRegistroAcuerdo
                        End If

                        ' Totals add up across all processed lines. For example, lines with totals
                        ' 121 and 60.5 give COLEM21 = 181.5 after the loop.
                        ImpTotalRet = ImpTotalRet + DetIva.IVATOTAL
                        IvaBase = IvaBase + DetIva.IVABASE

                        '19/03/18
                        If Trim(DetIva.IVADESCDOCUMENTO) <> "" Then
                            COLEM.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION = DetIva.IVADESCDOCUMENTO
                        End If


                        If IncluirAsiento Then COLEM.COLEM24FACTURAEXPEDIDAREFEXTERNA = DetIva.IVAASIENTODOCCONTABLE

                        ' The simplified-invoice flag for articles 72/73 is set to N on every
                        ' line, with no condition.
                        COLEM.COLEM25FACTURAEXPEDIDAFACTURASIMPLIFICADAARTICULOS7273 = "N"

                        ' Only key R goes to AsignarArrendamientosEmitidas, which receives both
                        ' DetEm and COLEM.
                        If Trim(Replace(UCase(ClavesOpTiposIVAIGIC(Val(ValTIVA(DetIva.IVATIPOIVAIGIC)))), Chr(0), "")) = "R" Then
                            AsignarArrendamientosEmitidas(COLEM, DetEm, DetIva, Clave1, Clave2, Linea, Sberrores, Mensaje)
                        End If


                        ' Article 25 data applies only to IGIC (EsIVA false) with regime 19 in any
                        ' of the three slots. One DETDATOSART25 entry is added per such line.
                        If Not EsIVA AndAlso (ClaveRegimenIva = "19" Or ClaveRegimen2Iva = "19" Or ClaveRegimen3Iva = "19") Then
                            DetDatosArt25 = New DETDATOSART25
                            DetDatosArt25.DETALLEARTICULO2501PAGOANTICIPADOART25 = DetIva.IVAPAGOANTICIPADOART25
                            DetDatosArt25.DETALLEARTICULO2502TIPOBIENART25 = DetIva.IVATIPOBIENART25
                            DetDatosArt25.DETALLEARTICULO2503IDDOCUMENTORART25TIPODOCUMART25 = DetIva.IVATIPODOCART25
                            DetDatosArt25.DETALLEARTICULO2504IDDOCUMENTORART25NUMEROPROTOCOLO = DetIva.IVANUMPROTOCOLO
                            DetDatosArt25.DETALLEARTICULO2505IDDOCUMENTORART25APELLIDOSNOMBRENOTARIO = DetIva.IVAAPENOMNOTARIO
                            COLEM.COLEM32FACTURAEXPEDIDADATOSARTICULO25.Add(DetDatosArt25)
                        End If

                        ' Only an IVA line with key TI fills the IVA property-transfer field. Any
                        ' other line, IVA or not, writes its IVACARGAIMPOSITIVA to the IGIC field,
                        ' and a later line overwrites an earlier one.
                        If EsIVA And Clave1 = "TI" Then
                            COLEM.COLEM33FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIVA = DetIva.IVACARGAIMPOSITIVA
                        Else
                            COLEM.COLEM34FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIGIC = DetIva.IVACARGAIMPOSITIVA
                        End If

                        If Clave1 = "T" Or Clave1 = "OT" Or Clave2 = "OT" Then
                            COLEM.COLEM35FACTURAEXPEDIDAEMITIDAPORTERCEROSODESTINATARIO = "S"
                        End If

                        If CambioTipoClave Then
                            COLEM.COLEM39FACTURAEXPEDIDAFACTURASINIDENTIFDESTINATARIOARTICULO61D = "S"
                        End If


                        Mensaje = ""

                        ' Mensaje is cleared so the warnings below start empty.
                        ' AsignarClaveOperacion then chooses the breakdown type in DETEM01.
                        AsignarClaveOperacion(DetEm, Clave1, Clave2)

                        ' When a foreign country code is set, breakdown type 2 is switched to 6
                        ' before AsignarDesglose runs, so the line is broken down under type 6.
                        If COLEM.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS <> "" And DetEm.DETEM01FACTURATIPODESGLOSE = "2" Then
                            DetEm.DETEM01FACTURATIPODESGLOSE = "6"
                        End If

                        ' Adds this line's amounts into DetEm under the chosen breakdown type. It
                        ' also accumulates TotalCuotaDeducible and CuotaIva across the invoice's
                        ' lines.
                        AsignarDesglose(COLEM, DetEm, DetIva, DetEm.DETEM01FACTURATIPODESGLOSE, Clave1, Clave2, Linea, Sberrores, Mensaje, TotalCuotaDeducible, CuotaIva)

                        ' Keys that do not belong to issued invoices only raise a warning and
                        ' leave the invoice as F1. E is listed with no action, so it produces no
                        ' warning.
                        Select Case Clave1
                            Case "E"
                            Case "EI"
                                Mensaje = "AVISO: LA CLAVE " & Clave1 & " ES SÓLO PARA EXPORTACIÓN ENTREGA DE BIENES A EXTRANJEROS, PARA MEJOR DESGLOSE DEBE USAR UNA DE LAS CLAVES: OA, OB CON SUS EXENCIONES Y NO SUJECION ASIGNADO EN CLAVE OPERACION 2" & vbCrLf
                                Sberrores(0).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                            Case "ED", "EJ", "EM", "ER", "F", "ND", "V"
                                Mensaje = "AVISO: LA CLAVE " & Clave1 & " ES EXCLUSIVA DE RECIBIDAS, LA FACTURA SE PRESENTARÁ COMO NORMAL F1." & vbCrLf
                                Sberrores(0).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                            Case "G"
                                Mensaje = "AVISO: LA CLAVE " & Clave1 & " NO ESTÁ CONTEMPLADA POR SELVORIO SII, LA FACTURA SE PRESENTARÁ COMO NORMAL F1" & vbCrLf
                                Sberrores(0).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1


                            Case "L", "LP"
                                If EsIVA Then
                                    Mensaje = "AVISO: LA CLAVE " & Clave1 & " ES EXCLUSIVA DE RECIBIDAS Y DEL RÉGIMEN DEL IGIC, LA FACTURA SE PRESENTARÁ COMO NORMAL F1." & vbCrLf
                                Else
                                    Mensaje = "AVISO: LA CLAVE " & Clave1 & " ES EXCLUSIVA DE RECIBIDAS, LA FACTURA SE PRESENTARÁ COMO NORMAL F1." & vbCrLf

                                End If

                                Sberrores(0).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1

                            Case "RD"
                                Mensaje = "AVISO: LA CLAVE " & Clave1 & " ES EXCLUSIVA DE RECIBIDAS, PARA UNA EXPORTACIÓN DEBE USAR UNA DE LAS CLAVES: OA, OB. LA FACTURA SE PRESENTARÁ COMO NORMAL F1" & vbCrLf
                                Sberrores(0).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1
                        End Select


                    Next
                    ' The description is mandatory, so an empty one is filled with "VENTAS
                    ' FACTURA" plus the invoice number. Linea here is the last processed line's
                    ' prefix.
                    If COLEM.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION = "" And Clave1 <> "NI" Then
                        COLEM.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION = "VENTAS FACTURA " & Iva.IMPUESTONUMSERIEFACTURAEMISOR
                        Mensaje = "AVISO: LA DESCRIPCIÓN SII QUE ES OBLIGATORIA ESTÁ VACIA. AL GENERAR EL FICHERO, LA DESCRIPCIÓN SERÁ: 'VENTAS FACTURA' + EL Nº FACTURA" & vbCrLf
                        Sberrores(0).Append(Linea & Mensaje)
                        COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                        If COLEM.COLEM00ESTADOFACTURA < 2 Then COLEM.COLEM00ESTADOFACTURA = 1

                    End If

                    If Clave1 <> "NI" Then


                        ' An invoice-level breakdown (DETEM02 to DETEM06) cannot coexist with a
                        ' breakdown by operation type (services DETEM07 to DETEM11, or deliveries
                        ' DETEM13 to DETEM16). Each conflict found grades the invoice 3.
                        If DetEm.DETEM02DESGLOSEFACTURASUJETAEXENTA.Count > 0 Or
                            DetEm.DETEM03DESGLOSEFACTURASUJETANOEXENTA.Count > 0 Or
                            DetEm.DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1 Or
                            DetEm.DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1 Or
                            DetEm.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1 Then
                            If DetEm.DETEM07DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETAEXENTA.Count > 0 Then
                                Mensaje = "ERROR GRAVE: LA FACTURA TIENE UNA PARTE COMO FACTURA NORMAL Y OTRA CON DESGLOSE DE PRESTACIÓN DE SERVICIOS SUJETA EXENTA, NO ES COMPATIBLE" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If

                            If DetEm.DETEM08DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETANOEXENTA.Count > 0 Then
                                Mensaje = "ERROR GRAVE: LA FACTURA TIENE UNA PARTE COMO FACTURA NORMAL Y OTRA CON DESGLOSE DE PRESTACIÓN DE SERVICIOS SUJETA NO EXENTA, NO ES COMPATIBLE" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If

                            If DetEm.DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1 Or
                                DetEm.DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1 Or
                                DetEm.DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1 Then
                                Mensaje = "ERROR GRAVE: LA FACTURA TIENE UNA PARTE COMO FACTURA NORMAL Y OTRA CON DESGLOSE DE PRESTACIÓN DE SERVICIOS NO SUJETA, NO ES COMPATIBLE" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If

                            If DetEm.DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA.Count > 0 Then
                                Mensaje = "ERROR GRAVE: LA FACTURA TIENE UNA PARTE COMO FACTURA NORMAL Y OTRA CON DESGLOSE DE ENTREGA SUJETA NO EXENTA, NO ES COMPATIBLE" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If

                            If DetEm.DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1 Or
                             DetEm.DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1 Or
                             DetEm.DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1 Then
                                Mensaje = "ERROR GRAVE: LA FACTURA TIENE UNA PARTE COMO FACTURA NORMAL Y OTRA CON DESGLOSE DE ENTREGA NO SUJETA, NO ES COMPATIBLE" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If
                        End If


                        ' Totals are written once after all lines, so COLEM21 and COLEM47 hold the
                        ' sums over the processed lines.
                        COLEM.COLEM21FACTURAEXPEDIDAIMPORTETOTAL = ImpTotalRet
                        COLEM.COLEM47BASETOTAL = IvaBase

                        ' A total above 100,000,000 is flagged as a macrodato. For example,
                        ' 100,000,000.01 sets "S", while exactly 100,000,000 does not.
                        If ImpTotalRet > 100000000 Then
                            COLEM.COLEM29FACTURAEXPEDIDAMACRODATO = "S"
                        End If
                        ' A negative total with no rectification type is graded at least 2 and
                        ' submitted as a normal invoice.
                        If ImpTotalRet < 0 And COLEM.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "" Then
                            If COLEM.COLEM00ESTADOFACTURA < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                            Mensaje = "ERROR: FACTURA CON IMPORTE EN NEGATIVO SIN ASIGNAR CLAVE O LIBRO DE RECTIFICATIVAS. SE PRESENTARÁ COMO NORMAL." & vbCrLf
                            Sberrores(1).Append(Linea & Mensaje)
                            COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje

                        End If
                        ' The deductible quota is rounded to two decimals. The single DetEm built
                        ' from every line is the invoice's only detail entry.
                        COLEM.COLEM46CUOTADEDUCIBLE = RoundD(TotalCuotaDeducible, 2)
                        COLEM.COLEMITIDASDETALLES.Add(DetEm)


                        'Analizo los detalles del rebu para identificar si hay un tipo de IVA superior al 0 y uno igual 0
                        If ClaveRegimenIva = "03" Then
                            Dim detEmI As Object
                            Dim Coleccion As Object
                            Dim TieneTiposCeroL1, TieneTiposSuperiorCeroL1 As Boolean
                            TieneTiposSuperiorCeroL1 = False
                            TieneTiposCeroL1 = False
                            ' The REBU check (regime 03) needs one non-zero and one zero rate. The
                            ' flag names are inverted against the code: a non-zero rate sets
                            ' TieneTiposCeroL1 and a zero rate sets TieneTiposSuperiorCeroL1.
                            ' Exactly one DETEM03 entry passes only if DETEM02 is non-empty.
                            For Each detEmI In COLEM.COLEMITIDASDETALLES
                                Coleccion = detEmI.DETEM03DESGLOSEFACTURASUJETANOEXENTA
                                If Coleccion.Count = 1 Then
                                    'Estoy en sujeto, compruebo que no hay coleccion de sujeto exento, para que solo lo compruebe en una de ellas
                                    TieneTiposCeroL1 = True
                                    TieneTiposSuperiorCeroL1 = False
                                    Coleccion = detEmI.DETEM02DESGLOSEFACTURASUJETAEXENTA
                                    If Coleccion.Count < 1 Then
                                        'Tiene 1 linea pero no detalles
                                        TieneTiposSuperiorCeroL1 = False
                                    Else
                                        TieneTiposSuperiorCeroL1 = True
                                    End If

                                ElseIf Coleccion.Count = 0 Then
                                    ' If DETEM03 is empty, DETEM13 is used instead, and it needs
                                    ' at least two entries. With one or none, both flags are
                                    ' cleared and the invoice fails.
                                    Coleccion = detEmI.DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA
                                    If Coleccion.Count <= 1 Then
                                        TieneTiposCeroL1 = False
                                        TieneTiposSuperiorCeroL1 = False
                                    Else
                                        ' Coleccion is reused as the loop variable over the
                                        ' breakdown entries. For example, rates 21 and 0 set both
                                        ' flags and pass, while 21 and 10 set only one flag and
                                        ' fail.
                                        For Each Coleccion In detEmI.DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA
                                            If Coleccion.DETEMENSUNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO <> 0.0 Then
                                                TieneTiposCeroL1 = True
                                            Else
                                                TieneTiposSuperiorCeroL1 = True
                                            End If
                                        Next
                                    End If

                                Else
                                    ' Two or more DETEM03 entries are classified the same way by
                                    ' their tax rate.
                                    For Each Coleccion In detEmI.DETEM03DESGLOSEFACTURASUJETANOEXENTA
                                        If Coleccion.DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO <> 0.0 Then
                                            TieneTiposCeroL1 = True
                                        Else
                                            TieneTiposSuperiorCeroL1 = True
                                        End If
                                    Next
                                End If
                            Next
                            ' A failing REBU invoice is graded 3, because the message expects the
                            ' tax agency to reject it.
                            If Not (TieneTiposCeroL1 And TieneTiposSuperiorCeroL1) Then
                                Mensaje = "ERROR GRAVE: LAS FACTURAS DEL REBU DEBEN TENER UN AL MENOS UN TIPO AL 0 Y OTRO CON VALOR SUPERIOR AL 0, HACIENDA DENEGARÁ LA FACTURA" & vbCrLf
                                Sberrores(2).Append(Linea & Mensaje)
                                COLEM.COLEM50INCIDENCIASFRA = COLEM.COLEM50INCIDENCIASFRA & Linea & Mensaje
                                COLEM.COLEM00ESTADOFACTURA = 3
                            End If


                        End If

                    End If

                    ' Every invoice that passed the screening is added, whatever its state,
                    ' including NI invoices and those graded 3. It is keyed by its series and
                    ' number.
                    COLEMADDEMITIDA(COLEM, COLEM.COLEM04NUMSERIEFACTURAEMISOR)


                End If


            Next

            ' "OK" only means no exception occurred. Errors found in invoices are reported through
            ' Sberrores and the state fields.
            Return "OK"

        Catch ex As Exception
            ' Any exception ends the whole run, so later invoices are not processed. The caller
            ' sees only the message text.
            Return ex.Message
        End Try


    End Function


End Class
