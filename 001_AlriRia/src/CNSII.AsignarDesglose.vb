' Turns one tax line of an issued invoice into the breakdown record for its breakdown type and
' checks it along the way. AsignarDesglose branches on TIPODESGLOSE and reads base, rate, quota
' and surcharge values from TRANSDET. It maps the operation keys to an exemption cause or a
' non-exempt type, then either adds a new record to a collection on COLEMDET or sets an
' amount-and-flag pair on it. Each problem is reported three ways at once: appended to
' Sberrores(1) for warnings or Sberrores(2) for serious errors, appended to COLEM's incidence
' text, and raised in COLEM's invoice state. The caller keeps CuotaDeducible and BaseTotal across
' calls, so it must pass the same variables for every line of one invoice.
Imports Infragistics.Excel

Partial Public Class CNSII

    ''' <summary>
    ''' Called once per tax line. COLEM, COLEMDET and TRANSDET are late-bound Objects, so every
    ''' property used here is resolved at run time, and a missing member only fails when its branch
    ''' runs. Sberrores must have at least indices 1 and 2. InfoErrorDet ends up holding the last
    ''' message written, or keeps its value if none is written. A warning sets state 2 only when the
    ''' state is below 3, while a serious error sets 3 unconditionally, so a state of 3 is never
    ''' lowered by a later line.
    ''' </summary>
    Public Sub AsignarDesglose(COLEM As Object, COLEMDET As Object, TRANSDET As Object, ByVal TIPODESGLOSE As Long, ByVal CLAVEOPERACION1 As String, ByVal CLAVEOPERACION2 As String, ByVal InfoErrorBase As String, ByRef Sberrores() As System.Text.StringBuilder, ByRef InfoErrorDet As String, ByRef CuotaDeducible As Double, ByRef BaseTotal As Double)
        Select Case TIPODESGLOSE
            Case 0
                ' Type 0 overwrites the running deductible quota with zero instead of adding to
                ' it, discarding what earlier lines of the invoice accumulated. No record is
                ' created and BaseTotal is left untouched.
                CuotaDeducible = 0
            Case 1 'SUJETA Y EXENTA, Q PUEDE TENER CLAVES EXENTA Y NO SUJETA
                ' Exempt delivery record. The keys are tested in this fixed order, either key can
                ' match, and the first match wins. For example, CLAVEOPERACION1 = "X5" with
                ' CLAVEOPERACION2 = "X0" gives E1, not E5, because X0 is tested first.
                Dim DETEMSUJEX As Object = New DETEMSUJEX
                If CLAVEOPERACION1 = "X0" Or CLAVEOPERACION2 = "X0" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E1"
                ElseIf CLAVEOPERACION1 = "X1" Or CLAVEOPERACION2 = "X1" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E2"
                ElseIf CLAVEOPERACION1 = "X2" Or CLAVEOPERACION2 = "X2" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E3"
                ElseIf CLAVEOPERACION1 = "E" Or CLAVEOPERACION2 = "E" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E2"
                ElseIf CLAVEOPERACION1 = "EI" Or CLAVEOPERACION2 = "EI" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E3"
                ElseIf CLAVEOPERACION1 = "X4" Or CLAVEOPERACION2 = "X4" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E4"
                ElseIf CLAVEOPERACION1 = "X5" Or CLAVEOPERACION2 = "X5" Then
                    DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E5"
                ElseIf CLAVEOPERACION1 = "X6" Or CLAVEOPERACION2 = "X6" Then
                    ' EsIVA is a class member, not a parameter, so the same key maps differently
                    ' depending on the regime set on the instance: X6 gives E6 under IVA and E8
                    ' otherwise.
                    If EsIVA = True Then
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E6"
                    Else
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E8"
                    End If
                ElseIf CLAVEOPERACION1 = "X7" Or CLAVEOPERACION2 = "X7" Then
                    ' X7 maps to E6 in both regimes; under IVA it is also reported as a warning,
                    ' since the message treats the key as belonging only to the other regime.
                    If EsIVA = True Then
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: LA CLAVE X7 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E6"
                    End If
                ElseIf CLAVEOPERACION1 = "X8" Or CLAVEOPERACION2 = "X8" Then
                    ' Under IVA, X8 becomes E6 with a warning; under the other regime it maps to
                    ' E7 without any message.
                    If EsIVA = True Then
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: LA CLAVE X8 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E7"
                    End If
                Else
                    ' Si se produce el error por que no se ajusta NSJ con cuota a ninguna clave, le imponemos la que procede
                    If EsIVA = True Then
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    Else
                        DETEMSUJEX.DETEMSUJEX01DETALLEXENTACAUSAEXENCION = "E8"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X8, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    End If
                    ' This sits after both regime branches, so the warning state applies whichever
                    ' fallback cause was used.
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                ' The stored base is rounded to two decimals, but BaseTotal adds the raw IVABASE,
                ' so the total can differ from the sum of stored bases by rounding residues. Only
                ' this branch adds to BaseTotal; types 5 and 9 do not.
                DETEMSUJEX.DETEMSUJEX02DETALLEXENTABASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                BaseTotal += TRANSDET.IVABASE
                ' An exempt line is expected to have no quota. A nonzero quota is only reported,
                ' not cleared, and is not added to CuotaDeducible, so the invoice total will not
                ' match the base.
                If TRANSDET.IVACUOTAIVAIGIC <> 0 Then
                    InfoErrorDet = "ERROR: LA EXPORTACIÓN TIENE UNA CUOTA DE IMPUESTO EN EL LIBRO. EL TOTAL FACTURA NO COINCIDIRÁ CON LA BASE, CORRIJA EN SELVORIO" & vbCrLf
                    Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                ' The record is added even after a fallback cause or a quota warning, so each call
                ' of type 1 adds exactly one record.
                COLEMDET.DETEM02DESGLOSEFACTURASUJETAEXENTA.Add(DETEMSUJEX)
            Case 2, 3 'NO EXENTA, Q PUEDE TENER CUALQUIER TIPO DE NO EXENTA O S2
                ' Non-exempt delivery record for types 2 and 3.
                Dim DETEMSUJNOEX As Object = New DETEMSUJNOEX
                ' S1 or S2 is decided by the detail object's own breakdown-type field, not by the
                ' TIPODESGLOSE argument, so the two must agree. A field value of 2 gives S1; any
                ' other value, 3 included, gives S2.
                If COLEMDET.DETEM01FACTURATIPODESGLOSE() = 2 Then
                    DETEMSUJNOEX.DETEMSUJNOEX01TIPONOEXENTA = "S1"
                Else
                    DETEMSUJNOEX.DETEMSUJNOEX01TIPONOEXENTA = "S2"
                End If
                ' Rate and surcharge type are copied from TRANSDET as they are, while base and
                ' both quotas are rounded to two decimals.
                DETEMSUJNOEX.DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO = TRANSDET.IVAPORCIVAIGIC
                DETEMSUJNOEX.DETEMSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                DETEMSUJNOEX.DETEMSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA = Main1.RoundD(TRANSDET.IVACUOTAIVAIGIC, 2)
                DETEMSUJNOEX.DETEMSUJNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA = TRANSDET.IVARE
                DETEMSUJNOEX.DETEMSUJNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA = Main1.RoundD(TRANSDET.IVACUOTARE, 2)
                ' The unrounded quota is added to the running total, even when a check below
                ' reports a serious error.
                CuotaDeducible += TRANSDET.IVACUOTAIVAIGIC
                ' Validar Tipo de Operacion segun Tipo de Impositivo a partir de los años 2013, 2014, 2015
                If DETEMSUJNOEX.DETEMSUJNOEX01TIPONOEXENTA = "S2" And Not (Val(DETEMSUJNOEX.DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO) = 0) Then
                    InfoErrorDet = "ERROR GRAVE: LA INVERSIÓN DE SUJETO PASIVO TIENE ASIGNADO UN TIPO IMPOSITIVO QUE NO ES CERO, HACIENDA DENEGARÁ LA FACTURA" & vbCrLf
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    COLEM.COLEM00ESTADOFACTURA = 3
                End If
                ' Rate checks against the issue year differ by regime. Under IVA the rate is
                ' compared numerically through Val; otherwise it is compared as exact text, so "9"
                ' matches but "9,00" does not.
                If EsIVA Then
                    ' Example: a rate of 16 on an invoice issued in 2013 gives a year greater than
                    ' 2012 and is reported; the same rate in 2012 passes.
                    If (Val(TRANSDET.IVAPORCIVAIGIC) = 8 Or Val(TRANSDET.IVAPORCIVAIGIC) = 16 Or Val(TRANSDET.IVAPORCIVAIGIC) = 18) AndAlso Year(COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR()) > 2012 Then
                        InfoErrorDet = "ERROR GRAVE: EL TIPO IMPOSITIVO " & TRANSDET.IVAPORCIVAIGIC & "% SOLO ES PERMITIDO PARA FECHA DE OPERACIÓN INFERIOR O IGUAL AL AÑO 2012" & vbCrLf
                        Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        COLEM.COLEM00ESTADOFACTURA = 3
                    End If
                    ' Surcharge types "1" and "4" are compared as text and are rejected only for
                    ' issue years after 2012.
                    If (TRANSDET.IVARE = "1" Or TRANSDET.IVARE = "4") AndAlso Year(COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR()) > 2012 Then
                        InfoErrorDet = "ERROR GRAVE: EL RECARGO DE EQUIVALENCIA " & TRANSDET.IVARE & "% SOLO ES PERMITIDO PARA FECHA DE OPERACIÓN INFERIOR O IGUAL AL AÑO 2012" & vbCrLf
                        Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        COLEM.COLEM00ESTADOFACTURA = 3
                    End If
                Else
                    ' Rate texts 2, 2,75, 9, 13 and 35 are rejected for issue years after 2012.
                    ' The 2,75 case matches only when the rate text uses a comma as its decimal
                    ' separator.
                    If TRANSDET.IVAPORCIVAIGIC = "2" Or TRANSDET.IVAPORCIVAIGIC = "2,75" Or TRANSDET.IVAPORCIVAIGIC = "2,75" Or TRANSDET.IVAPORCIVAIGIC = "9" Or TRANSDET.IVAPORCIVAIGIC = "13" Or TRANSDET.IVAPORCIVAIGIC = "35" Then
                        If Year(COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR()) > 2012 Then
                            InfoErrorDet = "ERROR GRAVE: EL TIPO IMPOSITIVO " & TRANSDET.IVAPORCIVAIGIC & "% SOLO ES PERMITIDO PARA FECHA DE OPERACIÓN INFERIOR O IGUAL AL AÑO 2012" & vbCrLf
                            Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                            COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                            COLEM.COLEM00ESTADOFACTURA = 3
                        End If
                    ElseIf TRANSDET.IVAPORCIVAIGIC = "7" Then
                        If Year(COLEM.COLEM06FECHAEXPEDICIONFACTURAEMISOR()) = 2019 Then
                            InfoErrorDet = "ERROR GRAVE: EL TIPO IMPOSITIVO " & TRANSDET.IVAPORCIVAIGIC & "% SOLO ES PERMITIDO PARA FECHA DE OPERACIÓN SUPERIOR O IGUAL AL AÑO 2012 E INFERIOR O IGUAL A 2018" & vbCrLf
                            Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                            COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                            COLEM.COLEM00ESTADOFACTURA = 3
                        End If
                    End If
                End If
                ' The record is added even after a serious error; the error is carried by the
                ' invoice state, not by leaving the record out.
                COLEMDET.DETEM03DESGLOSEFACTURASUJETANOEXENTA.Add(DETEMSUJNOEX)
            ' Non-subject deliveries set an amount and its Tiene flag directly on COLEMDET instead
            ' of adding a record. The amount is assigned, not summed, so a second line of the same
            ' kind on one invoice replaces the first.
            Case 4 'NO SUJETA
                ' Y is checked on both keys, W only on the first. A line whose only W is in
                ' CLAVEOPERACION2 falls through to the Y1 test and then to the error branch.
                If CLAVEOPERACION1 = "Y" Or CLAVEOPERACION2 = "Y" Then
                    COLEMDET.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1
                    COLEMDET.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACION = Main1.RoundD(TRANSDET.IVABASE, 2)
                ElseIf CLAVEOPERACION1 = "W" Then
                    COLEMDET.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1
                    COLEMDET.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACION = Main1.RoundD(TRANSDET.IVABASE, 2)
                    ' For W, a nonzero quota is a serious error, and the message wording depends
                    ' on EsIVA. The amount has already been stored above, so it stays set despite
                    ' the error.
                    If Val(TRANSDET.IVACUOTAIVAIGIC) <> 0 Then
                        If EsIVA Then
                            InfoErrorDet = "ERROR GRAVE: OPERACIONES SUJETAS AL IPSI / IGIC NO DEBEN TENER CUOTA AL SER NO SUJETAS, CORREGIR EN SELVORIO" & vbCrLf
                        Else
                            InfoErrorDet = "ERROR GRAVE: OPERACIONES SUJETAS AL IPSI / IVA NO DEBEN TENER CUOTA AL SER NO SUJETAS, CORREGIR EN SELVORIO" & vbCrLf
                        End If

                        Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        COLEM.COLEM00ESTADOFACTURA = 3
                    End If
                ElseIf CLAVEOPERACION1 = "Y1" Or CLAVEOPERACION2 = "Y1" Then
                    ' Y1 fills the articles 7/14 amount under IVA and the article 9 amount
                    ' otherwise, each with its own Tiene flag.
                    If EsIVA Then
                        COLEMDET.DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1
                        COLEMDET.DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    Else
                        COLEMDET.DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1
                        COLEMDET.DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    End If
                Else
                    ' Without a recognised key no breakdown is written for this line, so the
                    ' invoice cannot be sent and state 3 is forced.
                    InfoErrorDet = "ERROR GRAVE: NO SE HA PODIDO ASIGNAR EL DESGLOSE DE FACTRURA NO SUJETA, NO SE PUEDE PROCESAR PARA EL SII." & vbCrLf
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    COLEM.COLEM00ESTADOFACTURA = 3
                End If
            Case 5 'SUJETA Y EXENTA
                'PRESTACION DE SERVICIOS
                Dim DETEMPSSUEX As Object = New DETEMPSSUEX
                If CLAVEOPERACION1 = "X0" Or CLAVEOPERACION2 = "X0" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E1"
                ElseIf CLAVEOPERACION1 = "X1" Or CLAVEOPERACION2 = "X1" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E2"
                ElseIf CLAVEOPERACION1 = "X2" Or CLAVEOPERACION2 = "X2" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E3"
                ElseIf CLAVEOPERACION1 = "E" Or CLAVEOPERACION2 = "E" Or CLAVEOPERACION1 = "EI" Or CLAVEOPERACION2 = "EI" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E3"
                ElseIf CLAVEOPERACION1 = "X4" Or CLAVEOPERACION2 = "X4" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E4"
                ElseIf CLAVEOPERACION1 = "X5" Or CLAVEOPERACION2 = "X5" Then
                    DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E5"
                ElseIf CLAVEOPERACION1 = "X6" Or CLAVEOPERACION2 = "X6" Then
                    If EsIVA = True Then
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                    Else
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E8"
                    End If
                ElseIf CLAVEOPERACION1 = "X7" Or CLAVEOPERACION2 = "X7" Then
                    If EsIVA = True Then
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: LA CLAVE X7 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                    End If
                ElseIf CLAVEOPERACION1 = "X8" Or CLAVEOPERACION2 = "X8" Then
                    If EsIVA = True Then
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = UCase("ERROR: LA CLAVE X8 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS") & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E7"
                    End If
                Else
                    ' Si se produce el error por que no se ajusta NSJ con cuota a ninguna clave, le imponemos la que procede
                    If EsIVA = True Then
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    Else
                        DETEMPSSUEX.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION = "E8"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X8, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    End If
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                ' The base is rounded as in type 1, but here the raw base is not accumulated, so
                ' services lines never contribute to BaseTotal.
                DETEMPSSUEX.DETEMPSSUEX02DETALLEEXENTABASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                ' A nonzero quota on an exempt services line is only a warning; the record is
                ' still added below.
                If TRANSDET.IVACUOTAIVAIGIC <> 0 Then
                    InfoErrorDet = "ERROR: LA EXPORTACIÓN TIENE UNA CUOTA DE IMPUESTO EN EL LIBRO. EL TOTAL FACTURA NO COINCIDIRÁ CON LA BASE, CORRIJA EN SELVORIO" & vbCrLf
                    Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                COLEMDET.DETEM07DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETAEXENTA.Add(DETEMPSSUEX)
            Case 6, 7 ' PRESTACION DE SERVICIOS. NO EXENTA Q PUEDE TENER CUALQUIER TIPO DE NO EXENTA O S2
                ' Non-exempt services for types 6 and 7: S1 when the detail field is 6, otherwise
                ' S2. Only rate, base and quota are set. No surcharge fields are set, and none of
                ' the S2 or year checks made for types 2 and 3 run here.
                Dim DETEMPSSUJNOEX As Object = New DETEMPSSUJNOEX
                If COLEMDET.DETEM01FACTURATIPODESGLOSE() = 6 Then
                    DETEMPSSUJNOEX.DETEMPSSUJNOEX01TIPONOEXENTA = "S1"
                Else
                    DETEMPSSUJNOEX.DETEMPSSUJNOEX01TIPONOEXENTA = "S2"
                End If
                DETEMPSSUJNOEX.DETEMPSSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO = TRANSDET.IVAPORCIVAIGIC
                DETEMPSSUJNOEX.DETEMPSSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                DETEMPSSUJNOEX.DETEMPSSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA = Main1.RoundD(TRANSDET.IVACUOTAIVAIGIC, 2)
                COLEMDET.DETEM08DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETANOEXENTA.Add(DETEMPSSUJNOEX)
                ' The unrounded quota is accumulated, as for deliveries.
                CuotaDeducible += TRANSDET.IVACUOTAIVAIGIC
            Case 8
                ' Non-subject services recognise only Y and Y1, each on either key. W is not
                ' handled here and lands in the error branch.
                If CLAVEOPERACION1 = "Y" Or CLAVEOPERACION2 = "Y" Then
                    COLEMDET.DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1
                    COLEMDET.DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACION = Main1.RoundD(TRANSDET.IVABASE, 2)
                ElseIf CLAVEOPERACION1 = "Y1" Or CLAVEOPERACION2 = "Y1" Then
                    If EsIVA Then
                        COLEMDET.DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1
                        COLEMDET.DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    Else
                        COLEMDET.DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1
                        COLEMDET.DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    End If
                Else
                    InfoErrorDet = "ERROR GRAVE: NO SE HA PODIDO ASIGNAR EL DESGLOSE DE FACTURA PRESTACIÓN DE SERVICIOS NO SUJETA, NO SE PUEDE PROCESAR PARA EL SII." & vbCrLf
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    COLEM.COLEM00ESTADOFACTURA = 3
                End If
            Case 9
                ' Exempt delivery record for type 9. P, PI and PS are checked first and only on
                ' CLAVEOPERACION1, giving E5 under IVA and E2 otherwise. The remaining keys follow
                ' type 1's order, except that EI is not listed and so takes the fallback with a
                ' warning.
                Dim DETEMENSUEX As Object = New DETEMENSUEX
                If CLAVEOPERACION1 = "P" Or CLAVEOPERACION1 = "PI" Or CLAVEOPERACION1 = "PS" Then
                    If EsIVA Then
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E5"
                    Else
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E2"
                    End If
                ElseIf CLAVEOPERACION1 = "X0" Or CLAVEOPERACION2 = "X0" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E1"
                ElseIf CLAVEOPERACION1 = "X1" Or CLAVEOPERACION2 = "X1" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E2"
                ElseIf CLAVEOPERACION1 = "X2" Or CLAVEOPERACION2 = "X2" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E3"
                ElseIf CLAVEOPERACION1 = "E" Or CLAVEOPERACION2 = "E" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E2"
                ElseIf CLAVEOPERACION1 = "X4" Or CLAVEOPERACION2 = "X4" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E4"
                ElseIf CLAVEOPERACION1 = "X5" Or CLAVEOPERACION2 = "X5" Then
                    DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E5"
                ElseIf CLAVEOPERACION1 = "X6" Or CLAVEOPERACION2 = "X6" Then
                    If EsIVA = True Then
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                    Else
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E8"
                    End If
                ElseIf CLAVEOPERACION1 = "X7" Or CLAVEOPERACION2 = "X7" Then
                    If EsIVA = True Then
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: LA CLAVE X7 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                    End If
                ElseIf CLAVEOPERACION1 = "X8" Or CLAVEOPERACION2 = "X8" Then
                    If EsIVA = True Then
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: LA CLAVE X8 ES EXCLUSIVA AL RÉGIMEN DE IGIC. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                        If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                    Else
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E7"
                    End If
                Else
                    ' Si se produce el error por que no se ajusta NSJ con cuota a ninguna clave, le imponemos la que procede
                    If EsIVA = True Then
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E6"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X6, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    Else
                        DETEMENSUEX.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION = "E8"
                        InfoErrorDet = "ERROR: NO SE HA PODIDO ASIGNAR LA CLAVE DE EXENCIÓN. SE HA ASIGNADO LA CLAVE X8, EXENTA POR OTROS" & vbCrLf
                        Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                        COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    End If
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                ' The base is stored rounded; like type 5, this branch does not add to BaseTotal.
                DETEMENSUEX.DETEMENSUEX02DETALLEEXENTABASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                If TRANSDET.IVACUOTAIVAIGIC <> 0 Then
                    InfoErrorDet = "ERROR: LA EXPORTACIÓN TIENE UNA CUOTA DE IMPUESTO EN EL LIBRO. EL TOTAL FACTURA NO COINCIDIRÁ CON LA BASE, CORRIJA EN SELVORIO" & vbCrLf
                    Sberrores(1).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    If COLEM.COLEM00ESTADOFACTURA() < 3 Then COLEM.COLEM00ESTADOFACTURA = 2
                End If
                COLEMDET.DETEM12DESGLOSETIPOOPERACIONENTREGASUJETAEXENTA.Add(DETEMENSUEX)
            Case 10, 11
                ' Types 10 and 11 fill the same fields as types 2 and 3, surcharge included, with
                ' S1 only when the detail field is 10. They skip every rate, surcharge and S2
                ' check.
                Dim DETEMENSUNOEX As Object = New DETEMENSUNOEX
                If COLEMDET.DETEM01FACTURATIPODESGLOSE() = 10 Then
                    DETEMENSUNOEX.DETEMENSUNOEX01TIPONOEXENTA = "S1"
                Else
                    DETEMENSUNOEX.DETEMENSUNOEX01TIPONOEXENTA = "S2"
                End If
                DETEMENSUNOEX.DETEMENSUNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO = TRANSDET.IVAPORCIVAIGIC
                DETEMENSUNOEX.DETEMENSUNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE = Main1.RoundD(TRANSDET.IVABASE, 2)
                DETEMENSUNOEX.DETEMENSUNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA = Main1.RoundD(TRANSDET.IVACUOTAIVAIGIC, 2)
                DETEMENSUNOEX.DETEMENSUNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA = TRANSDET.IVARE
                DETEMENSUNOEX.DETEMENSUNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA = Main1.RoundD(TRANSDET.IVACUOTARE, 2)
                COLEMDET.DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA.Add(DETEMENSUNOEX)
                ' The unrounded quota is accumulated after the record is added; the two steps do
                ' not depend on each other.
                CuotaDeducible += TRANSDET.IVACUOTAIVAIGIC
            Case 12
                ' Non-subject delivery amounts follow the same Y and Y1 rules as type 8, checked
                ' on either key. Any other key is a serious error.
                If CLAVEOPERACION1 = "Y" Or CLAVEOPERACION2 = "Y" Then
                    COLEMDET.DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene = 1
                    COLEMDET.DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACION = Main1.RoundD(TRANSDET.IVABASE, 2)
                ElseIf CLAVEOPERACION1 = "Y1" Or CLAVEOPERACION2 = "Y1" Then
                    If EsIVA Then
                        COLEMDET.DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROSTiene = 1
                        COLEMDET.DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    Else
                        COLEMDET.DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROSTiene = 1
                        COLEMDET.DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROS = Main1.RoundD(TRANSDET.IVABASE, 2)
                    End If
                Else
                    InfoErrorDet = "ERROR GRAVE: NO SE HA PODIDO ASIGNAR EL DESGLOSE DE FACTURA DE ENTREGA NO SUJETA, NO SE PUEDE PROCESAR PARA EL SII." & vbCrLf
                    Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                    COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
                    COLEM.COLEM00ESTADOFACTURA = 3
                End If
            Case Else
                ' Any breakdown type outside 0 to 12 forces state 3 and is reported; nothing is
                ' added to the detail object or to either running total.
                COLEM.COLEM00ESTADOFACTURA = 3
                InfoErrorDet = "ERROR GRAVE: NO SE HA PODIDO ASIGNAR EL DESGLOSE DE FACTURA, NO SE PUEDE PROCESAR PARA EL SII." & vbCrLf
                Sberrores(2).Append(InfoErrorBase & InfoErrorDet)
                COLEM.COLEM50INCIDENCIASFRA += InfoErrorBase & InfoErrorDet
        End Select

    End Sub

End Class
