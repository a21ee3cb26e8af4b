' Builds, as text, a SOAP envelope for an SII Baja request, choosing one of seven request shapes
' by an integer kind. Info carries one record per vbCrLf-terminated line, and each line holds
' vbTab-separated fields. Every case writes the XML declaration, then the envelope with its
' namespace declarations, then a Cabecera built from the class-level issuer values, then one
' register block per input line. EsIVA, MVersionSII, NombreEmisor, NifEmisor and NIFRepresentante
' are read directly by each case, so they must be set on the instance before the call. The caller
' receives the finished string.
Imports System.Text


Partial Public Class CNSII

    ''' <summary>
    ''' Returns the envelope for TipodeBajaOperacion 0 to 6, whose outer elements are
    ''' BajaLRFacturasEmitidas, BajaLRFacturasRecibidas, BajaLRBienesInversion,
    ''' BajaLRDetOperacionIntracomunitarias, BajaLRAgenciasViajes, BajaLRCobrosMetalico and
    ''' BajaLROperacionesSeguros, in that order. Any other value matches no Case and yields an empty
    ''' string, not an error. The cases share no helper, so a change to the shared header text has
    ''' to be made in each one.
    ''' </summary>
    Public Function AnularFacturas(TipodeBajaOperacion As Integer, Info As String) As String

        ' Each record is expected to end with vbCrLf. For example, "A" & vbCrLf & "B" & vbCrLf
        ' splits into {"A", "B", ""}, and the trailing empty element is what each loop's "- 1"
        ' bound skips. An empty Info gives one empty element, so no register is written.
        Dim ListFact() As String = Split(Info, vbCrLf)
        Dim i As Integer

        ' Every Append ends with vbCrLf, so the result is CRLF-separated lines. The leading spaces
        ' are indentation only and carry no meaning for the XML.
        Dim Resultado As New StringBuilder()


        ' Each Case builds a complete document on its own. The Cases differ in the outer Baja
        ' element, the register element, and which tab fields each register reads.
        Select Case TipodeBajaOperacion

            Case 0

                ' The declaration says UTF-8, but this method only builds a .NET string. The bytes
                ' actually sent depend on how the caller encodes it.
                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                ' This start tag is left open on purpose. The namespace attributes on the
                ' following lines finish it, and the ">" at the end of the sii declaration closes
                ' it.
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                ' EsIVA selects the schema family. When true, both prefixes point at the paths
                ' under "fact"; when false, at the paths under "igic". Both branches bind the same
                ' prefixes siiLR and sii, so the body below is written the same way either way.
                If EsIVA Then
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)
                Else
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroInformacion.xsd"">" & vbCrLf)

                End If

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                Resultado.Append("         <siiLR:BajaLRFacturasEmitidas>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                ' MVersionSII is inserted exactly as stored, with no trimming.
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                ' The issuer name is trimmed and then passed through FS before insertion.
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                ' The representative element is optional. It is written only when the trimmed
                ' value is non-blank, and it always comes before the issuer NIF.
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                ' NifEmisor is trimmed but not passed through FS.
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' The upper bound UBound - 1 skips the empty element after the final vbCrLf. It
                ' also means a last record with no trailing vbCrLf is never written. For three
                ' complete lines, UBound is 3 and i runs 0, 1, 2.
                For i = 0 To UBound(ListFact) - 1
                    ' This case reads tab fields 3, 7 and 10 of each record. A line with fewer
                    ' than 11 fields throws IndexOutOfRangeException, which ends the whole call
                    ' without returning any text.
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    ' CDate parses field 3 with the current culture's date rules. Text it cannot
                    ' read raises InvalidCastException. The same parsed value supplies both the
                    ' Ejercicio year and the expedition date below, so the two always agree.
                    Dim FechaCamp = CDate(CampoAuxiliar(3))


                    Resultado.Append("         <siiLR:RegistroLRBajaExpedidas>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    ' The fiscal year comes from the invoice date's year, not from a separate
                    ' field.
                    Resultado.Append("                 <sii:Ejercicio>" & FechaCamp.Year & "</sii:Ejercicio>" & vbCrLf)
                    ' Field 10 is copied verbatim with no padding or trimming. A "3" stays "3", so
                    ' the caller must supply the period in its final form.
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(10) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("            <siiLR:IDFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:IDEmisorFactura>" & vbCrLf)
                    ' The issuer NIF inside each IDFactura is taken from NifEmisor, not from the
                    ' record, so every register in one envelope carries the same issuer.
                    Resultado.Append("                     <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                    Resultado.Append("                 </sii:IDEmisorFactura>" & vbCrLf)
                    ' Field 7, the invoice number, is passed through FS; the other per-record
                    ' values in this case are not.
                    Resultado.Append("                 <sii:NumSerieFacturaEmisor>" & FS(CampoAuxiliar(7)) & "</sii:NumSerieFacturaEmisor>" & vbCrLf)
                    ' This custom format gives a two-digit day, a two-digit month and a four-digit
                    ' year, joined by hyphens. For example, day 7 of month 2 becomes "07-02-"
                    ' followed by the year.
                    Resultado.Append("                 <sii:FechaExpedicionFacturaEmisor>" & FechaCamp.ToString("dd'-'MM'-'yyyy") & "</sii:FechaExpedicionFacturaEmisor>" & vbCrLf)
                    Resultado.Append("            </siiLR:IDFactura>" & vbCrLf)
                    Resultado.Append("         </siiLR:RegistroLRBajaExpedidas>" & vbCrLf)

                Next
                ' The closing tags mirror the openings written before the loop. They are appended
                ' once, after all registers.
                Resultado.Append("         </siiLR:BajaLRFacturasEmitidas>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)

            ' This case uses the same declaration, Cabecera and loop bounds as case 0, but with
            ' the BajaLRFacturasRecibidas container.
            Case 1

                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                If EsIVA Then
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)
                Else
                    Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroLR.xsd""" & vbCrLf)
                End If
                Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                Resultado.Append("         <siiLR:BajaLRFacturasRecibidas>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' Same bounds as case 0: the element after the final vbCrLf is skipped.
                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    ' The test is an exact comparison with "" and does not trim. A field of spaces
                    ' therefore counts as non-empty and produces a NIF element holding those
                    ' spaces.
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & Format(CampoAuxiliar(0), "00") & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If
                    Resultado.Append("                 </sii:IDEmisorFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:NumSerieFacturaEmisor>" & CampoAuxiliar(0) & "</sii:NumSerieFacturaEmisor>" & vbCrLf)
                    Resultado.Append("                 <sii:FechaExpedicionFacturaEmisor>" & CampoAuxiliar(0) & "</sii:FechaExpedicionFacturaEmisor>" & vbCrLf)

                    Resultado.Append("            </siiLR:IDFactura>" & vbCrLf)

                    Resultado.Append("         </siiLR:RegistroLRBajaRecibidas>" & vbCrLf)
                Next

                ' These closing tags are written once after the loop, even when no record was
                ' processed.
                Resultado.Append("         </siiLR:BajaLRFacturasRecibidas>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)

            ' As in case 0, EsIVA picks between the "fact" and "igic" schema paths for the two
            ' prefixes.
            Case 2

                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)
                If EsIVA Then
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)
                Else
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroInformacion.xsd"">" & vbCrLf)
                End If

                ' This Cabecera is built the same way as in the other cases: the version, the name
                ' via FS, the optional representative and the trimmed issuer NIF.
                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' Same loop bounds as the other cases. Each record becomes one
                ' RegistroLRBajaBienesInversion block.
                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    Resultado.Append("         <siiLR:RegistroLRBajaBienesInversion>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("                 <sii:Ejercicio>" & CampoAuxiliar(0) & "</sii:Ejercicio>" & vbCrLf)
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(0) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("            <siiLR:IDFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:IDEmisorFactura>" & vbCrLf)
                    Resultado.Append("                        <sii:NombreRazon>" & CampoAuxiliar(0) & "</sii:NombreRazon>" & vbCrLf)
                    ' Identifies the counterparty with a NIF when the field is non-empty, or with
                    ' an IDOtro group otherwise, as in case 1.
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & CampoAuxiliar(0) & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If

                    Resultado.Append("                 </sii:IDEmisorFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:NumSerieFacturaEmisor>" & CampoAuxiliar(0) & "</sii:NumSerieFacturaEmisor>" & vbCrLf)
                    Resultado.Append("                 <sii:FechaExpedicionFacturaEmisor>" & Format(CampoAuxiliar(0), "dd-MM-yyyy") & "</sii:FechaExpedicionFacturaEmisor>" & vbCrLf)
                    Resultado.Append("            </siiLR:IDFactura>" & vbCrLf)
                    ' IdentificacionBien follows the closing IDFactura and sits inside the same
                    ' register, so it is written once per record.
                    Resultado.Append("            <siiLR:IdentificacionBien>" & CampoAuxiliar(0) & "</siiLR:IdentificacionBien>" & vbCrLf)
                    Resultado.Append("         </siiLR:RegistroLRBajaBienesInversion>" & vbCrLf)
                Next
                ' The container is closed after the last register, followed by the body and
                ' envelope closing tags.
                Resultado.Append("         </siiLR:BajaLRBienesInversion>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)

            ' This case does not consult EsIVA. It always declares the "fact" schema paths for
            ' both prefixes.
            Case 3

                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                ' Both prefixes are bound here, with the ">" that closes the envelope start tag
                ' coming on the next line.
                Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                Resultado.Append("         <siiLR:BajaLRDetOperacionIntracomunitarias>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    ' Each record becomes one RegistroLRBajaDetOperacionIntracomunitarias block.
                    ' Its IDFactura carries an issuer name as well as the NIF or IDOtro choice.
                    Resultado.Append("         <siiLR:RegistroLRBajaDetOperacionIntracomunitarias>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("                 <sii:Ejercicio>" & CampoAuxiliar(0) & "</sii:Ejercicio>" & vbCrLf)
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(0) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("            <siiLR:IDFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:IDEmisorFactura>" & vbCrLf)
                    Resultado.Append("                        <sii:NombreRazon>" & CampoAuxiliar(0) & "</sii:NombreRazon>" & vbCrLf)

                    ' The NIF branch is taken on a non-empty field, with no trimming, matching the
                    ' rule used in the other cases.
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & CampoAuxiliar(0) & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If

                    Resultado.Append("                 </sii:IDEmisorFactura>" & vbCrLf)
                    Resultado.Append("                 <sii:NumSerieFacturaEmisor>" & CampoAuxiliar(0) & "</sii:NumSerieFacturaEmisor>" & vbCrLf)
                    Resultado.Append("                 <sii:FechaExpedicionFacturaEmisor>" & Format(CampoAuxiliar(0), "dd-MM-yyyy") & "</sii:FechaExpedicionFacturaEmisor>" & vbCrLf)

                    Resultado.Append("            </siiLR:IDFactura>" & vbCrLf)
                    ' RefExterna is optional. It is written only when the trimmed field is
                    ' non-blank, and the value is trimmed and passed through FS, unlike the other
                    ' per-record values in this case.
                    If Trim(CampoAuxiliar(0)) <> "" Then
                        Resultado.Append("            <siiLR:RefExterna>" & FS(Trim(CampoAuxiliar(0))) & "</siiLR:RefExterna>" & vbCrLf)
                    End If

                    Resultado.Append("         </siiLR:RegistroLRBajaDetOperacionIntracomunitarias>" & vbCrLf)
                Next

                ' Closes the intra-community container once, after all registers.
                Resultado.Append("         </siiLR:BajaLRDetOperacionIntracomunitarias>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)


            ' EsIVA selects the schema paths here, as in cases 0, 2 and 5.
            Case 4
                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                If EsIVA Then
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)
                Else
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroInformacion.xsd"">" & vbCrLf)
                End If

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                ' In this case each register describes a Contraparte rather than an IDFactura, so
                ' no invoice number or date is written.
                Resultado.Append("         <siiLR:BajaLRAgenciasViajes>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' Same loop bounds as the other cases; one RegistroLRBajaAgenciasViajes block per
                ' complete line.
                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    Resultado.Append("         <siiLR:RegistroLRBajaAgenciasViajes>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("                 <sii:Ejercicio>" & CampoAuxiliar(0) & "</sii:Ejercicio>" & vbCrLf)
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(0) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    ' Contraparte children are written in a fixed order: NombreRazon, then the
                    ' optional NIFRepresentante, then either NIF or IDOtro.
                    Resultado.Append("            <siiLR:Contraparte>" & vbCrLf)
                    Resultado.Append("                        <sii:NombreRazon>" & CampoAuxiliar(0) & "</sii:NombreRazon>" & vbCrLf)

                    ' The emptiness check trims the field, but the value written is the untrimmed
                    ' field.
                    If Trim(CampoAuxiliar(0)) <> "" Then
                        Resultado.Append("                        <sii:NIFRepresentante>" & CampoAuxiliar(0) & "</sii:NIFRepresentante>" & vbCrLf)
                    End If
                    ' Chooses between a NIF element and an IDOtro group by whether the field is
                    ' empty, without trimming.
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & CampoAuxiliar(0) & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If

                    Resultado.Append("            </siiLR:Contraparte>" & vbCrLf)
                    Resultado.Append("         </siiLR:RegistroLRBajaAgenciasViajes>" & vbCrLf)
                Next

                ' Closing tags for the travel-agency container, the body and the envelope,
                ' appended once.
                Resultado.Append("         </siiLR:BajaLRAgenciasViajes>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)


            ' Same shape as case 4, with the CobrosMetalico element names and EsIVA selecting the
            ' schema paths.
            Case 5

                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                If EsIVA Then
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)
                Else
                    Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroLR.xsd""" & vbCrLf)
                    Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/igic/ws/SuministroInformacion.xsd"">" & vbCrLf)
                End If

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                Resultado.Append("         <siiLR:BajaLRCobrosMetalico>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' One RegistroLRBajaCobrosMetalico block per complete input line.
                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    Resultado.Append("         <siiLR:RegistroLRBajaCobrosMetalico>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("                 <sii:Ejercicio>" & CampoAuxiliar(0) & "</sii:Ejercicio>" & vbCrLf)
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(0) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("            <siiLR:Contraparte>" & vbCrLf)
                    Resultado.Append("                        <sii:NombreRazon>" & CampoAuxiliar(0) & "</sii:NombreRazon>" & vbCrLf)
                    ' The representative element appears only for a non-blank trimmed field. The
                    ' written text keeps any surrounding spaces.
                    If Trim(CampoAuxiliar(0)) <> "" Then
                        Resultado.Append("                        <sii:NIFRepresentante>" & CampoAuxiliar(0) & "</sii:NIFRepresentante>" & vbCrLf)
                    End If
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & CampoAuxiliar(0) & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If

                    Resultado.Append("            </siiLR:Contraparte>" & vbCrLf)
                    Resultado.Append("         </siiLR:RegistroLRBajaCobrosMetalico>" & vbCrLf)
                Next

                ' Closes the cash-collection container, the body and the envelope.
                Resultado.Append("         </siiLR:BajaLRCobrosMetalico>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)


            ' Like case 3, this case ignores EsIVA and always declares the "fact" schema paths.
            Case 6
                Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
                Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)

                Resultado.Append("  xmlns:siiLR = ""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroLR.xsd""" & vbCrLf)
                Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"">" & vbCrLf)

                Resultado.Append("  <soapenv:Header/>" & vbCrLf)
                Resultado.Append("     <soapenv:Body>" & vbCrLf)
                Resultado.Append("         <siiLR:BajaLROperacionesSeguros>" & vbCrLf)

                Resultado.Append("         <sii:Cabecera>" & vbCrLf)
                Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
                Resultado.Append("             <sii:Titular>" & vbCrLf)
                Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
                If Trim(NIFRepresentante) <> "" Then
                    Resultado.Append("                 <sii:NIFRepresetante>" & Trim(NIFRepresentante) & "</sii:NIFRepresetante>" & vbCrLf)
                End If
                Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
                Resultado.Append("             </sii:Titular>" & vbCrLf)
                Resultado.Append("         </sii:Cabecera>" & vbCrLf)

                ' One RegistroLRBajaOperacionesSeguros block per complete input line.
                For i = 0 To UBound(ListFact) - 1
                    Dim CampoAuxiliar() As String = Split(ListFact(i), vbTab)

                    Resultado.Append("         <siiLR:RegistroLRBajaOperacionesSeguros>" & vbCrLf)

                    Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("                 <sii:Ejercicio>" & CampoAuxiliar(0) & "</sii:Ejercicio>" & vbCrLf)
                    Resultado.Append("                 <sii:Periodo>" & CampoAuxiliar(0) & "</sii:Periodo>" & vbCrLf)
                    Resultado.Append("            </sii:PeriodoLiquidacion>" & vbCrLf)
                    Resultado.Append("            <siiLR:Contraparte>" & vbCrLf)
                    Resultado.Append("                        <sii:NombreRazon>" & CampoAuxiliar(0) & "</sii:NombreRazon>" & vbCrLf)

                    ' Optional representative, written only when the trimmed field is non-blank;
                    ' the value is inserted as given.
                    If Trim(CampoAuxiliar(0)) <> "" Then
                        Resultado.Append("                        <sii:NIFRepresentante>" & CampoAuxiliar(0) & "</sii:NIFRepresentante>" & vbCrLf)
                    End If
                    If CampoAuxiliar(0) <> "" Then
                        Resultado.Append("                     <sii:NIF>" & CampoAuxiliar(0) & "</sii:NIF>" & vbCrLf)
                    Else
                        Resultado.Append("                      <sii:IDOtro>" & vbCrLf)
                        If Trim(CampoAuxiliar(0)) <> "" Then
                            Resultado.Append("                             <sii:CodigoPais>" & CampoAuxiliar(0) & "</sii:CodigoPais>" & vbCrLf)
                        End If
                        Resultado.Append("                          <sii:IDType>" & CampoAuxiliar(0) & "</sii:IDType>" & vbCrLf)
                        Resultado.Append("                          <sii:ID>" & CampoAuxiliar(0) & "</sii:ID>" & vbCrLf)
                        Resultado.Append("                      </sii:IDOtro>" & vbCrLf)
                    End If

                    Resultado.Append("            </siiLR:Contraparte>" & vbCrLf)
                    ' Val reads the leading number and ignores spaces. For example, "12abc" gives
                    ' 12, " 1 2" gives 12, and "abc" gives 0. Non-numeric text therefore becomes 0
                    ' instead of raising an error.
                    Resultado.Append("            <siiLR:ClaveOperacion>" & Val(CampoAuxiliar(0)) & "</siiLR:ClaveOperacion>" & vbCrLf)
                    Resultado.Append("         </siiLR:RegistroLRBajaOperacionesSeguros>" & vbCrLf)
                Next

                ' Closes the insurance-operations container, the body and the envelope.
                Resultado.Append("         </siiLR:BajaLROperacionesSeguros>" & vbCrLf)
                Resultado.Append("    </soapenv:Body>" & vbCrLf)
                Resultado.Append("</soapenv:Envelope>" & vbCrLf)


        End Select

        ' Assigning to the function name sets the return value. For an unmatched kind the builder
        ' is still empty, so "" is returned.
        AnularFacturas = Resultado.ToString

    End Function


End Class
