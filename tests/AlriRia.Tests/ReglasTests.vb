Imports System.Globalization
Imports System.Threading
Imports Xunit
Imports AlriRia

' Rules the accounting jobs rest on, each through the program's own members.
Public Class ReglasTests
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
    End Sub

    <Fact> Public Sub FechasEmpaquetadasIdaYVuelta()
        ' Years below 60 are 20xx and carry a letter for their tens digit.
        Assert.Equal("C40315", Main1.CFECHA("15/03/24"))
        Assert.Equal("15/03/24", Main1.CFECHA("C40315"))
        Assert.Equal("950315", Main1.CFECHA("15/03/95"))
        Assert.Equal("15/03/95", Main1.CFECHA("950315"))
    End Sub

    <Fact> Public Sub FinDeAmortizacionEsElUltimoDiaDelMes()
        Assert.Equal("28/02/25", Main1.FechaFinAmort("15/01/2024", "1", "1"))
        Assert.Equal("29/02/24", Main1.FechaFinAmort("10/11/2023", "0", "3"))
    End Sub

    <Fact> Public Sub NifNieYCif()
        Assert.True(LgVarios.m_ComprobarNif("12345678-Z"))
        Assert.False(LgVarios.m_ComprobarNif("12345678A"))
        Assert.True(LgVarios.m_ComprobarNif("X1234567L"))
        Assert.True(LgVarios.m_ComprobarNif("B12345674"))
        Assert.False(LgVarios.m_ComprobarNif("B12345675"))
        Assert.True(LgVarios.m_ComprobarNif("FR12345678"))
        Assert.True(LgVarios.m_ComprobarNif("SE556677889901"))
        Assert.False(LgVarios.m_ComprobarNif("1234"))
    End Sub

    <Fact> Public Sub TipoDeFacturaRecibidaPorClave()
        ' EM has no type of its own: it takes F1, as an unlisted key does.
        Assert.Equal("F1", LgVarios.TipoOperacionRecibidas("EM", "", ""))
    End Sub

    <Fact> Public Sub IbanEspanol()
        Dim W As New WsDatosBancarios
        Assert.Equal("ES9121000418450200051332", W.GenerateSpanishIBAN("2100-0418-45-0200051332"))
        Assert.True(W.IsValidSpanishIBAN("ES91 2100 0418 4502 0005 1332"))
        Assert.False(W.IsValidSpanishIBAN("ES9121000418450200051333"))
        Assert.StartsWith("ERROR", W.GenerateSpanishIBAN("2100041845"))
        Assert.StartsWith("ERROR", W.GenerateSpanishIBAN("2100-0418-45-020005133X"))
    End Sub

    <Fact> Public Sub RespuestaSiiSinCsv()
        Dim C As New CNSII With {.EsIVA = True}
        Assert.StartsWith("Error en el envio: El servidor de Hacienda ha cortado",
            C.GrabarEmitidas("[]|<env:Fault><faultstring>Remote host closed connection during handshake</faultstring></env:Fault>|A|B|1"))
        Assert.Equal("Error en el envio: Codigo 4102", C.GrabarEmitidas("[]|<faultstring>Codigo 4102</faultstring>|A|B|1"))
        Assert.StartsWith("ERROR No se consigue procesar", C.GrabarEmitidas("[]|<x>nada</x>|A|B|1"))
    End Sub

    <Fact> Public Sub EnvioSiiDeEmitidas()
        Dim C As New CNSII With {.EsIVA = True, .NifEmisor = "B12345674", .NombreEmisor = "Peña & Cía", .MVersionSII = "1.1", .ESTADOPRESENTABLE = 3, .SIIXMLDir = ""}
        Dim Lote = "[" & Factura("F-1", 0) & "," & Factura("F-2", 2) & "," & Factura("F-3", 3) & "]"
        Dim Xml = C.GenerarEmitidas(Lote & "|A1")
        Assert.Contains("<sii:TipoComunicacion>A1</sii:TipoComunicacion>", Xml)
        Assert.Contains("<sii:NombreRazon>Pena + Cia</sii:NombreRazon>", Xml)
        Assert.Contains("<sii:NumSerieFacturaEmisor>F-1</sii:NumSerieFacturaEmisor>", Xml)
        Assert.DoesNotContain("F-2", Xml)
        Assert.Contains("<sii:FechaExpedicionFacturaEmisor>05-03-2024</sii:FechaExpedicionFacturaEmisor>", Xml)
        Assert.Contains("<sii:ImporteTotal>121</sii:ImporteTotal>", Xml)
        Assert.Contains("<sii:TipoNoExenta>S1</sii:TipoNoExenta>", Xml)
        Assert.Contains("<sii:CuotaRepercutida>21</sii:CuotaRepercutida>", Xml)
        Assert.Contains("<sii:DesgloseFactura>", Xml)
        Dim Doc As New System.Xml.XmlDocument
        Doc.LoadXml(Xml)
        ' With warnings allowed the invoice with errors goes too; grave errors never do.
        C.ESTADOPRESENTABLE = 2
        Xml = C.GenerarEmitidas(Lote)
        Assert.Contains("F-2", Xml)
        Assert.DoesNotContain("F-3", Xml)
        Assert.Contains("<sii:TipoComunicacion>A0</sii:TipoComunicacion>", Xml)
        Assert.Equal("MSG No hay facturas que presentar", C.GenerarEmitidas("[" & Factura("F-3", 3) & "]"))
    End Sub

    Private Function Factura(Numero As String, Estado As Integer) As String
        Return "{""COLEM00ESTADOFACTURA"":" & Estado & ",""COLEM01PERIODOLIQUIDACIONEJERCICIO"":""2024"",""COLEM02PERIODOLIQUIDACIONPERIODO"":""3""," &
               """COLEM04NUMSERIEFACTURAEMISOR"":""" & Numero & """,""COLEM06FECHAEXPEDICIONFACTURAEMISOR"":""05/03/2024"",""COLEM07FACTURAEXPEDIDATIPOFACTURA"":""F1""," &
               """COLEM17FACTURAEXPEDIDACLAVEREGIMENESPECIALOTRANSCENDENCIA"":""01"",""COLEM21FACTURAEXPEDIDAIMPORTETOTAL"":121,""COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION"":""VENTAS""," &
               """COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON"":""Cliente"",""COLEM42FACTURAEXPEDIDACONTRAPARTENIF"":""12345678Z""," &
               """COLEMITIDASDETALLES"":[{""DETEM01FACTURATIPODESGLOSE"":2,""DETEM03DESGLOSEFACTURASUJETANOEXENTA"":[{""DETEMSUJNOEX01TIPONOEXENTA"":""S1"",""DETEMSUJNOEX02DESGLOSEIMPUESTOTIPOIMPOSITIVO"":21,""DETEMSUJNOEX03DESGLOSEIMPUESTOBASEIMPONIBLE"":100,""DETEMSUJNOEX04DESGLOSEIMPUESTOCUOTAREPERCUTIDA"":21}]}]}"
    End Function
End Class
