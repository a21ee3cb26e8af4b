Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' The portfolio of bills, bank accounts, SEPA, open items and the cash forecast, each on a
' company the service creates and entries it posts.
<Collection("Servicio")>
Public Class CarteraTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Taller</EMPRESA>"

    Public Sub New()
        U.CrearEmpresa("Taller")
    End Sub

    Private Function Pedir(Comando As String, Texto As String, Optional Empresa As String = "Taller") As String
        Return U.Pedir(Comando, Texto & "<EMPRESA>" & Empresa & "</EMPRESA>")
    End Function

    ' due date|account|title|portfolio|notes|amount|entry date dd/MM|entry
    Private Sub Efecto(Datos As String)
        Assert.Equal("OK", Pedir("GRABACARTERA", Datos))
    End Sub

    Private Function Asiento(Fecha As String, Debe As String, Haber As String, Texto As String, Importe As String, Optional Extra As String = "", Optional Empresa As String = "Taller") As String
        Return U.Asiento(Empresa, Fecha, Debe, Haber, Importe, Texto, Extra)
    End Function

    Private Function Menu(Funct As String, ParamArray Valores() As String) As String
        Dim Items As String = String.Concat(Valores.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR>"))
        Return U.Pedir("NSMENU", E & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & Items & "</ITEM>")
    End Function

    ' A bill's fields in table order; notes and portfolio may stand in either order.
    Private Shared Function Registro(Texto As String) As String()
        Dim Campos = Texto.Split("|"c)
        Return Campos.Take(3).Concat(Campos.Skip(3).Take(2).OrderBy(Function(C) C)).Concat(Campos.Skip(5)).ToArray()
    End Function

    Private Shared Function Filas(Texto As String) As String()()
        Return Texto.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(F) F.Split(CChar(vbTab))).ToArray()
    End Function

    <Fact> Public Sub CarteraSeGrabaFiltraModificaYBorra()
        Efecto("15/04/25|4300000001|CLIENTE UNO|01 Cartera|Factura 1|121.50|15/03|000001")
        Efecto("30/04/25|4300000002|CLIENTE DOS|02|Factura 2|200|16/03|000002")
        Efecto("10/05/25|4000000001|PROVEEDOR|01|Fra prov|50|17/03|000003")
        Dim Todos = Filas(Pedir("SHOWCARTERA", "||0|99|01|99||||"))
        Assert.Equal({"1", "2", "3"}, Todos.Select(Function(F) F(0)))
        Assert.Equal({"15/04/25", "4300000001", "01", "121,5", "15/03/25", "000001"}, {Todos(0)(1), Todos(0)(2), Todos(0)(4), Todos(0)(6), Todos(0)(8), Todos(0)(9)})
        Assert.Equal({"1", "2"}, Filas(Pedir("SHOWCARTERA", "01/04/25|30/04/25|0|99|01|99||||")).Select(Function(F) F(0)))
        Assert.Equal({"1"}, Filas(Pedir("SHOWCARTERA", "||4300000001|4300000002|01|01||||")).Select(Function(F) F(0)))
        Assert.Equal({"3"}, Filas(Pedir("SHOWCARTERA", "||0|99|01|99|||Sólo pendientes|Pagos")).Select(Function(F) F(0)))
        ' Payments between two dates leave out a creditor's bill due later.
        Efecto("10/06/25|4100000001|ACREEDOR|01|Fra acreedor|80|18/03|000004")
        Assert.Equal({"3"}, Filas(Pedir("SHOWCARTERA", "01/05/25|31/05/25|0|99|01|99|||Sólo pendientes|Pagos")).Select(Function(F) F(0)))
        ' Bills in every state still keep to payments, and without dates a bill due after 2026 shows.
        Assert.Equal({"3", "4"}, Filas(Pedir("SHOWCARTERA", "||0|99|01|99|||Todos|Pagos")).Select(Function(F) F(0)))
        Efecto("15/01/27|4100000002|ACREEDOR DOS|01|Fra 2027|30|19/03|000005")
        Assert.Equal({"3", "4", "5"}, Filas(Pedir("SHOWCARTERA", "||0|99|01|99|||Todos|Pagos")).Select(Function(F) F(0)))

        Assert.Equal("OK", Pedir("MODIFICACARTERA", "2|30/04/25|4300000002|CLIENTE DOS|03|Factura 2b|250|C|16/03|000002"))
        Assert.Equal(Registro("30/04/25|4300000002|CLIENTE DOS|Factura 2b|03|250|C|16/03/25|000002|"), Registro(Pedir("LEEREGISTROCARTERA", "2")))
        Assert.Equal("OK", Pedir("BORRAREGISTROCARTERA", "1"))
        ' Bills due in May, portfolios 01 to 01: only the supplier's.
        Assert.Equal("OK", Pedir("ANULARCARTERA", "01/05/25|31/12/25|01|01"))
        Assert.Equal({"2", "5"}, Filas(Pedir("SHOWCARTERA", "||0|99|01|99||||")).Select(Function(F) F(0)))
        Assert.Equal("ERROR", Pedir("ANULARCARTERA", "01/05/25;|31/12/25|01|01"))
    End Sub

    <Fact> Public Sub ListadosDeCarteraSumanPorCuenta()
        Efecto("15/04/25|4300000001|CLIENTE UNO|01|Factura 1|121.50|15/03|000001")
        Efecto("20/04/25|4300000001|CLIENTE UNO|01|Factura 3|100|18/03|000004")
        Efecto("30/04/25|4300000002|CLIENTE DOS|02|Factura 2|200|16/03|000002")
        ' One line per account, then the total of all.
        Dim Rows = XElement.Parse(Menu("ImprimirCartera", "0", "99", "", "", "01", "99", "", "", "", "Todos", "1", "1")).Descendants("Row").ToList()
        Assert.Equal({"4300000001", "4300000002", ""}, Rows.Select(Function(R) R.Attribute("C0").Value))
        Assert.Equal({"221,50", "200,00", "421,50"}, Rows.Select(Function(R) R.Attribute("C2").Value))
        ' Collections only: the supplier's bill is left out.
        Efecto("10/05/25|4000000001|PROVEEDOR|01|Fra prov|50|17/03|000003")
        Rows = XElement.Parse(Menu("ImprimirCartera", "0", "99", "", "", "01", "99", "", "Cobros", "", "", "1", "")).Descendants("Row").ToList()
        Assert.Equal(3, Rows.Count)
        ' Menu 21 lists the accounts of the chart with their bills.
        U.Pedir("CREARCTA", E & "<CUENTA>4300000001</CUENTA><TITULO>CLIENTE UNO</TITULO>")
        Dim Html = Menu("21", "4300000000", "4309999999", "01/01/25", "31/12/25")
        Assert.Contains("CLIENTE UNO", Html)
        Assert.Contains("221,50", Html)
        Assert.DoesNotContain("4300000002", Html)
    End Sub

    <Fact> Public Sub CarteraDeUnAsientoYSuEnlace()
        Assert.EndsWith("000001", Asiento("10/03/25", "4300000001", "7000000001", "Fra 7", "121",
            "<CARTERA CUENTA=""4300000001"" FECHA_VTO=""10/04/25"" TITULO=""CLIENTE UNO"" CA=""01"" TOTAL=""121"" NOTAS=""F-7""/>"))
        Assert.Equal(Registro("10/04/25|4300000001|CLIENTE UNO|F-7|01|121||10/03/25|000001|"), Registro(Pedir("LEEREGISTROCARTERA", "1")))
        ' The entry's bills, found by entry date (not a key of EFECT) and number.
        Dim Html = Pedir("LEERCARTERAENLACE", "10/03/25|000001")
        Assert.Contains(">F-7<", Html)
        Assert.Contains("121,00", Html)
        Assert.Contains("SIN DATOS", Pedir("LEERCARTERAENLACE", "11/03/25|000001"))
    End Sub

    <Fact> Public Sub CuentasBancarias()
        Assert.Equal("OK", Pedir("GRABACUENTABANCARIA", "B12345678|2100-0418-45-0200051332|"))
        Assert.Equal("OK", Pedir("GRABACUENTABANCARIA", "B12345678||de89370400440532013000"))
        Assert.Equal("ERROR: La cuenta española no es válida.", Pedir("GRABACUENTABANCARIA", "B12345678|2100041845|"))
        Assert.Equal("ERROR: Debe indicar una cuenta bancaria.", Pedir("GRABACUENTABANCARIA", "B12345678||"))
        Dim Cuentas = Filas(Pedir("LEECUENTASBANCARIAS", "B12345678"))
        Assert.Equal({"1", "2"}, Cuentas.Select(Function(F) F(0)))
        Assert.Equal({"ES9121000418450200051332", "DE89370400440532013000"}, Cuentas.Select(Function(F) F(1).Trim()))
        Assert.Equal("0", Cuentas(0)(4))
        ' Active, with the creditor's SEPA identifier and portfolio 01.
        Assert.Equal("OK", Pedir("MODIFICACUENTABANCARIA", "1|x|01/02/2024|MANDATO-1|000|ES12000B12345678||01|1"))
        ' Every field, "|" after each; the history field holds four "|" of its own.
        Dim Campos = Pedir("LEECUENTABANCARIA", "1").Split("|"c)
        Assert.Equal({"ES9121000418450200051332", "B12345678", "1", "01/02/2024", "MANDATO-1", "ES12000B12345678", "01"},
                     {Campos(1), Campos(2), Campos(4), Campos(11), Campos(12), Campos(13), Campos(15)})
        Assert.Equal("OK", Pedir("BORRACUENTABANCARIA", "2"))
        Assert.Single(Filas(Pedir("LEECUENTASBANCARIAS", "B12345678")))
    End Sub

    <Fact> Public Sub ComprobarCuentasDeLosClientes()
        Assert.Equal("LA EMPRESA NO TIENE CUENTA CORRIENTE ASIGNADA", Pedir("COMPRUEBACCCENCUENTAS", "B12345678,"))
        Pedir("GRABACUENTABANCARIA", "B12345678|21000418450200051332|")
        Pedir("MODIFICACUENTABANCARIA", "1|x|||000|||01|1")
        Assert.Equal("EL IDAcreedor/IDDeudor DE LA EMPRESA NO EXISTE", Pedir("COMPRUEBACCCENCUENTAS", "B12345678,"))
        Pedir("MODIFICACUENTABANCARIA", "1|x|||000|ES12000B12345678||01|1")
        U.Pedir("UPDATE", E & "<ARCHIVO>1</ARCHIVO><CAMPOS>1=4300000001" & vbTab & "14=11111111H</CAMPOS>")
        Efecto("15/04/25|4300000001|CLIENTE UNO|01|Factura 1|121.50|15/03|000001")
        Efecto("30/04/25|4300000002|CLIENTE DOS|01|Factura 2|200|16/03|000002")
        Assert.Equal("4300000001 no tiene Cuenta Bancaria asignada<br>4300000002 no tiene NIF<br>", Pedir("COMPRUEBACCCENCUENTAS", "B12345678,1,2"))
        Pedir("GRABACUENTABANCARIA", "11111111H|00491500051234567892|")
        Pedir("MODIFICACUENTABANCARIA", "2|x|||000|||01|1")
        Assert.Equal("OK", Pedir("COMPRUEBACCCENCUENTAS", "B12345678,1"))
    End Sub

    <Fact> Public Sub RemesaSepa()
        Pedir("PUTTOTAL", "NIF<VALOR>B12345678</VALOR>")
        Pedir("PUTTOTAL", "NOMBREFISCAL<VALOR>TALLER SL</VALOR>")
        Pedir("GRABACUENTABANCARIA", "B12345678|21000418450200051332|")
        Pedir("MODIFICACUENTABANCARIA", "1|x|||000|ES12000B12345678||01|1")
        U.Pedir("UPDATE", E & "<ARCHIVO>1</ARCHIVO><CAMPOS>1=4300000001" & vbTab & "2=CLIENTE UNO" & vbTab & "14=11111111H</CAMPOS>")
        Pedir("GRABACUENTABANCARIA", "11111111H|00491500051234567892|")
        Pedir("MODIFICACUENTABANCARIA", "2|x|01/02/2024|MANDATO-1|000|||01|1")
        Efecto("15/04/25|4300000001|CLIENTE UNO|01|F-1|121.50|15/03|000001")
        Efecto("20/04/25|4300000001|CLIENTE UNO|01|F-2|100|16/03|000002")
        Efecto("30/04/25|4300000002|CLIENTE DOS|01|F-3|200|16/03|000003")
        Dim Respuesta = Pedir("DOQ19XMLSEPA", "1,2,3|20/05/2025|x|||||01")
        Dim Xml = XDocument.Parse(Text.Encoding.Unicode.GetString(Convert.FromBase64String(Respuesta)))
        Dim Ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02"
        Assert.Equal("221.50", Xml.Descendants(Ns + "GrpHdr").Single().Element(Ns + "CtrlSum").Value)
        Assert.Equal("ES9121000418450200051332", Xml.Descendants(Ns + "CdtrAcct").Single().Value)
        Assert.Equal("ES12000B12345678", Xml.Descendants(Ns + "CdtrSchmeId").Single().Value.Replace("SEPA", ""))
        Assert.Equal("2025-05-20", Xml.Descendants(Ns + "ReqdColltnDt").Single().Value)
        Dim Cobros = Xml.Descendants(Ns + "DrctDbtTxInf").ToList()
        Assert.Equal({"F-1", "F-2"}, Cobros.Select(Function(C) C.Element(Ns + "PmtId").Value))
        Assert.Equal("ES6000491500051234567892", Cobros(0).Element(Ns + "DbtrAcct").Value)
        Assert.Equal("BSCHESMMXXX", Cobros(0).Element(Ns + "DbtrAgt").Value)
        Assert.Equal("MANDATO-12024-02-01", Cobros(0).Element(Ns + "DrctDbtTx").Value)
        ' Each order takes the next file number.
        Assert.Equal("000001", Pedir("GETCONTADOR", "CONTADORPP"))
        ' A client whose foreign account has no BIC is left out and reported.
        U.Pedir("UPDATE", E & "<ARCHIVO>1</ARCHIVO><CAMPOS>1=4300000003" & vbTab & "2=CLIENTE TRES" & vbTab & "14=22222222J</CAMPOS>")
        Pedir("GRABACUENTABANCARIA", "22222222J||DE21000418450200051332")
        Pedir("MODIFICACUENTABANCARIA", "3|x|01/02/2024|MANDATO-3|000|||01|1")
        Efecto("10/05/25|4300000003|CLIENTE TRES|01|F-4|80|17/03|000004")
        Assert.Contains("4300000003 NO TIENE BIC. NO SE INCLUIRA EN EL FICHERO DE COBRO", Pedir("DOQ19XMLSEPA", "4|20/05/2025|x|||||01"))
        ' A mandate date that is not a date stops the order: no file with part of the bills.
        Pedir("GRABACUENTABANCARIA", "22222222J|21000418450200051332|")
        Pedir("MODIFICACUENTABANCARIA", "3|x|01/02/2024|MANDATO-3|000|||01|0")
        Assert.Equal("OK", Pedir("MODIFICACUENTABANCARIA", "4|x|31/02/2024|MANDATO-3|000|||01|1"))
        Assert.Equal("", Pedir("DOQ19XMLSEPA", "1,4|20/05/2025|x|||||01"))
    End Sub

    <Fact> Public Sub ContadoresYConfiguracion()
        Assert.Equal("000000", Pedir("GETCONTADOR", "CONTADORPP"))
        Assert.Equal("OK", Pedir("SETCONTADOR", "CONTADORPP|000041"))
        Assert.Equal("OK", Pedir("SETCONTADOR", "CONTADORPP|7"))
        Assert.Equal("000007", Pedir("GETCONTADOR", "CONTADORPP"))
        Assert.Equal("OK", Pedir("GRABACONFIG2", "x|431|401|x|1|20/03/25|1|1|C|0|Vto &lt;CUENTA&gt;"))
        Assert.Equal("431|401|1|20/03/25|1|1|C|0|Vto <CUENTA>", String.Join("|", Pedir("LEECONFIG2", "0").Split("|"c).Select(Function(V) V.Trim())))
        Assert.Equal("ERROR", Pedir("GRABACONFIG2", "x|4310"))
    End Sub

    <Fact> Public Sub PagoDeCarteraSeContabiliza()
        Efecto("15/04/25|4300000001|CLIENTE UNO|01|Factura 1|121.50|15/03|000001")
        Efecto("30/04/25|4000000001|PROVEEDOR|03|Fra prov|50|16/03|000002")
        Assert.Equal("ERROR: La cartera 01 no tiene cuenta contable configurada.", Pedir("GRABAPAGOCARTERA", "1|20/03/25|C||Cobro||0"))
        U.Pedir("GRABACONCEPTO2", "CARTERA|1|Cartera clientes|4310000000|")
        Assert.Equal("ERROR: La cartera 03 no tiene cuenta contable configurada.", Pedir("GRABAPAGOCARTERA", "1,2|20/03/25|C||Cobro||0"))
        ' Nothing was posted, so no bill is marked.
        Assert.All(Filas(Pedir("SHOWCARTERA", "||0|99|01|99||||")), Sub(F) Assert.Equal("", F(7).Trim()))
        U.Pedir("GRABACONCEPTO2", "CARTERA|3|Banco|5720000001|")
        Assert.Equal("000001 20/03/25 " & vbTab & "000002 20/03/25 ", Pedir("GRABAPAGOCARTERA", "1,2|20/03/25|C||Cobro||0"))
        ' A collection: portfolio account in the debit; a payment: in the credit.
        Dim Apuntes = XElement.Parse(U.Pedir("LEERASIENTO", E & "<ASIENTO>000001</ASIENTO><FECHA>20/03/25</FECHA>")).Descendants("APUNTE")
        Assert.Equal({"4310000000|121,5", "4300000001|-121,5"}, Apuntes.Select(Function(A) A.Attribute("CUENTA").Value & "|" & A.Attribute("IMPORTE").Value))
        Apuntes = XElement.Parse(U.Pedir("LEERASIENTO", E & "<ASIENTO>000002</ASIENTO><FECHA>20/03/25</FECHA>")).Descendants("APUNTE")
        Assert.Equal({"5720000001|-50", "4000000001|50"}, Apuntes.Select(Function(A) A.Attribute("CUENTA").Value & "|" & A.Attribute("IMPORTE").Value))
        ' Both bills now carry the mark given.
        Assert.All(Filas(Pedir("SHOWCARTERA", "||0|99|01|99||||")), Sub(F) Assert.Equal("C", F(7)))
        ' In one summary line a portfolio: each its own account and side.
        Assert.Equal("000003 20/03/25 ", Pedir("GRABAPAGOCARTERA", "1,2|20/03/25|C||Cobro||1"))
        Apuntes = XElement.Parse(U.Pedir("LEERASIENTO", E & "<ASIENTO>000003</ASIENTO><FECHA>20/03/25</FECHA>")).Descendants("APUNTE")
        Assert.Equal({"4000000001|50", "4300000001|-121,5", "4310000000|121,5", "5720000001|-50"}, Apuntes.Select(Function(A) A.Attribute("CUENTA").Value & "|" & A.Attribute("IMPORTE").Value).OrderBy(Function(A) A))
    End Sub

    <Fact> Public Sub FacturasPendientesDeEsteAñoYDelAnterior()
        Dim Iva As String = "<IVA CUENTA=""4300000001"" TITULO=""CLIENTE UNO"" NIF=""11111111H"" FACTURA=""{0}"" BASE=""{1}"" TIPO=""01"" FECHA_FRA=""{2}"" TOTAL=""{3}"" SRTC=""S"" CTA_IVA=""4770000021"" ORDEN=""(AUTO)""/>"
        U.CrearEmpresa("Taller24", "24")
        Assert.Equal("ERROR:La empresa no existe", Pedir("LOADFACTURAS", "4300000001"))
        Pedir("PUTTOTAL", "Empresa Anterior<VALOR>Taller24</VALOR>")
        Asiento("10/03/25", "4300000001", "7000000001", "Fra 7", "121", String.Format(Iva, "F-7", "100", "10/03/25", "121"))
        Asiento("10/12/24", "4300000001", "7000000001", "Fra 3", "60.5", String.Format(Iva, "F-3", "50", "10/12/24", "60.5"), "Taller24")
        Assert.Equal("F-7~10/03/25 = 121,00" & vbTab & "F-3~10/12/24 = 60,50" & vbTab, Pedir("LOADFACTURAS", "4300000001"))
    End Sub

    <Fact> Public Sub VencimientosDelCliente()
        Assert.Equal("", Pedir("LEERVENCIMIENTOSCARTERA", "4300000001"))
        U.Pedir("CREARCTA", E & "<CUENTA>4300000001</CUENTA><TITULO>CLIENTE UNO</TITULO>")
        Assert.Equal("|", Pedir("LEERVENCIMIENTOSCARTERA", "4300000001"))
        U.Pedir("UPDATE", E & "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000001" & vbTab & "16=30 dias" & vbTab & "17=00491500051234567892</CAMPOS>")
        Assert.Equal("30 dias|00491500051234567892", Pedir("LEERVENCIMIENTOSCARTERA", "4300000001"))
    End Sub

    <Fact> Public Sub PartidasVivas()
        Asiento("01/02/25", "4300000001", "7000000001", "FRA 1001", "100")
        Asiento("05/02/25", "4300000001", "7000000001", "FRA 1002", "50")
        Asiento("10/02/25", "5720000001", "4300000001", "Cobro FRA 1001", "100")
        Asiento("12/02/25", "4300000002", "7000000001", "FRA 2001", "80")
        Assert.Equal("Taller" & vbCrLf, Pedir("LPARTIDASVIVAS", "CONSULTAEMPRESAS|"))
        Assert.Contains("4300000002" & vbTab & "4300000002", Pedir("LPARTIDASVIVAS", "LEERCUENTAS|43000~1"))
        ' Without the balance flag every account of the prefix is listed.
        Assert.Contains("4300000001" & vbTab & "4300000001", Pedir("LPARTIDASVIVAS", "LEERCUENTAS|43000~0"))
        ' The invoice and its collection share reference 1001: both are matched under RF-1.
        Dim Partidas = Filas(Pedir("LPARTIDASVIVAS", "PVPORIMPORTES|4300000001"))
        Assert.Equal({"FRA 1001|RF-1|1", "FRA 1002|1002|-1", "Cobro FRA 1001|RF-1|1"}, Partidas.Select(Function(F) F(4) & "|" & F(11) & "|" & F(13)))
        ' Only the open items are reported.
        Dim Informe = Pedir("LPARTIDASVIVAS", "INFORMEDATOSPV|4300000001|4300000002||01/01/25|31/12/25|1|1|0|0|0|0|0")
        Assert.Contains("05/02/25" & vbTab & "000002" & vbTab & "FRA 1002" & vbTab & "1002" & vbTab & "50", Informe)
        Assert.DoesNotContain("FRA 1001", Informe)
        Assert.Contains("12/02/25" & vbTab & "000004" & vbTab & "FRA 2001", Informe)
        ' A range leaves out the lines dated outside it.
        Dim Febrero = Pedir("LPARTIDASVIVAS", "INFORMEDATOSPV|4300000001|4300000002||01/02/25|10/02/25|1|1|0|0|0|0|0")
        Assert.Contains("FRA 1002", Febrero)
        Assert.DoesNotContain("FRA 2001", Febrero)
        ' Matched by hand, then every match of the account is undone.
        Dim Archivo = Partidas(1)(14).Split("~"c)(2)
        Assert.Equal("OK", Pedir("LPARTIDASVIVAS", "GRABARPUNTEOMANUAL|3~50~" & Archivo))
        Assert.Equal("Error", Pedir("LPARTIDASVIVAS", "GRABARPUNTEOMANUAL|3~50~" & Path.Combine(U.Datos, "otro.nsd")))
        Assert.Equal("RF-2", Filas(Pedir("LPARTIDASVIVAS", "PVPORIMPORTES|4300000001"))(1)(11))
        Assert.Equal("OK", Pedir("LPARTIDASVIVAS", "BORRARPUNTEO|4300000001"))
        Assert.Equal("1002", Filas(Pedir("LPARTIDASVIVAS", "PVPORIMPORTES|4300000001"))(1)(11))
    End Sub

    <Fact> Public Sub PrevisionDeLiquidez()
        Dim Registro = Function(Datos As String) Pedir("LPREVISIONLIQUIDEZ", "GRABARREGISTROS|" & Datos)
        ' type~expense~description~amount~period~from~to~payment~day~portfolio~bank~cancelled
        Assert.Equal("", Registro("01~Alquiler~Local~500~Mensual~01/01/25~31/12/25~Transferencia~31~03~5720000001~0"))
        Assert.Equal("", Registro("02~Ventas~Cuotas~800~Mensual~01/01/25~31/12/25~Recibo~31~03~5720000001~"))
        Assert.Equal("", Registro("01~Agua~Factura agua~20~Mensual~01/01/25~31/12/25~Recibo~31~03~5720000001~1"))
        Dim Lista = Filas(Pedir("LPREVISIONLIQUIDEZ", "LISTADODEREGISTROS|CTA PAGO = 5720000001"))
        Assert.Equal({"Agua", "Alquiler", "Ventas"}, Lista.Select(Function(F) F(3).Trim()))
        Assert.Equal({"Mensual", "Transferencia", "31"}, {Lista(1)(11), Lista(1)(15), Lista(1)(20)})
        Dim Agua = Lista(0)(19)
        Assert.Contains(vbTab & "Agua", Pedir("LPREVISIONLIQUIDEZ", "EDITARREGISTROS|" & Agua))
        Assert.Equal("", Pedir("LPREVISIONLIQUIDEZ", "BORRARREGISTROS|" & Agua))
        Assert.Equal(2, Filas(Pedir("LPREVISIONLIQUIDEZ", "LISTADODEREGISTROS|CTA PAGO = 5720000001")).Length)

        ' The forecast runs from today's month to the limit date on the bank accounts of CtasBancos,
        ' from their balance, on the 31st of each month.
        U.Pedir("GRABACONCEPTO2", "CARTERA|3|Banco|5720000001|")
        Pedir("PUTTOTAL", "CtasBancos<VALOR>5720000001</VALOR>")
        Asiento("02/01/25", "5720000001", "1000000001", "Capital", "1000")
        Dim Prevision = Filas(Pedir("LPREVISIONLIQUIDEZ", "INFORMEPREVISIONLIQUIDEZ|31/12/25"))
        Dim Meses = 13 - Now.Month
        Assert.Equal({"*_", "5720000001", "1000"}, {Prevision(0)(0), Prevision(0)(1), Prevision(0)(8)})
        Assert.Equal(2 * Meses + 1, Prevision.Length)
        Dim Diciembre = Prevision.Last()
        Assert.Equal({"Diciembre", "31/12/25", CStr(1000 + 300 * Meses)}, {Diciembre(1), Diciembre(9), Diciembre(8)})

        Dim Resumen = XElement.Parse(Menu("PrevisionLiquidezInforme2", "1", "x", "1")).Descendants("Row").Select(Function(R) R.Attribute("C1").Value).ToList()
        Assert.Equal({"6.000,00", "9.600,00", "3.600,00"}, Resumen.Skip(1).Take(3))
        Dim Gastos = XElement.Parse(U.Pedir("NSMENU", E & "<FUNCT>PrevisionLiquidezInforme2</FUNCT><HIDDEN>01</HIDDEN><ITEM><DESCRIPCION>A</DESCRIPCION><VALOR>0</VALOR><DESCRIPCION>B</DESCRIPCION><VALOR>x</VALOR><DESCRIPCION>C</DESCRIPCION><VALOR>1</VALOR></ITEM>"))
        Assert.Equal("Gastos", Gastos.Element("Fecha").Value)
        Assert.Equal({"Alquiler|500,00|Mensual|Transferencia"}, Gastos.Descendants("Row").Select(Function(R) R.Attribute("C1").Value & "|" & R.Attribute("C3").Value & "|" & R.Attribute("C4").Value & "|" & R.Attribute("C7").Value))

        Assert.Equal("No hay empresa anterior", Pedir("LPREVISIONLIQUIDEZ", "IMPORTARREGISTROS|x"))
        U.CrearEmpresa("Taller26", "26")
        Pedir("PUTTOTAL", "Empresa Anterior<VALOR>Taller</VALOR>", "Taller26")
        Assert.Equal("", Pedir("LPREVISIONLIQUIDEZ", "IMPORTARREGISTROS|x", "Taller26"))
        Assert.Equal("", Pedir("LPREVISIONLIQUIDEZ", "IMPORTARREGISTROS|x", "Taller26"))
        Assert.Equal(2, Filas(Pedir("LPREVISIONLIQUIDEZ", "LISTADODEREGISTROS|CTA PAGO = 5720000001", "Taller26")).Length)
        ' A record with no period counts every month.
        Assert.Equal("", Registro("01~Luz~Luz~30~~01/01/25~31/12/25~Recibo~31~03~5720000001~0"))
        Dim Informe = Task.Run(Function() Pedir("LPREVISIONLIQUIDEZ", "INFORMEPREVISIONLIQUIDEZ|31/12/25"))
        Assert.True(Informe.Wait(60000))
        Assert.Equal(CStr(1000 + 270 * Meses), Filas(Informe.Result).Last()(8))
        ' A limit in the next year runs on from January, and a record begun in June falls in each month.
        Assert.Equal("", Registro("01~Gas~Gas~10~Mensual~01/06/25~31/12/25~Recibo~31~03~5720000001~0"))
        Dim Siguiente = Task.Run(Function() Pedir("LPREVISIONLIQUIDEZ", "INFORMEPREVISIONLIQUIDEZ|31/03/26"))
        Assert.True(Siguiente.Wait(60000))
        Assert.Equal(CStr(1000 + 260 * (Meses + 3)), Filas(Siguiente.Result).Last()(8))
        ' A quarterly record counts four times in the year's totals.
        Assert.Equal("", Registro("01~Seguro~Seguro~100~Trimestral~01/01/25~31/12/25~Recibo~31~03~5720000001~0"))
        Assert.Equal("6.550,00", XElement.Parse(Menu("PrevisionLiquidezInforme2", "1", "x", "1")).Descendants("Row").ElementAt(1).Attribute("C1").Value)
    End Sub
End Class
