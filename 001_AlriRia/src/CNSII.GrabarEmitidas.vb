' Processes the tax agency's reply to a submission of issued invoices. It splits the caller's
' pipe-delimited input into a JSON invoice book and the raw XML reply, and finds tag values by
' plain text search rather than with an XML parser. A reply without a CSV is treated as a failure
' and turned into a user message, unless record-level error codes are present. Each response-line
' block is matched by invoice serial to the deserialized invoices, and the outcome is written to
' the NSSII status table, with the period also written to IVA01. On success the raw XML is
' archived under year and period folders, and a tab-separated summary is returned.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class CNSII

#Region "Descuento rectificativas"


    ''' <summary>
    ''' Returns either a user-facing error message or one tab-separated line per matched invoice.
    ''' The success path reads five pipe-separated parts: the JSON book, the XML reply, a code whose
    ''' first two characters go into field 10, and two values used in the archive file name. A pipe
    ''' inside the JSON or the XML would shift those parts.
    ''' </summary>
    Public Function GrabarEmitidas(ByVal InfoADividir) As String
        Dim k As Long
        GrabarEmitidas = ""
        Dim VectorTra() As String = Split(InfoADividir, "|")
        ' Uppercased tag names indexed by role: 0 response line, 1 serial, 2 issue date, 3 record
        ' state, 4 error code, 5 error description, 6 CSV, 7 SOAP faultstring, 9 NIF, 10
        ' submission state, 11 communication type, 12 presenter NIF.
        Dim ConstIVA(13) As String
        Dim Resultadoarray() As String = {}
        Dim COLEMITIDA, COLEMITIDADetalles, COLEMITIDADetalle, COLSUJETOEXENTO, colSUJETONOEXENTO
        Dim rres As New NSFileControl4.NSFile("", "", False), RESFACTURA As New NSFileControl4.NSFile("", "", False)
        Dim ARESPUESTAS As New System.Text.StringBuilder
        Dim MPosIni As String = ""
        Dim MPosFin As String = ""
        Dim ElEstado As String = ""
        Dim MCodigo As String = ""
        Dim MDescripcion As String = ""
        Dim ElCSV As String = ""
        Dim Nif As String = ""
        Dim Serie As String = ""
        Dim ElTipoComunicacion As String
        Dim LaFechaExpedicionFactura As String = ""
        Dim ResTipoContraparte As String = ""
        Dim ResContraparte As String = ""
        Dim ElEnvio As String = ""
        Dim ErrorGrave As String = ""
        Dim IdContraparte As String = ""
        Dim NifPresentador As String = ""
        Dim ElMensajeCatch As String = ""
        Dim ElPeriodo As String = ""
        Dim ELAnyo As String = ""
        Dim PosEI As Integer, PosEF As Integer
        Dim BaseImponible As Double
        Dim ErrorCatch As Boolean = False

        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        ' Raised so that a large invoice book can deserialize. A longer JSON string throws, and
        ' because this runs outside any Try, that exception reaches the caller.
        jss.MaxJsonLength = 10000000

        ' Fills the class-level list that the matching loop below walks, while the XML reply is
        ' kept as raw text.
        ELLIBROEMITIDASAGENERAR = jss.Deserialize(Of List(Of COLEMITIDAS))(VectorTra(0))
        Dim ElXml = VectorTra(1)

        ' The tag names depend on EsIVA: with it set they carry sii or siiR prefixes, otherwise
        ' ns4 or no prefix.
        If EsIVA Then
            ConstIVA(0) = UCase("siiR:respuestalinea")
            ConstIVA(1) = UCase("sii:NumSerieFacturaEmisor")
            ConstIVA(2) = UCase("sii:FechaExpedicionFacturaEmisor")
            ConstIVA(3) = UCase("siiR:EstadoRegistro")
            ConstIVA(4) = UCase("siiR:CodigoErrorRegistro")
            ConstIVA(5) = UCase("siiR:DescripcionErrorRegistro")
            ConstIVA(6) = UCase("siiR:CSV")
            ConstIVA(7) = UCase("faultstring")
            ConstIVA(8) = UCase("<div class=""AEAT_bloque_errores"">")
            ConstIVA(9) = UCase("sii:NIF")
            ConstIVA(10) = UCase("siiR:EstadoEnvio")
            ConstIVA(11) = UCase("sii:TipoComunicacion")
            ConstIVA(12) = UCase("sii:NIFPresentador")
        Else
            ConstIVA(0) = UCase("ns4:respuestalinea")
            ConstIVA(1) = UCase("NumSerieFacturaEmisor")
            ConstIVA(2) = UCase("FechaExpedicionFacturaEmisor")
            ConstIVA(3) = UCase("ns4:EstadoRegistro")
            ConstIVA(4) = UCase("ns4:CodigoErrorRegistro")
            ConstIVA(5) = UCase("ns4:DescripcionErrorRegistro")
            ConstIVA(6) = UCase("ns4:CSV")
            ConstIVA(7) = UCase("faultstring")
            ConstIVA(8) = UCase("<div class=""AEAT_bloque_errores"">")
            ConstIVA(9) = UCase("NIF")
            ConstIVA(10) = UCase("ns4:EstadoEnvio")
            ConstIVA(11) = UCase("sii:TipoComunicacion")
            ConstIVA(12) = UCase("NIF")
        End If

        ' Tag names are searched without the angle bracket in an uppercased copy, and the
        ' positions are then applied to the original text, so extracted values keep their case.
        ' Only the first occurrence of each tag in the reply is found.
        PosEI = InStr(1, UCase(ElXml), ConstIVA(6))
        PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(6))
        ' A reply with no CSV was not accepted as a whole. If record-level error codes are
        ' present, processing falls through to the per-line loop; otherwise a SOAP faultstring is
        ' looked for.
        If PosEI = 0 And PosEF = 0 Then
            'Si no tiene CSV se ha producido un error
            PosEI = InStr(1, UCase(ElXml), ConstIVA(4))
            PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(4))
            If PosEI = 0 And PosEF = 0 Then
                PosEI = InStr(1, UCase(ElXml), ConstIVA(7))
                PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(7))
                ' Reached only when neither a CSV nor an error code appears. Without a faultstring
                ' either, the raw XML is returned so the user still sees something.
                If PosEI = 0 And PosEF = 0 Then
                    GrabarEmitidas = GrabarEmitidas & "ERROR No se consigue procesar el fichero, este contiene lo siguiente:" & vbCrLf & vbCrLf & "..." & ElXml 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                    Exit Function
                Else
                    ' ERRORGRAVE and ErrorGrave are the same variable, because VB names ignore
                    ' case. The fault text is classified below, and every branch exits before the
                    ' tables are opened.
                    ERRORGRAVE = Mid(ElXml, PosEI + Len("/" & ConstIVA(7)), PosEF - PosEI - Len("/" & ConstIVA(7)) - 1)
                    ' The handshake text must match exactly, while the next two checks are
                    ' case-insensitive substrings. Any other non-blank fault text is shown as it
                    ' is.
                    If ERRORGRAVE = "Remote host closed connection during handshake" Then
                        GrabarEmitidas = GrabarEmitidas & "Error en el envio: El servidor de Hacienda ha cortado la comunicación con su PC. Inténtelo de nuevo mas tarde." & vbCrLf & "Si el error persiste, contacte asistencia técnica " 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                        Exit Function
                    ElseIf InStr(UCase(ERRORGRAVE), "DB2 NO") <> 0 Then
                        GrabarEmitidas = "Error en el envio: El servidor de Hacienda devuelve el mensaje de que la conexión con ella no está disponible. Inténtelo de nuevo mas tarde." & vbCrLf & "Si el error persiste, contacte asistencia técnica " 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                        Exit Function
                    ElseIf InStr(UCase(ERRORGRAVE), "NOT SEND") <> 0 Then
                        GrabarEmitidas = GrabarEmitidas & "Error en el envio: El servidor de Hacienda devuelve el mensaje de que la conexión con ella no está disponible. Inténtelo de nuevo mas tarde." & vbCrLf & "Si el error persiste, contacte asistencia técnica " 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                        Exit Function
                    ElseIf Trim(ERRORGRAVE) <> "" Then
                        GrabarEmitidas = GrabarEmitidas & "Error en el envio: " & ERRORGRAVE 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                        Exit Function
                    Else
                        GrabarEmitidas = GrabarEmitidas & "El fichero no se ha presentado en Hacienda, intente presentar de nuevo, si la incidencia persiste, contacte con soporte técnico" 'Solo lo ponemos porque no se consigue procesar el fichero y no podemos mostar otro mensaje, y de esta manera es donde lo tenemos
                        Exit Function
                    End If
                End If
            End If
        ElseIf Val(PosEI) <> 0 Then
            ' Value extraction: for <siiR:CSV>ABC</siiR:CSV>, PosEI is 2 and PosEF is 15 (the
            ' slash). The start is 2 + 9 = 11 and the length is 15 - 2 - 9 - 1 = 3, giving ABC.
            ' The extra slash in the length covers the opening tag's closing bracket, and the -1
            ' drops the '<'.
            ElCSV = Mid(ElXml, PosEI + Len("/" & ConstIVA(6)), PosEF - PosEI - Len("/" & ConstIVA(6)) - 1)
            PosEI = InStr(1, UCase(ElXml), ConstIVA(10))
            PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(10))
            If Not PosEI = 0 And Not PosEF = 0 Then
                ElEnvio = Mid(ElXml, PosEI + Len("/" & ConstIVA(10)), PosEF - PosEI - Len("/" & ConstIVA(10)) - 1)
            End If
            PosEI = InStr(1, UCase(ElXml), ConstIVA(11))
            PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(11))
            If Not PosEI = 0 And Not PosEF = 0 Then
                ElTipoComunicacion = Mid(ElXml, PosEI + Len("/" & ConstIVA(11)), PosEF - PosEI - Len("/" & ConstIVA(11)) - 1)
                ElTipoComunicacion = Replace(ElTipoComunicacion, vbCrLf, "")
            End If
            PosEI = InStr(1, UCase(ElXml), ConstIVA(12))
            PosEF = InStr(1, UCase(ElXml), "/" & ConstIVA(12))
            If Not PosEI = 0 And Not PosEF = 0 Then
                NifPresentador = Mid(ElXml, PosEI + Len("/" & ConstIVA(12)), PosEF - PosEI - Len("/" & ConstIVA(12)) - 1)
                NifPresentador = Replace(NifPresentador, vbCrLf, "")
            End If
        End If

        ' Splits the reply into one string per response line. Each slice runs from the tag name to
        ' just before the closing slash, so with tag X, '<X>a</X>' gives 'X>a<', and the remainder
        ' resumes after the closing tag. An opening tag without a closing one gives Mid a negative
        ' length, which throws.
        Dim ALosRegistros As String = ElXml
        Do
            PosEI = InStr(1, UCase(ALosRegistros), ConstIVA(0))
            PosEF = InStr(1, UCase(ALosRegistros), "/" & ConstIVA(0))
            If PosEI = 0 Then Exit Do
            ' The array grows by one per block. If no block is found it stays empty, UBound is -1,
            ' and the record loop below never runs.
            ReDim Preserve Resultadoarray(k)
            Resultadoarray(k) = Mid(ALosRegistros, PosEI, PosEF - PosEI)
            ALosRegistros = Mid(ALosRegistros, PosEF + Len("/" & ConstIVA(0) & ">"))
            k = k + 1
        Loop

        ' Both tables are opened here and closed in the Finally below, so every path after this
        ' point releases them.
        MainMenu.SharedSubs.OpenTable(rres, Empresa, "NSSII", DatosDir)
        MainMenu.SharedSubs.OpenTable(RESFACTURA, Empresa, "IVA01", DatosDir)
        Try
            For k = 0 To UBound(Resultadoarray)
                ' Per-record fields are reset on each pass so that a missing optional tag does not
                ' carry over the previous record's value; Nif and ElTipoComunicacion are not
                ' reset.
                Serie = ""
                ElEstado = ""
                MCodigo = ""
                MDescripcion = ""
                LaFechaExpedicionFactura = ""
                NifPresentador = ""
                ErrorGrave = ""
                BaseImponible = 0
                PosEI = InStr(1, UCase(Resultadoarray(k)), ConstIVA(1))
                PosEF = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(1))
                ' The serial is the key that matches this response line to the deserialized
                ' invoices below.
                Serie = Mid(Resultadoarray(k), PosEI + Len("/" & ConstIVA(1)), PosEF - PosEI - Len("/" & ConstIVA(1)) - 1)
                PosEI = InStr(1, UCase(Resultadoarray(k)), ConstIVA(2))
                PosEF = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(2))
                LaFechaExpedicionFactura = Mid(Resultadoarray(k), PosEI + Len("/" & ConstIVA(2)), PosEF - PosEI - Len("/" & ConstIVA(2)) - 1)
                PosEI = InStr(1, UCase(Resultadoarray(k)), ConstIVA(3))
                PosEF = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(3))
                ElEstado = Mid(Resultadoarray(k), PosEI + Len("/" & ConstIVA(3)), PosEF - PosEI - Len("/" & ConstIVA(3)) - 1)
                ElEstado = Replace(ElEstado, vbCrLf, "")
                ' Error code and description are read only when the state, with line breaks
                ' removed, is not CORRECTO in any letter case. The description is passed through
                ' LimpiarErroresLetrasXMLHacienda before it is stored.
                If Not UCase(ElEstado) = "CORRECTO" Then
                    'Si no es correcto en estado
                    PosEI = InStr(1, UCase(Resultadoarray(k)), ConstIVA(4))
                    PosEF = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(4))
                    If Not PosEI = 0 And Not PosEF = 0 Then
                        MCodigo = Mid(Resultadoarray(k), PosEI + Len("/" & ConstIVA(4)), PosEF - PosEI - Len("/" & ConstIVA(4)) - 1)

                        PosEI = InStr(1, UCase(Resultadoarray(k)), ConstIVA(5))
                        PosEF = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(5))
                        MDescripcion = Mid(Resultadoarray(k), PosEI + Len("/" & ConstIVA(5)), PosEF - PosEI - Len("/" & ConstIVA(5)) - 1)

                        MDescripcion = LimpiarErroresLetrasXMLHacienda(MDescripcion)
                    End If
                End If


                Dim PosEINif As Integer = InStr(1, UCase(Resultadoarray(k)), ConstIVA(9))
                Dim PosEFNif As Integer = InStr(1, UCase(Resultadoarray(k)), "/" & ConstIVA(9))
                If Not Val(PosEINif) = 0 And Not Val(PosEFNif) = 0 Then
                    Nif = Mid(Resultadoarray(k), PosEINif + Len("/" & ConstIVA(9)), PosEFNif - PosEINif - Len("/" & ConstIVA(9)) - 1)
                End If

                Serie = Replace(Serie, vbCrLf, "")
                MDescripcion = Replace(MDescripcion, vbCrLf, "")
                ElEstado = Replace(ElEstado, vbCrLf, "")
                ElTipoComunicacion = Replace(ElTipoComunicacion, vbCrLf, "")

                ' Errors raised while updating the tables for one response line are caught here,
                ' so the remaining lines are still processed; only the last message survives in
                ' ElMensajeCatch.
                Try
                    For Each COLEMITIDA In ELLIBROEMITIDASAGENERAR
                        'Guardar en la factura el estado asociado o su error '
                        If COLEMITIDA.COLEM04NUMSERIEFACTURAEMISOR = Serie Then
                            If Not Trim(COLEMITIDA.COLEM49IDSII) = "" Then
                                rres.Filter("ID =" & COLEMITIDA.COLEM49IDSII, 0, 2000000000, "", "")

                                RESFACTURA.Filter("ID SII =" & COLEMITIDA.COLEM49IDSII, 0, 2000000000, "", "")
                                If Not RESFACTURA.RecordCount = 0 Then
                                    ' Every IVA01 record carrying the same SII id gets the
                                    ' two-digit period: '3' becomes '003' and Right keeps '03',
                                    ' while '12' stays '12'.
                                    Do Until RESFACTURA.Eof
                                        RESFACTURA.Edit()
                                        RESFACTURA.KField(38, 0) = Right("00" & COLEMITIDA.COLEM02PERIODOLIQUIDACIONPERIODO, 2)
                                        RESFACTURA.Update()
                                        RESFACTURA.MoveNext(True)
                                    Loop
                                End If

                                ' The counterpart shown in the summary is the NIF when present,
                                ' otherwise the other identifier, otherwise blank.
                                ResTipoContraparte = COLEMITIDA.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON
                                If Not Trim(COLEMITIDA.COLEM42FACTURAEXPEDIDACONTRAPARTENIF) = "" Then
                                    ResContraparte = COLEMITIDA.COLEM42FACTURAEXPEDIDACONTRAPARTENIF
                                ElseIf Not COLEMITIDA.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID = "" Then
                                    ResContraparte = COLEMITIDA.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID
                                Else
                                    ResContraparte = ""
                                End If

                                ' A FACTURA DUPLICADA description is stored and reported as
                                ' CORRECTO. Any other outcome uses the uppercased record state.
                                If UCase(Trim(MDescripcion)) = "FACTURA DUPLICADA" Then
                                    ErrorGrave = "CORRECTO"
                                Else
                                    ErrorGrave = UCase(ElEstado)
                                End If

                                IdContraparte = Trim(COLEMITIDA.COLEM50INCIDENCIASFRA)

                                ' An existing NSSII row for this SII id is only edited, keeping
                                ' its invoice data. A new row is first filled with the invoice
                                ' details, and the status fields after the If are written in both
                                ' cases.
                                If rres.RecordCount <> 0 Then
                                    rres.Edit()
                                Else
                                    rres.AddNew()
                                    rres.KField(99, 0) = COLEMITIDA.COLEM49IDSII 'Actualizar el estado de la emitida

                                    'Grabar el historial de la emitida
                                    If Not COLEMITIDA.COLEM42FACTURAEXPEDIDACONTRAPARTENIF = "" Then
                                        rres.KField(1, 0) = COLEMITIDA.COLEM42FACTURAEXPEDIDACONTRAPARTENIF
                                    Else
                                        rres.KField(1, 0) = COLEMITIDA.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID
                                    End If
                                    If IsDate(COLEMITIDA.COLEM06FECHAEXPEDICIONFACTURAEMISOR) Then
                                        rres.KField(2, 0) = COLEMITIDA.COLEM06FECHAEXPEDICIONFACTURAEMISOR
                                    Else
                                        rres.KField(2, 0) = COLEMITIDA.COLEM06FECHAEXPEDICIONFACTURAEMISOR
                                    End If
                                    rres.KField(3, 0) = COLEMITIDA.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON

                                    If IsDate(COLEMITIDA.COLEM16FACTURAEXPEDIDAFECHAOPERACION) Then
                                        rres.KField(4, 0) = COLEMITIDA.COLEM16FACTURAEXPEDIDAFECHAOPERACION
                                    Else
                                        rres.KField(4, 0) = COLEMITIDA.COLEM16FACTURAEXPEDIDAFECHAOPERACION
                                    End If

                                    ' The base imponible is the sum, across all detail lines, of
                                    ' the exempt and non-exempt bases. For example, an exempt 100
                                    ' plus a non-exempt 250.5 gives 350.5.
                                    If COLEMITIDA.COLEMITIDASDETALLES.Count > 0 Then

                                        For Each COLEMITIDADetalle In COLEMITIDA.COLEMITIDASDETALLES
                                            If COLEMITIDADetalle.DETEM02DESGLOSEFACTURASUJETAEXENTA.Count > 0 Then
                                                For Each COLSUJETOEXENTO In COLEMITIDADetalle.DETEM02DESGLOSEFACTURASUJETAEXENTA
                                                    BaseImponible += cCDbl(COLSUJETOEXENTO.DETEMSUJEX02DETALLEXENTABASEIMPONIBLE)
                                                Next
                                            End If

                                            If COLEMITIDADetalle.DETEM03DESGLOSEFACTURASUJETANOEXENTA.Count > 0 Then
                                                For Each colSUJETONOEXENTO In COLEMITIDADetalle.DETEM03DESGLOSEFACTURASUJETANOEXENTA
                                                    BaseImponible += cCDbl(colSUJETONOEXENTO.DETEMSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE)
                                                Next
                                            End If

                                        Next

                                    End If
                                    rres.KField(5, 0) = BaseImponible 'Base Imponible
                                    rres.KField(6, 0) = COLEMITIDA.COLEM46CUOTADEDUCIBLE 'Cuota Soportada
                                    rres.KField(7, 0) = COLEMITIDA.COLEM21FACTURAEXPEDIDAIMPORTETOTAL
                                    rres.KField(8, 0) = COLEMITIDA.COLEM04NUMSERIEFACTURAEMISOR
                                    ' Field 10 is 'A' plus the first two characters of the third
                                    ' input part. Field 11 is the period padded to two digits, the
                                    ' same way as in the IVA01 update above.
                                    rres.KField(10, 0) = "A" & Left(VectorTra(2), 2)
                                    rres.KField(11, 0) = Right("00" & COLEMITIDA.COLEM02PERIODOLIQUIDACIONPERIODO, 2)
                                    rres.KField(12, 0) = COLEMITIDA.COLEM07FACTURAEXPEDIDATIPOFACTURA
                                    rres.KField(13, 0) = COLEMITIDA.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA
                                    rres.KField(14, 0) = COLEMITIDA.COLEM17FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIA

                                    ''Añadidos tras implantación real. Los guardMos para todos los casos
                                    rres.KField(15, 0) = COLEMITIDA.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE
                                    rres.KField(19, 0) = COLEMITIDA.COLEM35FACTURAEXPEDIDAEMITIDAPORTERCEROSODESTINATARIO
                                    rres.KField(22, 0) = COLEMITIDA.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE
                                    rres.KField(23, 0) = COLEMITIDA.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS
                                    rres.KField(28, 0) = COLEMITIDA.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION
                                End If

                                ' Status fields: 93 is the submission state; 94 is the
                                ' communication type and ErrorGrave joined by a space; 95 is the
                                ' raw state; 96 is a timestamped text combining the state,
                                ' ErrorGrave and the incidences text; 98 marks the row as issued.
                                rres.KField(92, 0) = "0"
                                rres.KField(93, 0) = ElEnvio
                                rres.KField(94, 0) = Trim(ElTipoComunicacion & " " & ErrorGrave)
                                rres.KField(95, 0) = ElEstado
                                rres.KField(96, 0) = Now() & " Estado: " & ElEstado & ".  " & vbCrLf & ErrorGrave & vbCrLf & vbCrLf & IdContraparte
                                rres.KField(98, 0) = "EMITIDAS"
                                rres.Update()


                                ' One summary line per matched invoice: counterpart id,
                                ' counterpart name, serial, state and ErrorGrave, separated by
                                ' tabs and ending in CRLF.
                                ARESPUESTAS.Append(ResContraparte)
                                ARESPUESTAS.Append(vbTab)
                                ARESPUESTAS.Append(ResTipoContraparte)
                                ARESPUESTAS.Append(vbTab)
                                ARESPUESTAS.Append(Serie)
                                ARESPUESTAS.Append(vbTab)
                                ARESPUESTAS.Append(ElEstado)
                                ARESPUESTAS.Append(vbTab)
                                ARESPUESTAS.Append(ErrorGrave)
                                ARESPUESTAS.Append(vbCrLf)

                                ' The year and period of the last matched invoice choose the
                                ' archive folder. If nothing matched, they stay empty.
                                ELAnyo = COLEMITIDA.COLEM01PERIODOLIQUIDACIONEJERCICIO
                                ElPeriodo = COLEMITIDA.COLEM02PERIODOLIQUIDACIONPERIODO

                            End If
                        End If
                    Next
                Catch ex As Exception
                    ErrorCatch = True
                    ElMensajeCatch = ex.Message
                End Try
            Next
        Catch ex As Exception
            ErrorCatch = True
            ElMensajeCatch = ex.Message
        Finally
            rres.CloseDB()
            RESFACTURA.CloseDB()
        End Try

        ' Any caught error returns only its message, discards the summary and skips archiving,
        ' although rows already updated stay written.
        If ErrorCatch Then
            GrabarEmitidas = ElMensajeCatch
        Else
            If Not Directory.Exists(SIIXMLDir + "\" + ELAnyo + "\" + ElPeriodo + "\") Then
                Directory.CreateDirectory(SIIXMLDir + "\" + ELAnyo + "\" + ElPeriodo + "\")
            End If

            File.WriteAllText(SIIXMLDir + "\" + ELAnyo + "\" + ElPeriodo + "\" & "Respuesta_" & VectorTra(3) & "_Emitidas_" & Right("00" & VectorTra(4), 2) & "_" & Now.ToFileTime & ".xml", ElXml)
            GrabarEmitidas = ARESPUESTAS.ToString
        End If

    End Function

#End Region

End Class
