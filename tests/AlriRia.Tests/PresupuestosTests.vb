Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Xunit

' Budgets against the entries the service posts, and accruals posted as entries.
<Collection("Servicio")>
Public Class PresupuestosTests
    Private ReadOnly U As New Usuario()

    Private Function Pedir(Comando As String, Texto As String, Optional Empresa As String = "Taller") As String
        Return U.Pedir(Comando, Texto & "<EMPRESA>" & Empresa & "</EMPRESA>")
    End Function

    Private Sub Asiento(Empresa As String, Fecha As String, Debe As String, Haber As String, Importe As String)
        Assert.StartsWith("OK", U.Asiento(Empresa, Fecha, Debe, Haber, Importe, "X"))
    End Sub

    Private Function Menu(Empresa As String, Funct As String, ParamArray Valores() As String) As String
        Dim Items As String = String.Concat(Valores.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR>"))
        Return U.Pedir("NSMENU", "<EMPRESA>" & Empresa & "</EMPRESA><FUNCT>" & Funct & "</FUNCT><ITEM>" & Items & "</ITEM>")
    End Function

    ' The text of each row of an HTML listing, one array of cell texts a row.
    Private Shared Function Celdas(Html As String) As List(Of String())
        Return Regex.Matches(Html, "<TR>(.*?)</TR>").Cast(Of Match)().Select(Function(R) Regex.Matches(R.Groups(1).Value, "<T[DH][^>]*>(.*?)</T[DH]>").Cast(Of Match)().Select(Function(C) Regex.Replace(C.Groups(1).Value, "<[^>]*>", "")).ToArray()).ToList()
    End Function

    Private Shared Function Filas(Texto As String) As String()()
        Return Texto.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(F) F.Split(CChar(vbTab))).ToArray()
    End Function

    <Fact> Public Sub ConfiguracionDePresupuestos()
        U.CrearEmpresa("Taller")
        Assert.Equal("0", Pedir("ISPRESUPUESTOANALITICO", ""))
        Assert.Equal({"6", "7"}, {Pedir("LEERPRESUDEUDOR", ""), Pedir("LEERPRESUACREEDOR", "")})
        Pedir("PUTTOTAL", "PresuDeudor<VALOR>6,62</VALOR>")
        Pedir("PUTTOTAL", "PRESUPUESTOANALITICO<VALOR>1</VALOR>")
        Assert.Equal({"6,62", "1"}, {Pedir("LEERPRESUDEUDOR", ""), Pedir("ISPRESUPUESTOANALITICO", "")})
        ' GRABARPRESUPUESTOS has no code: the request reads on to EMPRESA, a command that does not exist.
        Assert.Equal("ERROR: EMPRESA No existe", Pedir("GRABARPRESUPUESTOS", "x"))
        Assert.Equal("", Pedir("LPERIODIFICACIONES", "x|"))
    End Sub

    <Fact> Public Sub PresupuestoFrenteAReal()
        U.CrearEmpresa("Taller")
        Asiento("Taller", "10/01/25", "6000000001", "5720000001", "300")
        Asiento("Taller", "15/01/25", "5720000001", "7000000001", "500")
        Asiento("Taller", "15/02/25", "6000000001", "5720000001", "80")
        Dim Meses = Function(Importe As String) String.Join("~", Enumerable.Repeat(Importe, 12))
        Assert.Equal("", Pedir("LPRESUPUESTOS", "GUARDAPRESUPUESTO|6000000001~Compras~~" & Meses("50")))
        Assert.Equal("", Pedir("LPRESUPUESTOS", "GUARDAPRESUPUESTO|6000000001~Compras~~" & Meses("100")))
        Assert.Equal("", Pedir("LPRESUPUESTOS", "GUARDAPRESUPUESTO|7000000001~Ventas~~" & Meses("200")))
        ' January: purchases 300 against 100 (200 over), sales 500 against 200 (credit accounts
        ' show budget and balance as negatives).
        Dim Enero = Filas(Pedir("LPRESUPUESTOS", "VISUALIZAPRESUPUESTO|1~1~0~9999999999~1~0~??????????~Solo Auxiliares~1"))
        Assert.Equal({"6000000001", "100", "300", "200", "200"}, {Enero(0)(0), Enero(0)(2), Enero(0)(3), Enero(0)(6), Enero(0)(7)})
        Assert.Equal({"7000000001", "-200", "-500"}, {Enero(3)(0), Enero(3)(2), Enero(3)(3)})
        Assert.Equal({"Total General" & ChrW(160), "-100", "-200"}, Enero.Last().Skip(1).Take(3))
        ' The whole year: 1200 budgeted, 380 spent.
        Dim Año = Filas(Pedir("LPRESUPUESTOS", "VISUALIZAPRESUPUESTO|"))
        Assert.Equal({"1200", "380", "820"}, {Año(0)(2), Año(0)(3), Año(0)(5)})
        ' The budget grid of the chart's auxiliary accounts.
        Dim Grid = Celdas(Pedir("LOADPRESUPUESTOS", "g"))
        Dim Compras = Grid.Single(Function(F) F.Length > 0 AndAlso F(0) = "6000000001")
        Assert.Equal(16, Compras.Length)
        Dim Valores = Regex.Matches(Pedir("LOADPRESUPUESTOS", "g"), "value=""([^""]*)""").Cast(Of Match)().Select(Function(V) V.Groups(1).Value).ToList()
        Assert.Contains("1200", Valores)
        Assert.Equal("6000000001~Cuenta sin Titulo~1200~" & Meses("100"), Regex.Replace(Compras(15), " +~", "~"))
    End Sub

    <Fact> Public Sub MenusDePresupuestos()
        U.CrearEmpresa("Pres24", "24")
        U.CrearEmpresa("Pres25")
        Pedir("PUTTOTAL", "Empresa Anterior<VALOR>Pres24</VALOR>", "Pres25")
        Asiento("Pres24", "10/01/24", "6000000001", "5720000001", "300")
        Asiento("Pres24", "15/02/24", "5720000001", "7000000001", "500")
        Asiento("Pres25", "20/01/25", "6000000001", "5720000001", "250")
        Assert.StartsWith("ERROR Debe marcar", Menu("Pres25", "512", "1", "0", "0", "0"))
        ' Prefix lists may hold a comma and a space; no blank prefix takes in every account.
        Pedir("PUTTOTAL", "PresuDeudor<VALOR>60, 62</VALOR>", "Pres25")
        ' Last year's balances become this year's budget.
        Assert.Equal("OK Presupuesto importado con éxito desde Plan Contable", Menu("Pres25", "512", "1", "0", "0", "1"))
        Dim Plan = Celdas(Menu("Pres25", "514", "", "x", "x", "x", "0"))
        Assert.Equal({"6000000001", "300,00", "300,00", ""}, Plan.Single(Function(F) F(0) = "6000000001").Where(Function(C, I) I <> 1).Take(4))
        Assert.Equal({"7000000001", "500,00", "", "500,00"}, Plan.Single(Function(F) F(0) = "7000000001").Where(Function(C, I) I <> 1).Take(4))
        Assert.DoesNotContain(Plan, Function(F) F(0).StartsWith("572"))
        ' Budget against this year's entries.
        Dim Real = Celdas(Menu("Pres25", "515", "1", "12", "0", "9999999999", "1", "0", "", "Solo Auxiliares", "1"))
        Assert.Equal({"6000000001", "300,00", "250,00", "16,67", "50,00"}, Real.Single(Function(F) F(0) = "6000000001").Where(Function(C, I) I <> 1).Take(5))
        ' Rows with no account in this year's chart.
        Dim SinCuenta = Celdas(Menu("Pres25", "516", "1", "0", "0")).Skip(1).Select(Function(F) F(0)).ToList()
        Assert.Contains("7000000001", SinCuenta)
        Assert.DoesNotContain("6000000001", SinCuenta)
        ' The same import, 10% up for the first account and those under it.
        Assert.Equal("OK Presupuesto importado con éxito desde Plan Contable",
                     U.Pedir("NSMENU", "<EMPRESA>Pres25</EMPRESA><TITULO>Plan Contable y Porcentaje</TITULO><FUNCT>513</FUNCT><ITEM><DESCRIPCION>A</DESCRIPCION><VALOR>x</VALOR><DESCRIPCION>B</DESCRIPCION><VALOR>10</VALOR></ITEM>"))
        Plan = Celdas(Menu("Pres25", "514", "", "x", "x", "x", "0"))
        Assert.Equal("330,00", Plan.Single(Function(F) F(0) = "6000000001")(2))
        Assert.DoesNotContain(Plan, Function(F) F(0).StartsWith("572"))
        ' Last year's cost centres become budget rows; one this year lacks is listed with its
        ' title, and deleted only when deletion is asked.
        Assert.Equal("1000000001", Pedir("CREARCTAANALI", "<CUENTA>1000000001</CUENTA><TITULO>Taller</TITULO>", "Pres24"))
        Pedir("PUTTOTAL", "PRESUPUESTOANALITICO<VALOR>1</VALOR>", "Pres25")
        Assert.Equal("OK Presupuesto importado con éxito desde Centros de Costo", Menu("Pres25", "512", "0", "1", "0", "1"))
        Dim Centro = Celdas(Menu("Pres25", "516", "1", "0", "1")).Single(Function(F) F(0) = "1000000001")
        Assert.Equal({"Taller", "Centrode Costos", ""}, Centro.Skip(1).Take(3).Select(Function(C) C.Trim()))
        Assert.Equal("*", Celdas(Menu("Pres25", "516", "1", "1", "0")).Single(Function(F) F(0) = "1000000001")(3))
        Assert.DoesNotContain(Celdas(Menu("Pres25", "516", "1", "0", "0")), Function(F) F(0) = "1000000001")
    End Sub

    <Fact> Public Sub Periodificaciones()
        U.CrearEmpresa("Taller")
        ' id#description#…#expense account#…#amount#credited#pending#…#start#next#end#…#amount a day
        Dim Datos = "#{0}#x#001####{1}#######{2}#0#{2}#######{3}##{4}##{5}"
        Assert.Equal("OK", Pedir("GUARDARPERIODIFICACIONES", String.Format(Datos, "Seguro", "6250000001", "1200", "01/01/25", "31/12/25", "3.29")))
        Assert.Equal("OK", Pedir("GUARDARPERIODIFICACIONES", String.Format(Datos, "Alquiler", "6210000001", "600", "15/02/25", "14/05/25", "6.67")))
        ' Each one gets the next 480 account of the chart.
        Assert.Equal("4800000000 Seguro" & vbTab & "4800000001 Alquiler" & vbTab, Pedir("BUSCARPERIODIFICACIONES", "x"))
        Dim Campos = Pedir("LEERPERIODIFICACION", "4800000001").Split("#"c).Select(Function(C) C.Trim()).ToArray()
        Assert.Equal({"4800000001", "Alquiler", "6210000001", "600", "15/02/25", "14/05/25", "6,67"}, {Campos(0), Campos(1), Campos(7), Campos(14), Campos(23), Campos(25), Campos(27)})

        ' The table of the whole period: 14 days of February, then whole months, the rest in May.
        Dim Cuadro = Filas(Pedir("CUADRODEPERIODIFICACION", "4800000001#01/01/25#31/12/25#0#0"))
        Assert.Equal({"15/02/25|0|0|600", "28/02/2025|93.38|93.38|506.62", "31/03/2025|206.77|300.15|299.85", "30/04/2025|200.1|500.25|99.75", "14/05/2025|99.75|600|0"},
                     Cuadro.Select(Function(F) String.Join("|", F.Select(Function(C) C.Trim()))))
        ' All of them: the insurance over twelve months, then the rent.
        Assert.Equal(13 + 5, Filas(Pedir("CUADRODEPERIODIFICACION", "x#01/01/25#31/12/25#1#0")).Length)

        ' Posting up to March: one entry a month, expense against the 480 account.
        Assert.Equal("000001 28/02/25 Alquiler" & vbTab & "000002 31/03/25 Alquiler", Pedir("CONTABILIZARPERIODIFICACIONES", "4800000001#01/01/25#31/03/25#0#1"))
        Dim Apuntes = XElement.Parse(U.Pedir("LEERASIENTO", "<EMPRESA>Taller</EMPRESA><ASIENTO>000002</ASIENTO><FECHA>31/03/25</FECHA>")).Descendants("APUNTE")
        Assert.Equal({"6210000001|206,77", "4800000001|-206,77"}, Apuntes.Select(Function(A) A.Attribute("CUENTA").Value & "|" & A.Attribute("IMPORTE").Value))
        Campos = Pedir("LEERPERIODIFICACION", "4800000001").Split("#"c).Select(Function(C) C.Trim()).ToArray()
        Assert.Equal({"300,15", "299,85", "31/03/25"}, {Campos(15), Campos(16), Campos(24)})

        Assert.Equal("OK", Pedir("BORRAPERIODIFICACION", "4800000000"))
        Assert.Equal("4800000001 Alquiler" & vbTab, Pedir("BUSCARPERIODIFICACIONES", "x"))
    End Sub
End Class
