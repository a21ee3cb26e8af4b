Imports System.IO
Imports System.Text

Partial Public Class CNSII

    ''' <summary>
    ''' Builds the SOAP envelope that registers the issued invoices (SuministroLRFacturasEmitidas).
    ''' Info is the JSON list of COLEMITIDAS that 00001 returns, optionally followed by "|" and the
    ''' communication type (A0 when none is given). An invoice goes in when its state is 0, or when
    ''' ESTADOPRESENTABLE (1 warnings, 2 errors) allows its state; grave errors (3) and invoices
    ''' with no breakdown never do. The XML is kept under SIIXMLDir\year\period\, beside the replies
    ''' that GrabarEmitidas keeps, and returned.
    ''' </summary>
    Public Function GenerarEmitidas(ByVal Info As String) As String
        Dim Partes() As String = Split(Info, "|")
        Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer()
        jss.MaxJsonLength = 10000000
        Dim Facturas As List(Of COLEMITIDAS) = jss.Deserialize(Of List(Of COLEMITIDAS))(Partes(0))
        Dim TipoCom As String = If(Partes.Length > 1 AndAlso Trim(Partes(1)) <> "", Trim(Partes(1)), If(Trim(SiiTipoComunicacion) <> "", Trim(SiiTipoComunicacion), "A0"))
        Dim Familia As String = If(EsIVA, "fact", "igic")
        Dim Impuesto As String = If(EsIVA, "IVA", "IGIC")
        Dim Anyo As String = "", Periodo As String = ""
        Dim Cuantas As Integer = 0
        Dim Resultado As New StringBuilder()

        Resultado.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbCrLf)
        Resultado.Append("  <soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""" & vbCrLf)
        Resultado.Append("  xmlns:siiLR=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/" & Familia & "/ws/SuministroLR.xsd""" & vbCrLf)
        Resultado.Append("  xmlns:sii=""https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/" & Familia & "/ws/SuministroInformacion.xsd"">" & vbCrLf)
        Resultado.Append("  <soapenv:Header/>" & vbCrLf)
        Resultado.Append("     <soapenv:Body>" & vbCrLf)
        Resultado.Append("         <siiLR:SuministroLRFacturasEmitidas>" & vbCrLf)
        Resultado.Append("         <sii:Cabecera>" & vbCrLf)
        Resultado.Append("             <sii:IDVersionSii>" & MVersionSII & "</sii:IDVersionSii>" & vbCrLf)
        Resultado.Append("             <sii:Titular>" & vbCrLf)
        Resultado.Append("                 <sii:NombreRazon>" & FS(Trim(NombreEmisor)) & "</sii:NombreRazon>" & vbCrLf)
        If Trim(NIFRepresentante) <> "" Then
            Resultado.Append("                 <sii:NIFRepresentante>" & Trim(NIFRepresentante) & "</sii:NIFRepresentante>" & vbCrLf)
        End If
        Resultado.Append("                 <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
        Resultado.Append("             </sii:Titular>" & vbCrLf)
        Resultado.Append("             <sii:TipoComunicacion>" & TipoCom & "</sii:TipoComunicacion>" & vbCrLf)
        Resultado.Append("         </sii:Cabecera>" & vbCrLf)

        For Each F As COLEMITIDAS In Facturas
            If Not (F.COLEM00ESTADOFACTURA = 0 OrElse (ESTADOPRESENTABLE < 3 AndAlso F.COLEM00ESTADOFACTURA <= ESTADOPRESENTABLE)) Then Continue For
            If F.COLEMITIDASDETALLES.Count = 0 Then Continue For
            Cuantas += 1
            Anyo = F.COLEM01PERIODOLIQUIDACIONEJERCICIO
            Periodo = Right("00" & F.COLEM02PERIODOLIQUIDACIONPERIODO, 2)

            Resultado.Append("         <siiLR:RegistroLRFacturasEmitidas>" & vbCrLf)
            Resultado.Append("             <sii:PeriodoLiquidacion>" & vbCrLf)
            Resultado.Append("                 <sii:Ejercicio>" & Anyo & "</sii:Ejercicio>" & vbCrLf)
            Resultado.Append("                 <sii:Periodo>" & Periodo & "</sii:Periodo>" & vbCrLf)
            Resultado.Append("             </sii:PeriodoLiquidacion>" & vbCrLf)
            Resultado.Append("             <siiLR:IDFactura>" & vbCrLf)
            Resultado.Append("                 <sii:IDEmisorFactura>" & vbCrLf)
            Resultado.Append("                     <sii:NIF>" & Trim(NifEmisor) & "</sii:NIF>" & vbCrLf)
            Resultado.Append("                 </sii:IDEmisorFactura>" & vbCrLf)
            Resultado.Append("                 <sii:NumSerieFacturaEmisor>" & FS(F.COLEM04NUMSERIEFACTURAEMISOR) & "</sii:NumSerieFacturaEmisor>" & vbCrLf)
            Etiqueta(Resultado, "NumSerieFacturaEmisorResumenFin", FS(F.COLEM05NUMSERIEFACTURAEMISORRESUMENFIN))
            Resultado.Append("                 <sii:FechaExpedicionFacturaEmisor>" & FechaSII(F.COLEM06FECHAEXPEDICIONFACTURAEMISOR) & "</sii:FechaExpedicionFacturaEmisor>" & vbCrLf)
            Resultado.Append("             </siiLR:IDFactura>" & vbCrLf)
            Resultado.Append("             <siiLR:FacturaExpedida>" & vbCrLf)
            Etiqueta(Resultado, "TipoFactura", F.COLEM07FACTURAEXPEDIDATIPOFACTURA)
            Etiqueta(Resultado, "TipoRectificativa", F.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA)
            If Trim(F.COLEM09FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDANUMSERIEFACTURAEMISOR) <> "" Then
                Resultado.Append("                 <sii:FacturasAgrupadas><sii:IDFacturaAgrupada>" & vbCrLf)
                Etiqueta(Resultado, "NumSerieFacturaEmisor", FS(F.COLEM09FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDANUMSERIEFACTURAEMISOR))
                Etiqueta(Resultado, "FechaExpedicionFacturaEmisor", FechaSII(F.COLEM10FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDAFECHAEXPEDICIONFACTURAEMISOR))
                Resultado.Append("                 </sii:IDFacturaAgrupada></sii:FacturasAgrupadas>" & vbCrLf)
            End If
            If Trim(F.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR) <> "" Then
                Resultado.Append("                 <sii:FacturasRectificadas><sii:IDFacturaRectificada>" & vbCrLf)
                Etiqueta(Resultado, "NumSerieFacturaEmisor", FS(F.COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR))
                Etiqueta(Resultado, "FechaExpedicionFacturaEmisor", FechaSII(F.COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR))
                Resultado.Append("                 </sii:IDFacturaRectificada></sii:FacturasRectificadas>" & vbCrLf)
            End If
            ' Only a rectification by substitution carries the amounts it replaces.
            If F.COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA = "S" Then
                Resultado.Append("                 <sii:ImporteRectificacion>" & vbCrLf)
                Etiqueta(Resultado, "BaseRectificada", Importe(F.COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA))
                Etiqueta(Resultado, "CuotaRectificada", Importe(F.COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA))
                If F.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA <> 0 Then Etiqueta(Resultado, "CuotaRecargoRectificado", Importe(F.COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA))
                Resultado.Append("                 </sii:ImporteRectificacion>" & vbCrLf)
            End If
            Etiqueta(Resultado, "FechaOperacion", FechaSII(F.COLEM16FACTURAEXPEDIDAFECHAOPERACION))
            Etiqueta(Resultado, "ClaveRegimenEspecialOTrascendencia", F.COLEM17FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIA)
            Etiqueta(Resultado, "ClaveRegimenEspecialOTrascendenciaAdicional1", F.COLEM18FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL1)
            Etiqueta(Resultado, "ClaveRegimenEspecialOTrascendenciaAdicional2", F.COLEM19FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL2)
            Etiqueta(Resultado, "NumRegistroAcuerdoFacturacion", F.COLEM20FACTURAEXPEDIDANUMREGISTROACUERDOFACTURACION)
            Etiqueta(Resultado, "ImporteTotal", Importe(F.COLEM21FACTURAEXPEDIDAIMPORTETOTAL))
            If F.COLEM22FACTURAEXPEDIDABASEIMPONIBLEACOSTE <> 0 Then Etiqueta(Resultado, "BaseImponibleACoste", Importe(F.COLEM22FACTURAEXPEDIDABASEIMPONIBLEACOSTE))
            Etiqueta(Resultado, "DescripcionOperacion", FS(F.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION))
            Etiqueta(Resultado, "RefExterna", FS(F.COLEM24FACTURAEXPEDIDAREFEXTERNA))
            Etiqueta(Resultado, "FacturaSimplificadaArticulos7.2_7.3", F.COLEM25FACTURAEXPEDIDAFACTURASIMPLIFICADAARTICULOS7273)
            If Trim(F.COLEM27FACTURAEXPEDIDAENTIDADSUCEDIDANIF) <> "" Then
                Resultado.Append("                 <sii:EntidadSucedida>" & vbCrLf)
                Etiqueta(Resultado, "NombreRazon", FS(F.COLEM26FACTURAEXPEDIDAENTIDADSUCEDIDANOMBRERAZON))
                Etiqueta(Resultado, "NIF", F.COLEM27FACTURAEXPEDIDAENTIDADSUCEDIDANIF)
                Resultado.Append("                 </sii:EntidadSucedida>" & vbCrLf)
            End If
            Etiqueta(Resultado, "RegPrevioGGEEoREDEMEoCompetencia", F.COLEM28FACTURAEXPEDIDAREGPREVIOGGEEOREDEMEOCOMPETENCIA)
            Etiqueta(Resultado, "Macrodato", F.COLEM29FACTURAEXPEDIDAMACRODATO)
            If F.COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE.Count > 0 Then
                Resultado.Append("                 <sii:DatosInmueble>" & vbCrLf)
                For Each Inmueble As DETARRENDAMIENTO In F.COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE
                    Resultado.Append("                 <sii:DetalleInmueble>" & vbCrLf)
                    Etiqueta(Resultado, "SituacionInmueble", CStr(Inmueble.DETALLEINMUEBLESITUACIONINMUEBLE))
                    Etiqueta(Resultado, "ReferenciaCatastral", Inmueble.DETALLEINMUEBLEREFERENCIACATASTRAL)
                    Resultado.Append("                 </sii:DetalleInmueble>" & vbCrLf)
                Next
                Resultado.Append("                 </sii:DatosInmueble>" & vbCrLf)
            End If
            For Each Art25 As DETDATOSART25 In F.COLEM32FACTURAEXPEDIDADATOSARTICULO25
                Resultado.Append("                 <sii:DatosArticulo25>" & vbCrLf)
                Etiqueta(Resultado, "PagoAnticipadoArt25", Art25.DETALLEARTICULO2501PAGOANTICIPADOART25)
                Etiqueta(Resultado, "TipoBienArt25", Art25.DETALLEARTICULO2502TIPOBIENART25)
                Resultado.Append("                 <sii:IDDocumArt25>" & vbCrLf)
                Etiqueta(Resultado, "TipoDocumArt25", Art25.DETALLEARTICULO2503IDDOCUMENTORART25TIPODOCUMART25)
                Etiqueta(Resultado, "NumeroProtocolo", Art25.DETALLEARTICULO2504IDDOCUMENTORART25NUMEROPROTOCOLO)
                Etiqueta(Resultado, "ApellidosNombreNotario", FS(Art25.DETALLEARTICULO2505IDDOCUMENTORART25APELLIDOSNOMBRENOTARIO))
                Resultado.Append("                 </sii:IDDocumArt25>" & vbCrLf)
                Resultado.Append("                 </sii:DatosArticulo25>" & vbCrLf)
            Next
            If EsIVA Then
                If F.COLEM33FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIVA <> 0 Then Etiqueta(Resultado, "ImporteTransmisionInmueblesSujetoAIVA", Importe(F.COLEM33FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIVA))
            ElseIf F.COLEM34FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIGIC <> 0 Then
                Etiqueta(Resultado, "ImporteTransmisionInmueblesSujetoAIGIC", Importe(F.COLEM34FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIGIC))
            End If
            Etiqueta(Resultado, "EmitidaPorTercerosODestinatario", F.COLEM35FACTURAEXPEDIDAEMITIDAPORTERCEROSODESTINATARIO)
            Etiqueta(Resultado, "FacturacionDispAdicionalTerceraYsextayDelMercadoOrganizadoDelGas", F.COLEM36FACTURAEXPEDIDAFACTURACIONDISPADICIONALTERCERAYSEXTAYDELMERCADOORGANIZADODELGAS)
            Etiqueta(Resultado, "VariosDestinatarios", F.COLEM37FACTURAEXPEDIDAVARIOSDESTINATARIOS)
            Etiqueta(Resultado, "Cupon", F.COLEM38FACTURAEXPEDIDACUPON)
            Etiqueta(Resultado, "FacturaSinIdentifDestinatarioAritculo6.1.d", F.COLEM39FACTURAEXPEDIDAFACTURASINIDENTIFDESTINATARIOARTICULO61D)
            ' A counterparty is named by its NIF or, when it has none, by its other identifier.
            If Trim(F.COLEM42FACTURAEXPEDIDACONTRAPARTENIF) <> "" Or Trim(F.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID) <> "" Then
                Resultado.Append("                 <sii:Contraparte>" & vbCrLf)
                Etiqueta(Resultado, "NombreRazon", FS(F.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON))
                Etiqueta(Resultado, "NIFRepresentante", F.COLEM41FACTURAEXPEDIDACONTRAPARTENIFREPRESENTANTE)
                If Trim(F.COLEM42FACTURAEXPEDIDACONTRAPARTENIF) <> "" Then
                    Etiqueta(Resultado, "NIF", Trim(F.COLEM42FACTURAEXPEDIDACONTRAPARTENIF))
                Else
                    Resultado.Append("                 <sii:IDOtro>" & vbCrLf)
                    Etiqueta(Resultado, "CodigoPais", F.COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS)
                    Etiqueta(Resultado, "IDType", F.COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE)
                    Etiqueta(Resultado, "ID", Trim(F.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID))
                    Resultado.Append("                 </sii:IDOtro>" & vbCrLf)
                End If
                Resultado.Append("                 </sii:Contraparte>" & vbCrLf)
            End If

            ' The invoice-level breakdown (fields 02 to 06) and the breakdown by operation type
            ' (07 to 16) exclude each other; CrearColEmitidas marks a mix as a grave error.
            Resultado.Append("                 <sii:TipoDesglose>" & vbCrLf)
            Dim Factura As New StringBuilder(), Servicios As New StringBuilder(), Entrega As New StringBuilder()
            For Each D As DETEMITIDAS In F.COLEMITIDASDETALLES
                Sujeta(Factura, Impuesto, D.DETEM02DESGLOSEFACTURASUJETAEXENTA.ConvertAll(Function(X) {X.DETEMSUJEX01DETALLEXENTACAUSAEXENCION, Importe(X.DETEMSUJEX02DETALLEXENTABASEIMPONIBLE)}),
                       D.DETEM03DESGLOSEFACTURASUJETANOEXENTA.ConvertAll(Function(X) {X.DETEMSUJNOEX01TIPONOEXENTA, Importe(X.DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO), Importe(X.DETEMSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE), Importe(X.DETEMSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA), Importe(X.DETEMSUJNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA), Importe(X.DETEMSUJNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA)}))
                NoSujeta(Factura, D.DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROSTiene, D.DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROS, D.DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROSTiene, D.DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROS, D.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene, D.DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACION)
                Sujeta(Servicios, Impuesto, D.DETEM07DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETAEXENTA.ConvertAll(Function(X) {X.DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION, Importe(X.DETEMPSSUEX02DETALLEEXENTABASEIMPONIBLE)}),
                       D.DETEM08DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETANOEXENTA.ConvertAll(Function(X) {X.DETEMPSSUJNOEX01TIPONOEXENTA, Importe(X.DETEMPSSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO), Importe(X.DETEMPSSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE), Importe(X.DETEMPSSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA), "0", "0"}))
                NoSujeta(Servicios, D.DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROSTiene, D.DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROS, D.DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROSTiene, D.DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROS, D.DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene, D.DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACION)
                Sujeta(Entrega, Impuesto, D.DETEM12DESGLOSETIPOOPERACIONENTREGASUJETAEXENTA.ConvertAll(Function(X) {X.DETEMENSUEX01DETALLEEXENTACAUSAEXENCION, Importe(X.DETEMENSUEX02DETALLEEXENTABASEIMPONIBLE)}),
                       D.DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA.ConvertAll(Function(X) {X.DETEMENSUNOEX01TIPONOEXENTA, Importe(X.DETEMENSUNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO), Importe(X.DETEMENSUNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE), Importe(X.DETEMENSUNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA), Importe(X.DETEMENSUNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA), Importe(X.DETEMENSUNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA)}))
                NoSujeta(Entrega, D.DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROSTiene, D.DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROS, D.DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROSTiene, D.DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROS, D.DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene, D.DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACION)
            Next
            If Factura.Length > 0 Then
                Resultado.Append("                 <sii:DesgloseFactura>" & vbCrLf & Factura.ToString & "                 </sii:DesgloseFactura>" & vbCrLf)
            Else
                Resultado.Append("                 <sii:DesgloseTipoOperacion>" & vbCrLf)
                If Servicios.Length > 0 Then Resultado.Append("                 <sii:PrestacionServicios>" & vbCrLf & Servicios.ToString & "                 </sii:PrestacionServicios>" & vbCrLf)
                If Entrega.Length > 0 Then Resultado.Append("                 <sii:Entrega>" & vbCrLf & Entrega.ToString & "                 </sii:Entrega>" & vbCrLf)
                Resultado.Append("                 </sii:DesgloseTipoOperacion>" & vbCrLf)
            End If
            Resultado.Append("                 </sii:TipoDesglose>" & vbCrLf)
            Resultado.Append("             </siiLR:FacturaExpedida>" & vbCrLf)
            Resultado.Append("         </siiLR:RegistroLRFacturasEmitidas>" & vbCrLf)
        Next

        If Cuantas = 0 Then Return "MSG No hay facturas que presentar"

        Resultado.Append("         </siiLR:SuministroLRFacturasEmitidas>" & vbCrLf)
        Resultado.Append("    </soapenv:Body>" & vbCrLf)
        Resultado.Append("</soapenv:Envelope>" & vbCrLf)

        If Trim(SIIXMLDir) <> "" Then
            Dim Carpeta As String = SIIXMLDir + "\" + Anyo + "\" + Periodo + "\"
            If Not Directory.Exists(Carpeta) Then Directory.CreateDirectory(Carpeta)
            File.WriteAllText(Carpeta & "Envio_" & Trim(NifEmisor) & "_Emitidas_" & Periodo & "_" & Now.ToFileTime & ".xml", Resultado.ToString)
        End If
        Return Resultado.ToString
    End Function

    ''' <summary>
    ''' Appends one sii element, or nothing when the value is blank.
    ''' </summary>
    Private Sub Etiqueta(ByVal Resultado As StringBuilder, ByVal Nombre As String, ByVal Valor As String)
        If Trim(Valor) <> "" Then Resultado.Append("                 <sii:" & Nombre & ">" & Trim(Valor) & "</sii:" & Nombre & ">" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Amounts go with two decimals at most and a point as the decimal separator.
    ''' </summary>
    Private Function Importe(ByVal Valor As Double) As String
        Return DBLtoSTR(RoundD(Valor, 2))
    End Function

    ''' <summary>
    ''' Dates go as dd-MM-yyyy; text that is no date is left as it stands.
    ''' </summary>
    Private Function FechaSII(ByVal Fecha As String) As String
        If IsDate(Fecha) Then Return CDate(Fecha).ToString("dd'-'MM'-'yyyy")
        Return Fecha
    End Function

    ''' <summary>
    ''' Writes the Sujeta block from its exempt lines (cause, base) and its non-exempt lines (type
    ''' S1/S2, rate, base, quota, surcharge rate, surcharge quota), grouping the non-exempt lines by
    ''' type under DesgloseIVA or DesgloseIGIC.
    ''' </summary>
    Private Sub Sujeta(ByVal Destino As StringBuilder, ByVal Impuesto As String, ByVal Exentas As List(Of String()), ByVal NoExentas As List(Of String()))
        If Exentas.Count = 0 And NoExentas.Count = 0 Then Return
        Destino.Append("                 <sii:Sujeta>" & vbCrLf)
        If Exentas.Count > 0 Then
            Destino.Append("                 <sii:Exenta>" & vbCrLf)
            For Each E In Exentas
                Destino.Append("                 <sii:DetalleExenta>" & vbCrLf)
                Etiqueta(Destino, "CausaExencion", E(0))
                Etiqueta(Destino, "BaseImponible", E(1))
                Destino.Append("                 </sii:DetalleExenta>" & vbCrLf)
            Next
            Destino.Append("                 </sii:Exenta>" & vbCrLf)
        End If
        For Each Tipo In NoExentas.Select(Function(N) N(0)).Distinct()
            Destino.Append("                 <sii:NoExenta>" & vbCrLf)
            Etiqueta(Destino, "TipoNoExenta", Tipo)
            Destino.Append("                 <sii:Desglose" & Impuesto & ">" & vbCrLf)
            For Each N In NoExentas.Where(Function(X) X(0) = Tipo)
                Destino.Append("                 <sii:Detalle" & Impuesto & ">" & vbCrLf)
                Etiqueta(Destino, "TipoImpositivo", N(1))
                Etiqueta(Destino, "BaseImponible", N(2))
                Etiqueta(Destino, "CuotaRepercutida", N(3))
                If Val(N(4)) <> 0 Then
                    Etiqueta(Destino, "TipoRecargoEquivalencia", N(4))
                    Etiqueta(Destino, "CuotaRecargoEquivalencia", N(5))
                End If
                Destino.Append("                 </sii:Detalle" & Impuesto & ">" & vbCrLf)
            Next
            Destino.Append("                 </sii:Desglose" & Impuesto & ">" & vbCrLf)
            Destino.Append("                 </sii:NoExenta>" & vbCrLf)
        Next
        Destino.Append("                 </sii:Sujeta>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes the NoSujeta block with each amount whose "Tiene" flag is set.
    ''' </summary>
    Private Sub NoSujeta(ByVal Destino As StringBuilder, ByVal Tiene714 As Long, ByVal Importe714 As Double, ByVal Tiene9 As Long, ByVal Importe9 As Double, ByVal TieneTAI As Long, ByVal ImporteTAI As Double)
        If Tiene714 <> 1 And Tiene9 <> 1 And TieneTAI <> 1 Then Return
        Destino.Append("                 <sii:NoSujeta>" & vbCrLf)
        If Tiene714 = 1 Then Etiqueta(Destino, "ImportePorArticulos7_14_Otros", Importe(Importe714))
        If Tiene9 = 1 Then Etiqueta(Destino, "ImportePorArticulos9_Otros", Importe(Importe9))
        If TieneTAI = 1 Then Etiqueta(Destino, "ImporteTAIReglasLocalizacion", Importe(ImporteTAI))
        Destino.Append("                 </sii:NoSujeta>" & vbCrLf)
    End Sub

End Class
