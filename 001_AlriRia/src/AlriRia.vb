' Repairs text in which accented letters, Ñ/ñ and Ç/ç appear as garbled sequences starting with
' "Ã", and declares field-only record classes that callers fill and read directly. CNSII nests the
' repair function, the pair COLIVAIGIC and DETIVAIGIC, and a serializable tree in which each
' COLEMITIDAS owns lists of DETARRENDAMIENTO, DETDATOSART25 and DETEMITIDAS. Each DETEMITIDAS in
' turn owns lists of the exempt and non-exempt breakdown classes. PelnoNo is a thin front that
' builds a new ObviNor on each call and hands back whatever that object returns.
Partial Public Class CNSII

    ''' <summary>
    ''' Builds its result with a fixed series of Replace calls, each swapping one garbled sequence
    ''' for the single letter it maps to; for example "Ã¡rbol" becomes "árbol" and "canciÃ³n"
    ''' becomes "canción". Text without these sequences comes back unchanged. Every pattern begins
    ''' with "Ã" and no replacement output contains "Ã", so one step can neither create nor break a
    ''' match for another, and the order of the calls does not change the result.
    ''' </summary>
    Function LimpiarErroresLetrasXMLHacienda(ByVal Info As String) As String

        ' The second character of a garbled "Á" is the undefined byte 129, kept as ChrW(129).
        Info = Replace(Info, "Ã" & ChrW(129), "Á")
        Info = Replace(Info, "Ã¡", "á")
        Info = Replace(Info, "Ã‰", "É")
        Info = Replace(Info, "Ã©", "é")
        ' The second character of a garbled "Í" is the undefined byte 141, kept as ChrW(141).
        Info = Replace(Info, "Ã" & ChrW(141), "Í")
        ' The lowercase "í" pattern is also built with ChrW, like the "Á" and "Í" patterns above
        ' it.
        Info = Replace(Info, "Ã" & ChrW(173), "í")
        ' Uses Chr rather than ChrW, so the trailing character comes from the current ANSI code
        ' page instead of being a fixed Unicode value like its neighbours.
        Info = Replace(Info, "Ã" & Chr(147), "Ó")
        ' A four-character sequence that also maps to "ó"; it contains no two-character pattern
        ' from this method, so running it before or after the next line gives the same text.
        Info = Replace(Info, "ÃƒÂ³", "ó")
        Info = Replace(Info, "Ã³", "ó")
        Info = Replace(Info, "Ãš", "Ú")
        Info = Replace(Info, "Ãº", "ú")
        ' The trailing character is given as the Unicode value &H2018 through ChrW.
        Info = Replace(Info, "Ã" & ChrW(&H2018), "Ñ")
        Info = Replace(Info, "Ã±", "ñ")
        Info = Replace(Info, "Ã‡", "Ç")
        Info = Replace(Info, "Ã§", "ç")

        ' The result keeps the input's line breaks and spacing.
        Return Info

    End Function

    ''' <summary>
    ''' A header record whose detail rows go into IMPUESTODETALLES; the fields hold only data, with
    ''' no checks or defaults apart from that collection.
    ''' </summary>
    Public Class COLIVAIGIC
        Public IMPUESTONOMBRE As String
        Public IMPUESTONIF As String
        Public IMPUESTONUMSERIEFACTURAEMISOR As String
        Public IMPUESTONUMSERIEFACTURAEMISORRESUMENFIN As String
        Public IMPUESTOFECHAFACTURA As Date
        ''' <summary>
        ''' A classic VB Collection that is created with each instance, so it is never Nothing on a
        ''' new object; its items come back as Object and need a cast when read.
        ''' </summary>
        Public IMPUESTODETALLES As New Collection
        Public IDSII As String
    End Class

    ''' <summary>
    ''' A flat detail row in which amounts are Double, most codes and percentages are String, and
    ''' only IVAFECHACONTABLE and IVAFECHAGRABACION are typed as Date.
    ''' </summary>
    Public Class DETIVAIGIC
        Public IVACLIENTEPROVEEDOR As String
        Public IVABASE As Double
        Public IVATIPOIVAIGIC As String
        Public IVAPRORRATA As String
        Public IVAASIENTODOCCONTABLE As String
        Public IVACUENTAIVA As String
        Public IVASRTC As String
        Public IVANUMERODEORDEN As String
        Public IVAPORCIVAIGIC As String
        Public IVARE As String
        Public IVATOTAL As Double
        Public IVACUOTAIVAIGIC As Double
        Public IVACUOTARE As Double
        Public IVAPUNTEO As String
        Public IVAFECHACONTABLE As Date
        Public IVAREFERENCIA As String
        Public IVACUOTAPRORATA As Double
        Public IVASERIEFACTURAS As String
        Public IVACLAVEOPERACION As String
        ''' <summary>
        ''' Held as String, unlike the Date-typed fields of the same class, so no date parsing or
        ''' validation happens here.
        ''' </summary>
        Public IVAFECHACOBRO As String
        Public IVAMEDIODECOBRO As String
        Public IVADESCRIPCIONCOBRO As String
        Public IVARETENCION As Double
        Public IVAESPECIAL As String
        Public IVALIQUIDO As Double
        Public IVAORIGENPRORRATA As String
        Public IVACODIGOSII As String
        Public IVADESCDOCUMENTO As String
        Public IVAIDSII As String
        Public IVAFACTURARECTDUA As String
        Public IVAPRESENTACION As String
        Public IVAPAIS As String
        Public IVAFECHAGRABACION As Date
        Public IVACARGAIMPOSITIVA As Double
        Public IVACUOTARECARGOMINORISTA As Double
        Public IVAPORCENTAJEREAGYP As String
        Public IVAIMPORTEREAGYP As Double
        Public IVAFACTURASRESUMEN As String
        Public IVAMARCA As String
        Public IVAPAGOANTICIPADOART25 As String
        Public IVATIPOBIENART25 As String
        Public IVAFECHAMF As String
        Public IVATIPODOCART25 As String
        Public IVANUMPROTOCOLO As String
        Public IVAAPENOMNOTARIO As String
    End Class

    ''' <summary>
    ''' Marked Serializable, and every type held in its lists is marked too; any new field type
    ''' added to this tree must also be Serializable, or serializing a COLEMITIDAS will fail.
    ''' </summary>
    <Serializable()> Public Class COLEMITIDAS
        ''' <summary>
        ''' Scalar fields start at 0 or "", so a freshly created record holds no Nothing strings,
        ''' unlike the breakdown classes below.
        ''' </summary>
        Public COLEM00ESTADOFACTURA As Long = 0
        Public COLEM01PERIODOLIQUIDACIONEJERCICIO As String = ""
        Public COLEM02PERIODOLIQUIDACIONPERIODO As String = ""

        Public COLEM03IDFACTURAIDEMISORFACTURANIF As String = ""
        Public COLEM04NUMSERIEFACTURAEMISOR As String = ""
        Public COLEM05NUMSERIEFACTURAEMISORRESUMENFIN As String = ""
        ''' <summary>
        ''' Dates in this record are Strings, so their format is whatever the code filling it
        ''' writes.
        ''' </summary>
        Public COLEM06FECHAEXPEDICIONFACTURAEMISOR As String = ""
        Public COLEM07FACTURAEXPEDIDATIPOFACTURA As String = ""
        Public COLEM08FACTURAEXPEDIDATIPORECTIVICATIVA As String = ""
        Public COLEM09FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDANUMSERIEFACTURAEMISOR As String = ""
        Public COLEM10FACTURAEXPEDIDAFATURASAGRUPADASIDFACTURAAGRUPDAFECHAEXPEDICIONFACTURAEMISOR As String = ""

        Public COLEM11FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADANUMSERIEFACTURAEMISOR As String = ""
        Public COLEM12FACTURAEXPEDIDAFACTURASRECTIFICADASIDFACTURARECTIFICADAFECHAEXPEDICIONFACTURAEMISOR As String = ""

        ''' <summary>
        ''' Amounts are Double, so sums over them are binary floating point and can carry small
        ''' rounding differences.
        ''' </summary>
        Public COLEM13FACTURAEXPEDIDAIMPORTERECTIFICACIONBASERECTIFICADA As Double = 0
        Public COLEM14FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECTIFICADA As Double = 0
        Public COLEM15FACTURAEXPEDIDAIMPORTERECTIFICACIONCUOTARECARGORECTIFICADA As Double = 0

        Public COLEM16FACTURAEXPEDIDAFECHAOPERACION As String = ""
        Public COLEM17FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIA As String = ""
        Public COLEM18FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL1 As String = ""
        Public COLEM19FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIAADICIONAL2 As String = ""
        Public COLEM20FACTURAEXPEDIDANUMREGISTROACUERDOFACTURACION As String = ""
        Public COLEM21FACTURAEXPEDIDAIMPORTETOTAL As Double = 0
        Public COLEM22FACTURAEXPEDIDABASEIMPONIBLEACOSTE As Double = 0
        Public COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION As String = ""
        Public COLEM24FACTURAEXPEDIDAREFEXTERNA As String = ""
        Public COLEM25FACTURAEXPEDIDAFACTURASIMPLIFICADAARTICULOS7273 As String = ""
        Public COLEM26FACTURAEXPEDIDAENTIDADSUCEDIDANOMBRERAZON As String = ""
        Public COLEM27FACTURAEXPEDIDAENTIDADSUCEDIDANIF As String = ""
        Public COLEM28FACTURAEXPEDIDAREGPREVIOGGEEOREDEMEOCOMPETENCIA As String = ""
        Public COLEM29FACTURAEXPEDIDAMACRODATO As String = ""
        ''' <summary>
        ''' Each list is created with the record, so callers can Add to it at once without a null
        ''' check.
        ''' </summary>
        Public COLEM30FACTURAEXPEDIDADETALLEDATOSINMUEBLE As New List(Of DETARRENDAMIENTO)

        Public COLEM32FACTURAEXPEDIDADATOSARTICULO25 As New List(Of DETDATOSART25)

        Public COLEM33FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIVA As Double = 0
        Public COLEM34FACTURAEXPEDIDAIMPORTETRANSMISIONINMUEBLESSUJETOAIGIC As Double = 0

        Public COLEM35FACTURAEXPEDIDAEMITIDAPORTERCEROSODESTINATARIO As String = ""
        Public COLEM36FACTURAEXPEDIDAFACTURACIONDISPADICIONALTERCERAYSEXTAYDELMERCADOORGANIZADODELGAS As String = ""

        Public COLEM37FACTURAEXPEDIDAVARIOSDESTINATARIOS As String = ""

        Public COLEM38FACTURAEXPEDIDACUPON As String = ""
        Public COLEM39FACTURAEXPEDIDAFACTURASINIDENTIFDESTINATARIOARTICULO61D As String = ""
        Public COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON As String = ""
        Public COLEM41FACTURAEXPEDIDACONTRAPARTENIFREPRESENTANTE As String = ""
        Public COLEM42FACTURAEXPEDIDACONTRAPARTENIF As String = ""
        Public COLEM43FACTURAEXPEDIDACONTRAPARTEIDOTROCODIGOPAIS As String = ""
        Public COLEM44FACTURAEXPEDIDACONTRAPARTEIDOTROIDTYPE As String = ""
        Public COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID As String = ""
        Public COLEM46CUOTADEDUCIBLE As Double = 0
        Public COLEM47BASETOTAL As Double = 0
        Public COLEM48CUOTARECARGO As Double = 0

        Public COLEM49IDSII As String = ""
        Public COLEM50INCIDENCIASFRA As String = ""

        ''' <summary>
        ''' Holds the breakdown rows for this record, each one a DETEMITIDAS with its own nested
        ''' lists.
        ''' </summary>
        Public COLEMITIDASDETALLES As New List(Of DETEMITIDAS)

    End Class

    ''' <summary>
    ''' String fields in this and the following breakdown classes have no initializer, so they start
    ''' as Nothing, while numeric fields start at 0.
    ''' </summary>
    <Serializable()> Public Class DETARRENDAMIENTO

        Public DETALLEINMUEBLESITUACIONINMUEBLE As Long
        Public DETALLEINMUEBLEREFERENCIACATASTRAL As String

    End Class

    <Serializable()> Public Class DETDATOSART25

        Public DETALLEARTICULO2501PAGOANTICIPADOART25 As String
        Public DETALLEARTICULO2502TIPOBIENART25 As String
        Public DETALLEARTICULO2503IDDOCUMENTORART25TIPODOCUMART25 As String
        Public DETALLEARTICULO2504IDDOCUMENTORART25NUMEROPROTOCOLO As String
        Public DETALLEARTICULO2505IDDOCUMENTORART25APELLIDOSNOMBRENOTARIO As String

    End Class
    ''' <summary>
    ''' Groups breakdown rows under three families of field names: the DESGLOSEFACTURA fields, the
    ''' PRESTANCIONSERVICIOS fields and the ENTREGA fields. Each family has an exempt list, a
    ''' non-exempt list and three non-subject amounts.
    ''' </summary>
    <Serializable()> Public Class DETEMITIDAS

        Public DETEM01FACTURATIPODESGLOSE As Long
        Public DETEM02DESGLOSEFACTURASUJETAEXENTA As New List(Of DETEMSUJEX)
        Public DETEM03DESGLOSEFACTURASUJETANOEXENTA As New List(Of DETEMSUJNOEX)

        ''' <summary>
        ''' Each non-subject amount has a companion Long field ending in "Tiene"; the two are
        ''' independent fields, and nothing in the class keeps them in step.
        ''' </summary>
        Public DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROSTiene As Long
        Public DETEM04DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS714OTROS As Double
        Public DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROSTiene As Long
        Public DETEM05DESGLOSEFACTURANOSUJETAIMPORTEPORARTICULOS9OTROS As Double
        Public DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene As Long
        Public DETEM06DESGLOSEFACTURANOSUJETAIMPORTETAIREGLASLOCALIZACION As Double
        Public DETEM07DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETAEXENTA As New List(Of DETEMPSSUEX)
        Public DETEM08DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSSUJETANOEXENTA As New List(Of DETEMPSSUJNOEX)

        Public DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROSTiene As Long
        Public DETEM09DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS714OTROS As Double
        Public DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROSTiene As Long
        Public DETEM10DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTEPORARTICULOS9OTROS As Double
        Public DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene As Long
        Public DETEM11DESGLOSETIPOOPERACIONPRESTANCIONSERVICIOSNOSUJETAIMPORTETAIREGLASLOCALIZACION As Double

        Public DETEM12DESGLOSETIPOOPERACIONENTREGASUJETAEXENTA As New List(Of DETEMENSUEX)
        Public DETEM13DESGLOSETIPOOPERACIONENTREGASUJETANOEXENTA As New List(Of DETEMENSUNOEX)

        Public DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROSTiene As Long
        Public DETEM14DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS714OTROS As Double
        Public DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROSTiene As Long
        Public DETEM15DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTEPORARTICULOS9OTROS As Double
        Public DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACIONTiene As Long
        Public DETEM16DESGLOSETIPOOPERACIONENTREGANOSUJETAIMPORTETAIREGLASLOCALIZACION As Double


    End Class
    ''' <summary>
    ''' The exempt shape is a cause string plus a base amount; DETEMPSSUEX and DETEMENSUEX repeat
    ''' this same two-field layout.
    ''' </summary>
    <Serializable()> Public Class DETEMSUJEX
        Public DETEMSUJEX01DETALLEXENTACAUSAEXENCION As String
        Public DETEMSUJEX02DETALLEXENTABASEIMPONIBLE As Double
    End Class
    ''' <summary>
    ''' The non-exempt shape carries type, rate, base and quota, plus two RECARGOEQUIVALENCIA fields
    ''' for rate and quota.
    ''' </summary>
    <Serializable()> Public Class DETEMSUJNOEX
        Public DETEMSUJNOEX01TIPONOEXENTA As String
        Public DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO As Double
        Public DETEMSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE As Double
        Public DETEMSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA As Double
        Public DETEMSUJNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA As Double
        Public DETEMSUJNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA As Double
    End Class

    <Serializable()> Public Class DETEMPSSUEX
        Public DETEMPSSUEX01DETALLEEXENTACAUSAEXENCION As String
        Public DETEMPSSUEX02DETALLEEXENTABASEIMPONIBLE As Double
    End Class
    ''' <summary>
    ''' This non-exempt variant has only four fields and lacks the two RECARGOEQUIVALENCIA fields
    ''' that DETEMSUJNOEX and DETEMENSUNOEX carry.
    ''' </summary>
    <Serializable()> Public Class DETEMPSSUJNOEX
        Public DETEMPSSUJNOEX01TIPONOEXENTA As String
        Public DETEMPSSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO As Double
        Public DETEMPSSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE As Double
        Public DETEMPSSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA As Double
    End Class


    <Serializable()> Public Class DETEMENSUEX
        Public DETEMENSUEX01DETALLEEXENTACAUSAEXENCION As String
        Public DETEMENSUEX02DETALLEEXENTABASEIMPONIBLE As Double
    End Class
    <Serializable()> Public Class DETEMENSUNOEX
        Public DETEMENSUNOEX01TIPONOEXENTA As String
        Public DETEMENSUNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO As Double
        Public DETEMENSUNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE As Double
        Public DETEMENSUNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA As Double
        Public DETEMENSUNOEX05DESGLOSEIVATIPORECARGOEQUIVALENCIA As Double
        Public DETEMENSUNOEX06DESGLOSEIVACUOTARECARGOEQUIVALENCIA As Double
    End Class

End Class

''' <summary>
''' Each method builds an ObviNor and returns its result unchanged, so any errors come straight from
''' that object.
''' </summary>
Public Class PelnoNo

    ''' <summary>
    ''' A new ObviNor is created on every call, and LocalIp is set before ObviNorCall runs, so no state
    ''' carries over between requests. Server is not passed on.
    ''' </summary>
    Public Function CNXML(ByVal XMLStr As String, ByVal Server As System.Web.HttpServerUtility, Optional ByVal LocalIP As Boolean = False) As String
        Return (New ObviNor With {.LocalIp = LocalIP}).ObviNorCall(XMLStr)
    End Function

    ''' <summary>
    ''' The empty defaults for RutaDatos and Identificador are forwarded to ObviNor.Crea_Zonas as they
    ''' are.
    ''' </summary>
    Public Function Crea_Zonas(ByVal Empresa As String, Optional ByVal RutaDatos As String = "", Optional ByVal Identificador As String = "") As String
        ' A new ObviNor is created on every call here too, so nothing carries over between calls
        ' to Crea_Zonas.
        Dim LORVORIX As New ObviNor
        Return LORVORIX.Crea_Zonas(Empresa, RutaDatos, Identificador)
    End Function

End Class
