Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

' The SII records of issued invoices (CNSII). Each test's company "Taller" (NIF
' B87654321) has three sales with their VAT records: F1 (15/03/25, base 100 at 21%), F2
' (20/03/25, base 200 at 10%) and F3 (22/04/25, base 300 at 21% + 5,2% R.E.). The replies of the
' tax authority are written here in the form the parsers read; nothing is sent.
<Collection("Servicio")>
Public Class SiiTests
    Private ReadOnly U As New Usuario()
    Private Shared ReadOnly Ns As XNamespace = "https://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/ssii/fact/ws/SuministroInformacion.xsd"

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        U.CrearEmpresa("Taller")
        Factura("15/03/25", "4300000001", "B12345674", "F1", "100", "01", "21")
        Factura("20/03/25", "4300000002", "12345678Z", "F2", "200", "02", "20")
        Factura("22/04/25", "4300000001", "B12345674", "F3", "300", "05", "78.6")
        U.Pedir("PUTTOTAL", "NIF<EMPRESA>Taller</EMPRESA><VALOR>B87654321</VALOR>")
        U.Pedir("PUTTOTAL", "NOMBREFISCAL<EMPRESA>Taller</EMPRESA><VALOR>TALLER SL</VALOR>")
        ' Invoices with warnings (no SII description) may be sent.
        Sii("00018|EmitidasAvisos|1")
    End Sub

    Private Sub Factura(Fecha As String, Cliente As String, Nif As String, Fra As String, Base As String, Tipo As String, Cuota As String)
        Dim Total As String = (Double.Parse(Base, CultureInfo.InvariantCulture) + Double.Parse(Cuota, CultureInfo.InvariantCulture)).ToString(CultureInfo.InvariantCulture)
        Assert.StartsWith("OK", U.Pedir("GRABARASIENTO", "<EMPRESA>Taller</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" &
            "<APUNTE CUENTA=""" & Cliente & """ DESCRIPCION=""Fra"" TIPO=""D"" IMPORTE=""" & Total & """/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""Fra"" TIPO=""H"" IMPORTE=""" & Base & """/>" &
            "<APUNTE CUENTA=""4770000021"" DESCRIPCION=""Fra"" TIPO=""H"" IMPORTE=""" & Cuota & """/>" &
            "<IVA CUENTA=""" & Cliente & """ NIF=""" & Nif & """ FACTURA=""" & Fra & """ FECHA_FRA=""" & Fecha & """ BASE=""" & Base & """ TIPO=""" & Tipo & """ CTA_IVA=""4770000021"" ORDEN=""(AUTO)""/></ASIENTO>"))
    End Sub

    Private Function Sii(Info As String) As String
        Return U.Pedir("CNSII", Security.SecurityElement.Escape(Info) & "<EMPRESA>Taller</EMPRESA>")
    End Function

    ''' <summary>00001: the issued-invoice batch of 2025 as JSON (after "count|").</summary>
    Private Function Lote() As String
        Dim R As String = Sii("00001EMITIDAS|01/01/25|31/12/25")
        Assert.Matches("^\d+\|\[", R)
        Return R.Substring(R.IndexOf("|"c) + 1)
    End Function

    Private Shared Function Linea(Num As String, Fecha As String, Estado As String, Optional Codigo As String = "", Optional Descripcion As String = "") As String
        Return "<siiR:RespuestaLinea><siiR:IDFactura><sii:IDEmisorFactura><sii:NIF>B87654321</sii:NIF></sii:IDEmisorFactura><sii:NumSerieFacturaEmisor>" & Num &
            "</sii:NumSerieFacturaEmisor><sii:FechaExpedicionFacturaEmisor>" & Fecha & "</sii:FechaExpedicionFacturaEmisor></siiR:IDFactura><siiR:EstadoRegistro>" & Estado & "</siiR:EstadoRegistro>" &
            If(Codigo = "", "", "<siiR:CodigoErrorRegistro>" & Codigo & "</siiR:CodigoErrorRegistro><siiR:DescripcionErrorRegistro>" & Descripcion & "</siiR:DescripcionErrorRegistro>") & "</siiR:RespuestaLinea>"
    End Function

    Private Shared Function Respuesta(Raiz As String, ParamArray Lineas As String()) As String
        Return "<env:Envelope><env:Body><siiR:" & Raiz & "><siiR:CSV>CSV123</siiR:CSV><siiR:DatosPresentacion><sii:NIFPresentador>B87654321</sii:NIFPresentador></siiR:DatosPresentacion>" &
            "<siiR:Cabecera><sii:TipoComunicacion>A0</sii:TipoComunicacion></siiR:Cabecera><siiR:EstadoEnvio>ParcialmenteCorrecto</siiR:EstadoEnvio>" & String.Concat(Lineas) & "</siiR:" & Raiz & "></env:Body></env:Envelope>"
    End Function

    ''' <summary>00001 then 00004 with F1 accepted, F2 refused and F3 accepted with errors.</summary>
    Private Function Presentar() As String
        Dim Json As String = Lote()
        Assert.StartsWith("<?xml", Sii("00003|" & Json))
        Return Sii("00004|" & Json & "|" & Respuesta("RespuestaLRFacturasEmitidas", Linea("F1", "15-03-2025", "Correcto"),
                   Linea("F2", "20-03-2025", "Incorrecto", "1100", "Valor del campo NIF incorrecto"), Linea("F3", "22-04-2025", "AceptadoConErrores", "2011", "NIF no identificado")) & "|0|B87654321|03")
    End Function

    Private Shared Function Filas(T As String) As String()()
        Return T.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(F) F.Split(CChar(vbTab))).ToArray()
    End Function

    <Fact> Public Sub LoteYEnvioDeEmitidas()
        Dim Json As String = Lote()
        Dim Facturas = Newtonsoft.Json.Linq.JArray.Parse(Json)
        Assert.Equal({"F1", "F2", "F3"}, Facturas.Select(Function(F) F("COLEM04NUMSERIEFACTURAEMISOR").ToString()))
        Assert.Equal({121.0, 220.0, 378.6}, Facturas.Select(Function(F) CDbl(F("COLEM21FACTURAEXPEDIDAIMPORTETOTAL"))))
        Assert.Equal({"1", "1", "1"}, Facturas.Select(Function(F) F("COLEM00ESTADOFACTURA").ToString()))
        Dim Envio = XDocument.Parse(Sii("00003|" & Json))
        Assert.Equal({"TALLER SL", "B87654321"}, {Envio.Descendants(Ns + "NombreRazon").First().Value, Envio.Descendants(Ns + "NIF").First().Value})
        Assert.Equal({"F1", "F2", "F3"}, Envio.Descendants(Ns + "NumSerieFacturaEmisor").Select(Function(E) E.Value))
        Assert.Equal({"03", "03", "04"}, Envio.Descendants(Ns + "Periodo").Select(Function(E) E.Value))
        Assert.Equal({"21", "10", "21"}, Envio.Descendants(Ns + "TipoImpositivo").Select(Function(E) E.Value))
        Assert.Equal({"21", "20", "63"}, Envio.Descendants(Ns + "CuotaRepercutida").Select(Function(E) E.Value))
        Assert.Equal("15.6", Envio.Descendants(Ns + "CuotaRecargoEquivalencia").Single().Value)
        ' Ordinary invoices rectify nothing.
        Assert.Empty(Envio.Descendants(Ns + "FacturasRectificadas"))
        Assert.Equal({"B12345674", "12345678Z", "B12345674"}, Envio.Descendants(Ns + "Contraparte").Select(Function(C) C.Element(Ns + "NIF").Value))
        ' The received book is read; an unknown book or option answers as written.
        Assert.Equal("OK", Sii("00002RECIBIDAS|01/01/25|31/12/25"))
        Assert.StartsWith("CNSII Webservice: Opción OTRA", Sii("00002OTRA|01/01/25|31/12/25"))
        Assert.Equal("CNSII Webservice: Opción 00099 en desarollo", Sii("00099"))
    End Sub

    <Fact> Public Sub RespuestaYEstados()
        Assert.Equal("B12345674" & vbTab & "Cuenta sin Titulo" & vbTab & "F1" & vbTab & "Correcto" & vbTab & "CORRECTO" & vbCrLf &
                     "12345678Z" & vbTab & "Cuenta sin Titulo" & vbTab & "F2" & vbTab & "Incorrecto" & vbTab & "INCORRECTO" & vbCrLf &
                     "B12345674" & vbTab & "Cuenta sin Titulo" & vbTab & "F3" & vbTab & "AceptadoConErrores" & vbTab & "ACEPTADOCONERRORES" & vbCrLf, Presentar())
        Dim Correctas = Filas(Sii("00005EMITIDAS|3"))
        Assert.Equal({"B12345674", "15/03/2025", "100", "21", "121", "F1", "A0", "03"}, {0, 1, 4, 5, 6, 7, 9, 10}.Select(Function(I) Correctas.Single()(I)))
        Assert.Equal("F2", Filas(Sii("00007EMITIDAS")).Single()(7))
        Assert.Equal("F3", Filas(Sii("00008EMITIDAS")).Single()(7))
        Assert.Equal({"<b>CORRECTO</b>", "<b><font color=orangered>INCORRECTO</font color=orangered></b>"}, Filas(Sii("00009EMITIDAS|03")).Select(Function(F) F(0)))
        Assert.Contains("Estado: Incorrecto.", Sii("00006" & Filas(Sii("00007EMITIDAS")).Single()(15).Trim))
        ' Presented invoices leave the next batch.
        Assert.Equal("MSG No hay datos que mostrar", Sii("00001EMITIDAS|01/01/25|31/12/25"))
        ' The submission and the reply are archived as XML files.
        Dim Archivo = Sii("00010|x")
        Dim Rutas = Regex.Matches(Archivo, "CNSII.aspx"",""([^""]+\.xml)""").Cast(Of Match).Select(Function(M) M.Groups(1).Value).ToList()
        Assert.Equal(2, Rutas.Count)
        Assert.Contains("<siiR:CSV>CSV123</siiR:CSV>", Sii("00011|" & Rutas.Single(Function(R) R.Contains("Respuesta_"))))
        Assert.Equal("ERROR: El archivo no fué encontrado", Sii("00011|" & IO.Path.Combine(U.Datos, "Taller.nst")))
        Assert.StartsWith("ERROR No se consigue procesar el fichero", Sii("00004|" & Lote2() & "|<x/>|0|B87654321|03"))
    End Sub

    ''' <summary>An empty batch for the replies that carry no invoice.</summary>
    Private Shared Function Lote2() As String
        Return "[]"
    End Function

    <Fact> Public Sub ReenvioYAnulacion()
        Presentar()
        ' F2 is reset: its record goes and the invoice comes back in the next batch.
        Dim Id As String = Filas(Sii("00007EMITIDAS")).Single()(15).Trim
        Assert.Equal("", Sii("00012|12345678Z|" & Id & "||F2|EMITIDAS|A0"))
        Assert.Equal("", Sii("00007EMITIDAS"))
        Assert.Equal({"F2"}, Newtonsoft.Json.Linq.JArray.Parse(Lote()).Select(Function(F) F("COLEM04NUMSERIEFACTURAEMISOR").ToString()))
        ' F1 is cancelled: the envelope, then the reply recorded against the listed invoice.
        Dim Lista = Sii("00005EMITIDAS|3")
        Dim Campos = Lista.Split(CChar(vbTab))
        Campos(3) = Campos(1)
        Dim Baja = XDocument.Parse(Sii("00013|0|" & String.Join(vbTab, Campos)))
        Assert.Equal({"2025", "03", "F1", "15-03-2025"}, {"Ejercicio", "Periodo", "NumSerieFacturaEmisor", "FechaExpedicionFacturaEmisor"}.Select(Function(N) Baja.Descendants(Ns + N).Single().Value))
        Assert.Equal("", Sii("00013|9|" & Lista))
        Assert.Equal("OK", Sii("00014|0|" & Respuesta("RespuestaLRBajaFacturasEmitidas", Linea("F1", "15-03-2025", "Correcto")) & "|" & Lista))
        Assert.Equal("F1", Filas(Sii("00015EMITIDAS|03")).Single()(7))
        Assert.Equal("MSG No hay datos que mostrar", Sii("00015EMITIDAS|04"))
        Assert.Equal("ERROR: Libro de registro no preparado para su lectura", Sii("00015OTRO|03"))
        Assert.Equal("", Sii("00014|1|x|y"))
    End Sub

    <Fact> Public Sub RegimenDeGrupoDeEntidades()
        ' A company of a VAT group (ENTIDADESIVA) issues under key 06.
        U.Pedir("PUTTOTAL", "ENTIDADESIVA<EMPRESA>Taller</EMPRESA><VALOR>1</VALOR>")
        Dim Envio = XDocument.Parse(Sii("00003|" & Lote()))
        Assert.Equal("06", Envio.Descendants(Ns + "ClaveRegimenEspecialOTrascendencia").First().Value)
    End Sub

    <Fact> Public Sub AjustesDelSii()
        Assert.Equal("", Sii("00016"))
        Assert.Equal("||0|0|0", Sii("00017"))
        Assert.Equal("0|1|0||0|0|0|0||1|0|0", Sii("00019"))
        Assert.Equal("00018|EmitidasErrores|1", Sii("00018|EmitidasErrores|1"))
        Assert.Equal("1|1|0||0|0|0|0||1|0|0", Sii("00019"))
    End Sub
End Class
