Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq
Imports NPOI.SS.UserModel
Imports Web.Tests
Imports Xunit

''' <summary>
''' One company for the read-only balance tests: six entries of 2025 posted through the service.
''' Year figures: 572 bank 881, 100 capital -1000, 477 VAT -21, 600 purchases 240, 700 sales -100,
''' 430 customer and 400 supplier settled (0); debits 1682, a loss of 140.
''' </summary>
Public Class EmpresaBalances
    Public ReadOnly U As New Usuario()

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        U.CrearEmpresa("Taller")
        Asiento(U, "Taller", "01/01/25", "5720000001:1000", "1000000001:1000")
        Asiento(U, "Taller", "15/01/25", "4300000001:121", "7000000001:100", "4770000001:21")
        Asiento(U, "Taller", "20/02/25", "6000000001:40", "5720000001:40")
        Asiento(U, "Taller", "05/03/25", "6000000001:200", "4000000001:200")
        Asiento(U, "Taller", "10/03/25", "5720000001:121", "4300000001:121")
        Asiento(U, "Taller", "20/04/25", "4000000001:200", "5720000001:200")
    End Sub

    ''' <summary>Posts one entry: the first line on the debit side, the others on the credit side.</summary>
    Public Shared Sub Asiento(U As Usuario, Empresa As String, Fecha As String, ParamArray Lineas As String())
        Dim Apuntes As String = String.Concat(Lineas.Select(Function(L, I) "<APUNTE CUENTA=""" & L.Split(":"c)(0) & """ DESCRIPCION=""x"" TIPO=""" &
            If(I = 0, "D", "H") & """ IMPORTE=""" & L.Split(":"c)(1) & """/>"))
        Assert.StartsWith("OK", U.Pedir("GRABARASIENTO", "<EMPRESA>" & Empresa & "</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" & Apuntes & "</ASIENTO>"))
    End Sub
End Class

' Balances, reports, charts, ratios and Excel books, on the company of EmpresaBalances.
<Collection("Servicio")>
Public Class BalancesTests
    Implements IClassFixture(Of EmpresaBalances)

    Private ReadOnly U As Usuario
    Private ReadOnly Sitio As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const E As String = "<EMPRESA>Taller</EMPRESA>"

    Public Sub New(Empresa As EmpresaBalances)
        U = Empresa.U
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
    End Sub

    ''' <summary>NSMENU with one item per value, each described by its position unless given as "description=value".</summary>
    Private Function Menu(Funct As String, ParamArray Valores As String()) As String
        Dim Items = String.Concat(Valores.Select(Function(V, I) If(V.Contains("="), "<DESCRIPCION>" & V.Split("="c)(0) & "</DESCRIPCION><VALOR>" & V.Split("="c)(1),
            "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V) & "</VALOR><TIPO>" & If(V = "?", "31", "0") & "</TIPO>"))
        Return U.Pedir("NSMENU", E & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & Items.Replace("<VALOR>?<", "<VALOR>1<") & "</ITEM>")
    End Function

    ''' <summary>The rows of an HTML listing, cells as plain text.</summary>
    Friend Shared Function Filas(Html As String) As List(Of String())
        Return Regex.Matches(Html, "<TR>(.*?)</TR>").Cast(Of Match).Select(Function(F) Regex.Matches(F.Groups(1).Value, "<T[DH][^>]*>(.*?)</T[DH]>").
            Cast(Of Match).Select(Function(C) Regex.Replace(C.Groups(1).Value, "<[^>]*>", "").Trim).ToArray).ToList
    End Function

    Friend Shared Function Fila(Html As String, Primera As String) As String()
        Return Filas(Html).First(Function(F) F.Length > 1 AndAlso (F(0) = Primera OrElse F(1) = Primera))
    End Function

    <Fact> Public Sub SumasYSaldos()
        ' All levels listed, only auxiliary accounts summed.
        Dim Todas = U.Pedir("BALSS", String.Join(vbTab, "Sumas", "Taller", "0", "12", "?", "0", "9999999999", "0", "False", "True"))
        Assert.Equal({"1.682,00", "-1.682,00", "1.121,00", "-1.121,00"}, Fila(Todas, "Totales").Skip(2))
        Assert.Equal({"572", "Bancos e instituciones de crédito c/c vi", "1.121,00", "-240,00", "881,00", ""}, Fila(Todas, "572"))
        ' Menu 42 at level 0 with balances only: the settled customer and supplier drop out.
        Dim Saldos = Menu("42", "", "0", "9999999999", "0", "12", "0", "0", "1", "0", "0", "", "0")
        Assert.Equal({"1000000001", "4770000001", "5720000001", "6000000001", "7000000001"}, Filas(Saldos).Skip(1).Select(Function(F) F(0)).Where(Function(C) C <> ""))
        ' Menu 41: February beside the year up to February.
        Assert.Equal({"40,00", "-40,00", "1.161,00", "-1.161,00", "0"}, Fila(Menu("41", "0", "9999999999", "2", "0", "0"), "Totales").Skip(2))
        ' Menu 82 between dates, from the entries themselves.
        Dim Fechas = Menu("82", "0", "9999999999", "01/03/2025", "31/03/2025", "0", "0", "0", "0", "1")
        Assert.Equal({"", "-200,00", "", "-200,00"}, Fila(Fechas, "4000000001").Skip(2))
        Assert.Equal({"321,00", "-321,00", "321,00", "-321,00"}, Fila(Fechas, "Totales").Skip(2))
    End Sub

    <Fact> Public Sub SaldosParaGraficos()
        Dim Meses = U.Pedir("GETSALDOS", "3,5,7999999999,1,10,01/01/2025,31/12/2025" & E).Split({vbCrLf}, StringSplitOptions.None)
        ' Account, title, 15 debit periods then 15 credit periods (credits negated).
        Dim Banco = Meses.First(Function(L) L.StartsWith("572" & vbTab)).Split(vbTab)
        Assert.Equal({"1000", "0", "121", "0"}, Banco.Skip(3).Take(4))
        Assert.Equal({"0", "40", "0", "200"}, Banco.Skip(18).Take(4))
        Assert.EndsWith("|01", Meses.Last)
        Dim Orden = U.Pedir("GETSALDOSORT", "3,1,7999999999,5,3,01/01/2025,31/12/2025" & E).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"100", "572", "600"}, Orden.Select(Function(L) L.Split(vbTab)(0).Trim))
        ' Without dates the range comes from the company's chart settings; with none set the date is missing.
        Assert.StartsWith("ERROR", U.Pedir("GETSALDOS", "3,5,7999999999,0" & E))
    End Sub

    <Fact> Public Sub BalanceOficial()
        Dim Lineas = U.Pedir("BALANCEAPRM", "PYMES-0-0-0-0-0-0-0-0-0-0" & E).Split({vbCrLf}, StringSplitOptions.None).Select(Function(L) L.Split(vbTab)).ToList
        Dim Importe = Function(Codigo As String) Lineas.First(Function(L) L.Length > 3 AndAlso L(2) = Codigo)(3)
        Assert.Equal("881", Importe("10000"))
        Assert.Equal("881", Importe("20000"))
        Assert.Equal("860", Importe("21000"))
        Assert.Equal("-140", Importe("21170"))
        Assert.Equal("-140", Importe("30000"))
        Assert.Equal("II. Existencias", Lineas.First(Function(L) L.Length > 3 AndAlso L(2) = "12200")(1))
        ' The normal model splits creditors; with detail each account follows its line.
        Assert.Equal("21", U.Pedir("BALANCEAPRM", "NORMAL-0-0-0-0-0-0-0-0-0-0" & E).Split({vbCrLf}, StringSplitOptions.None).First(Function(L) L.Contains(vbTab & "23530" & vbTab)).Split(vbTab)(3))
        Assert.Matches(vbTab & "572 +" & vbTab & "881" & vbTab, U.Pedir("BALANCEAPRM", "ABREVIADO-0-0-0-0-0-0-0-0-0-1" & E))
        Assert.Equal("", U.Pedir("BALANCEAPRM", "OTRO-0-0-0-0-0-0-0-0-0-0" & E))
    End Sub

    <Fact> Public Sub BalanceEspecial()
        ' A .nsb: title, two column headings, line count, then eight tab fields a line.
        Dim Lineas = {"F|Tesoreria||57|F|Capital||10", "F|Clientes||43|F|Hacienda||47", "G|Total activo|||G|Total pasivo||", "D|Perdidas|||D|Beneficio||", "F|Caja menos caja||57, -57|F|||"}
        Dim Cabecera = Text.Encoding.ASCII.GetBytes("Balance de prueba".PadRight(26) & "ACTIVO".PadRight(20) & "PASIVO".PadRight(20))
        Dim Cuerpo = Text.Encoding.ASCII.GetBytes(String.Join(vbCr, Lineas).Replace("|", vbTab))
        Directory.CreateDirectory(Path.Combine(Sitio, "Uploads"))
        File.WriteAllBytes(Path.Combine(Sitio, "Uploads", "Prueba.nsb"), Cabecera.Concat(BitConverter.GetBytes(CShort(5))).Concat(Cuerpo).ToArray)
        Assert.Equal("ERROR Debe seleccionar una archivo de balance", Menu("44", "Prueba.txt"))
        Assert.Equal("ERROR Debe seleccionar un balance", Menu("44", ""))
        Assert.Equal("OK", Menu("44", "Prueba.nsb"))
        Assert.Equal("Prueba", XElement.Parse(U.Pedir("LISTABALANCES", E)).Element("C1").Value)
        Dim Anual = Menu("43", "Prueba", "0", "12", "0", "", "0")
        Assert.Equal({"Tesoreria", "", "881,00", "Capital", "", "1.000,00"}, Fila(Anual, "Tesoreria"))
        ' The last line, "57, -57", subtracts after a comma and a space, so it adds nothing here.
        Assert.Equal({"Total activo", "", "881,00", "Total pasivo", "", "1.021,00"}, Fila(Anual, "Total activo"))
        Assert.Equal({"Perdidas", "", "140,00", "Beneficio", "", ""}, Fila(Anual, "Perdidas"))
        ' Between dates (431): January and February only.
        Dim Fechas = Menu("431", "Prueba", "01/01/2025", "28/02/2025", "0", "", "0")
        Assert.Equal({"Clientes", "", "121,00", "Hacienda", "", "21,00"}, Fila(Fechas, "Clientes"))
    End Sub

    <Fact> Public Sub Comparativo()
        ' Level 0, months 0 to 4, only accounts with a balance.
        Dim Filas = Menu("BalanceComparativo2", "", "0", "9999999999", "0", "4", "0", "0", "1", "0", "0", "", "0", "0").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("5720000001" & vbTab & "Cuenta sin Titulo" & vbTab & "0" & vbTab & "1000" & vbTab & "-40" & vbTab & "121" & vbTab & "-200", Filas(2))
        Assert.Equal("*Total" & vbTab & vbTab & "0" & vbTab & "-121" & vbTab & "0" & vbTab & "321" & vbTab & "-200", Filas.Last)
    End Sub

    <Fact> Public Sub RegistroMercantil()
        Directory.CreateDirectory(Path.Combine(Sitio, "Downloads"))
        Assert.Equal("Downloads/Taller.zip", Menu("112", "", "", "", "", "0", "3", "?"))
        Dim Hojas As New Dictionary(Of String, IWorkbook)
        Using Zip = ZipFile.OpenRead(Path.Combine(Sitio, "Downloads", "Taller.zip"))
            For Each Entrada In Zip.Entries
                Using S = Entrada.Open(), M As New MemoryStream
                    S.CopyTo(M)
                    M.Position = 0
                    Hojas(Entrada.Name) = WorkbookFactory.Create(M)
                End Using
            Next
        End Using
        Assert.Equal({"Balance.xls", "BalanceSS.xls", "Diario.xls", "PYG.xls"}, Hojas.Keys.OrderBy(Function(K) K))
        Dim Celda = Function(Libro As String, Hoja As String, Texto As String, Col As Integer) Hojas(Libro).GetSheet(Hoja).Cast(Of IRow).
            First(Function(R) R.Cells.Any(Function(C) C.ToString.Trim = Texto)).GetCell(Col).NumericCellValue
        Assert.Equal(1682, Celda("Diario.xls", "Diario", "Total Diario", 5))
        Assert.Equal(881, Celda("Balance.xls", "Bal-4", "TOTAL ACTIVO (A+B)", 2))
        Assert.Equal(-881, Celda("Balance.xls", "Bal-4", "TOTAL PATRIMONIO NETO Y PASIVO (A+B+C)", 2))
        Assert.Equal(140, Celda("PYG.xls", "PYG-1", "A) RESULTADO ANTES DE IMPUESTOS", 2))
        Assert.Equal(140, Celda("PYG.xls", "PYG-2", "B) RESULTADO DEL EJERCICIO", 2))
        Assert.Equal(1121, Celda("BalanceSS.xls", "BalSS-1", "572", 2))
    End Sub

    <Fact> Public Sub Graficos()
        Dim Serie = Function(Nombre As String, Desde As String, Hasta As String, Cuentas As String, Alreves As String) """" & Nombre & """:{""Items"":[" &
            String.Join(",", {Nombre, Desde, Hasta, Cuentas, "0", "0", Alreves, "Blue", "Red"}.Select(Function(V) "{""Value"":""" & V & """}")) & "]}"
        Dim Json = "{""Titulo"":""Ventas y compras"",""Periodo"":1,""Acumulado"":""0"",""Tipo"":0,""Series"":{" &
            Serie("Ventas", "7", "7999999999", "", "1") & "," & Serie("Compras", "", "", "6000000001", "0") & "}}"
        Assert.Equal(Json, U.Pedir("GRAFICOS", "WRITE|Trimestral|" & Json & E))
        Assert.Equal("EDIT" & vbTab & "Trimestral" & vbTab & "/images/borrar.png" & vbCrLf, U.Pedir("GRAFICOS", "LIST" & E))
        ' Quarters: sales in the first, purchases of February and March in the first.
        Dim Barras = Regex.Matches(U.Pedir("GRAFICOS", "DATA" & E).Split({"""JSON"""}, StringSplitOptions.None)(0), """Series"":""(\w+)"",""Value"":(-?\d+)")
        Assert.Equal({"Ventas 100", "Compras 240", "Ventas 0", "Compras 0"}, Barras.Cast(Of Match).Take(4).Select(Function(B) B.Groups(1).Value & " " & B.Groups(2).Value))
        Assert.Contains("6000000001" & vbTab & "Cuenta sin Titulo", U.Pedir("GRAFICOS", "BALANCE|Trimestral" & E))
        Assert.Equal("OK", U.Pedir("GRAFICOS", "BORRAR|Trimestral" & E))
        Assert.Equal("", U.Pedir("GRAFICOS", "LIST" & E))
    End Sub

    <Fact> Public Sub InformesDePago()
        ' Supplier 400: one invoice of 5 March paid on 20 April.
        Dim Normal = U.Pedir("LINFORMESV", "CALCULO_PMP_NORMAL|400|30|0|0|0" & E)
        Assert.StartsWith(vbCrLf & "Período Medio de Pagos a Proveedores" & vbTab & "46" & vbTab, Normal)
        Assert.Contains("Total importe facturas" & vbTab & "200" & vbTab, Normal)
        ' Average supplier balance (200 in March, over 13 periods) against purchases of 240, in days.
        Assert.Equal("2025" & vbTab & "23,4" & vbCrLf & vbTab & vbCrLf, U.Pedir("LINFORMESV", "CALCULO_PMP_ABREVIADO|400|600|0|0|1" & E))
        Assert.Equal("2025" & vbTab & "23,4" & vbCrLf & vbTab & vbCrLf, Menu("LInformesPagoAProveedoresInforme", "400", "600", "", "", "1"))
        ' Without months the base is the mean of the ten-digit accounts "600???????" (240) against 700 (-100).
        Assert.Equal("2025" & vbTab & "876" & vbCrLf & vbTab & vbCrLf, Menu("LInformesPagoAProveedoresInforme", "600", "700", "", "", "0"))
        Dim Trimestres = U.Pedir("LINFORMESV", "CALCULO_PMP_ADMINISTRACIONES|400|30|0|1|0|TODOS|0|0|0" & E)
        Assert.Contains("_2º Trimestre" & vbCrLf & "*_Pagos realizados en el trimestre", Trimestres)
        Assert.Equal("", U.Pedir("LINFORMESV", "OTRO|400" & E))
    End Sub

    <Fact> Public Sub MorososYSinActividad()
        Dim Morosos = Menu("83", "57*", "31/12/25")
        Assert.Equal({"5720000001", "Cuenta sin Titulo", "881,00", "20/04/25"}, Fila(Morosos, "5720000001"))
        Assert.Equal("", Fila(Menu("83", "57*", "01/04/25"), "Total")(2))
        Assert.Equal({"5720000001", "Cuenta sin Titulo", "", "", "01/01/2025", "10/03/2025", "1.121,00"}, Fila(Menu("84", "57*", "31/12/25"), "5720000001"))
        Assert.Single(Filas(Menu("84", "57*", "01/03/25")).Where(Function(F) F.Length > 1))
    End Sub

    <Fact> Public Sub LibrosExcelPorHttp()
        Dim Subidas = Path.GetFullPath(Path.Combine(Sitio, "../../../../../001_AlriRia/site/Uploads/Excel"))
        Directory.CreateDirectory(Subidas)
        Libro(Path.Combine(Subidas, "libro.xls"), "Bancos", "CN(5720000001,1,0,0,12)", "Ventas T1", "CN(700,1,2,1,3)", "Suma", "B1+B2", "Ventas enero", "CN(700,1,2,1)", "Hoy", "NOW()", "Escala", "(CN(700,1,2,1,3)+5)*100+1")
        Libro(Path.Combine(Subidas, "ratios.xlsx"), "Ventas", "CN(700,1,2,0,12)", "Compras", "CN(600,1,0,0,12)")
        Try
            Using Site As New Site("001_AlriRia/site"), Web As New WebClient()
                ' Excel books are filled only for a request that names its browser.
                Dim Pedir = Function(Cmd As String, Contenido As String)
                                Web.Headers("User-Agent") = "Prueba"
                                Return XElement.Parse(Text.Encoding.UTF8.GetString(Web.UploadValues(Site.Url & "Servicio.asmx/CNXML", New Specialized.NameValueCollection From {{"XMLStr", U.Peticion(Cmd, Contenido)}}))).Value
                            End Function
                Dim PedirMenu = Function(Funct As String, Valores As String) Pedir("NSMENU", E & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & Valores & "</ITEM>")
                Assert.Equal("OK", PedirMenu("382", "<DESCRIPCION>a</DESCRIPCION><VALOR></VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>libro.xls</VALOR>"))
                Assert.Equal("OK", PedirMenu("382", "<DESCRIPCION>a</DESCRIPCION><VALOR></VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>ratios.xlsx</VALOR>"))
                Assert.Equal({"libro.xls", "ratios.xlsx"}, XElement.Parse(Pedir("ARCHIVOSEXCEL", E)).Descendants("Name").Select(Function(N) N.Value).OrderBy(Function(N) N))
                ' The filled copy: CN values from the chart (one month alone too), the book's own
                ' formulas computed again, today's date as a date.
                Dim Copia = Pedir("EXCEL", "libro.xls" & E).Replace("\", "/")
                Using F = File.OpenRead(Copia)
                    Dim Hoja = WorkbookFactory.Create(F).GetSheetAt(0)
                    Assert.Equal({881.0, 100.0, 981.0, 100.0, Date.Today.ToOADate(), 10501.0}, {0, 1, 2, 3, 4, 5}.Select(Function(R) Hoja.GetRow(R).GetCell(1).NumericCellValue))
                End Using
                Assert.EndsWith(".xls", PedirMenu("386", "<DESCRIPCION>a</DESCRIPCION><VALOR></VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>libro.xls</VALOR>"))
                Assert.Contains("temp", Pedir("EXCEL", "ratios.xlsx" & E))
                ' A ratio: two concepts read from the filled book, one from the chart.
                Dim Ratio = "{""Items"":[{""Value"":""Margen""},{""Value"":""ratios.xlsx""},{""Value"":""A = (Hoja1:Ventas)\nB = (Hoja1:Compras)\nC = (572)\nRATIO = A / B""},{""Value"":""0""},{""Value"":""1""}]}"
                Assert.Equal("EDIT" & vbTab & "Margen" & vbTab & "/images/borrar.png" & vbLf, Pedir("RATIOS", "WRITE|Margen|" & Ratio & E))
                Assert.Equal("Margen" & vbTab & "0,42" & vbTab & "0" & vbTab & "1" & vbTab & "A / B" & vbTab & "100 / 240" & vbLf,
                    PedirMenu("RatiosShow", "<DESCRIPCION>Desde</DESCRIPCION><VALOR>0</VALOR><DESCRIPCION>Hasta</DESCRIPCION><VALOR>12</VALOR><DESCRIPCION>x</DESCRIPCION><VALOR></VALOR><DESCRIPCION>Margen</DESCRIPCION><VALOR>1</VALOR>"))
                Assert.Equal("", Pedir("RATIOS", "BORRAR|Margen" & E))
                Assert.Equal("ERROR Debe marcar la casilla 'Eliminar Documento'", PedirMenu("384", "<DESCRIPCION>a</DESCRIPCION><VALOR></VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>libro.xls</VALOR><DESCRIPCION>c</DESCRIPCION><VALOR>0</VALOR>"))
                Assert.Equal("OK", PedirMenu("384", "<DESCRIPCION>a</DESCRIPCION><VALOR></VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>libro.xls</VALOR><DESCRIPCION>c</DESCRIPCION><VALOR>1</VALOR>"))
                Assert.Equal("ratios.xlsx", XElement.Parse(Pedir("ARCHIVOSEXCEL", E)).Descendants("Name").Single.Value)
            End Using
        Finally
            File.Delete(Path.Combine(Subidas, "libro.xls"))
            File.Delete(Path.Combine(Subidas, "ratios.xlsx"))
        End Try
    End Sub

    ''' <summary>A book with one sheet, Hoja1: per pair a text in column C (B for .xls) and a formula beside it.</summary>
    Private Shared Sub Libro(Ruta As String, ParamArray Pares As String())
        Dim Libro As IWorkbook = If(Ruta.EndsWith("x"), CType(New NPOI.XSSF.UserModel.XSSFWorkbook(), IWorkbook), New NPOI.HSSF.UserModel.HSSFWorkbook())
        Dim Hoja = Libro.CreateSheet("Hoja1")
        Dim Col = If(Ruta.EndsWith("x"), 2, 0)
        For I = 0 To Pares.Length - 1 Step 2
            Dim R = Hoja.CreateRow(I \ 2)
            R.CreateCell(Col).SetCellValue(Pares(I))
            R.CreateCell(Col + 1).SetCellFormula(Pares(I + 1))
        Next
        Using F = File.Create(Ruta)
            Libro.Write(F)
        End Using
    End Sub

    <Fact> Public Sub PlantillasDelRegistroMercantil()
        ' The shared books folder of the site: only Excel books are listed.
        Directory.CreateDirectory(Path.Combine(Sitio, "VBA"))
        File.WriteAllText(Path.Combine(Sitio, "VBA", "nota.txt"), "")
        File.WriteAllText(Path.Combine(Sitio, "VBA", "Modelo.xlsx"), "")
        Assert.Equal("Modelo.xlsx", U.Pedir("REGISTROMERCANTILPLANTILLAS", ""))
    End Sub

    <Fact> Public Sub FavoritosDeExcel()
        Assert.Equal("ERROR: Debe elegir una hoja de cálculo", Menu("385", "", ""))
        Menu("385", "", "libro.xls")
        Assert.Contains("<ARCHIVO>libro.xls</ARCHIVO>", File.ReadAllText(Path.Combine(Path.GetDirectoryName(U.Datos), "Config", "FavoritosE.xml")))
    End Sub
End Class

' Balance jobs on a company of their own: profit and loss regularization (menu 16), the comparison with
' the global register (InformecomparativoOK).
<Collection("Servicio")>
Public Class RegularizacionTests
    <Fact> Public Sub InformeComparativoConElRegistroGlobal()
        ' The global register reads the companies of the folder named DATOS.
        Dim U As New Usuario()
        U.Pedir("FIJARCARPETA", "00001" & vbTab & "DATOS")
        U.CrearEmpresa("Taller")
        For Each Cta In {"4300000001", "4300000002"}
            U.Pedir("CREARCTA", "<EMPRESA>Taller</EMPRESA><CUENTA>" & Cta & "</CUENTA><TITULO>CLIENTE</TITULO>")
        Next
        Dim Datos = String.Concat({"CUENTA=4300000001", "NOMBRE=ZETA SL", "N.I.F.=B12345674", "DOMICILIO=Calle Mayor 1", "CODIGO_POSTAL=28001", "POBLACION=Madrid",
            "PROVINCIA=Madrid", "RESERVADO_8=", "IMPORTE.347=0", "TELEFONO=911", "RESERVADO_11=", "RESERVADO_12=", "RESERVADO_13=", "RESERVADO_14=",
            "PAIS=ES", "DATOS_FISCALES=", "CUENTA_BANCARIA=", "RESERVADO_18=", "RESERVADO_19="}.Select(Function(C) "<DESCRIPCION>" & C.Split("="c)(0) & "</DESCRIPCION><VALOR>" & C.Split("="c)(1) & "</VALOR>"))
        Assert.Equal("OK", U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>107</FUNCT><ITEM>" & Datos & "</ITEM>"))
        Assert.StartsWith("OK", U.Pedir("CREARDATOSGLOBALES", "x"))
        U.Pedir("CORREGIRNIFPLAN", "x<EMPRESA>Taller</EMPRESA>")
        ' Each account whose NIF the register holds: account, title, registered name, NIF and its check.
        Assert.Matches("^4300000001\tCLIENTE\tZETA SL *\tB12345674 *\tCorrecto\tNO IDENTIFICADO\r\n$", U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>InformecomparativoOK</FUNCT>"))
    End Sub

    <Fact> Public Sub PerdidasYGananciasSaldaLosGrupos6y7()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        EmpresaBalances.Asiento(U, "Taller", "15/01/25", "4300000001:121", "7000000001:100", "4770000001:21")
        EmpresaBalances.Asiento(U, "Taller", "20/02/25", "6000000001:40", "5720000001:40")
        Dim Items = String.Concat({"31/12/25", "(AUTO)", "Regularizacion", "6*", "7*", "1290000001"}.Select(Function(V) "<DESCRIPCION>d</DESCRIPCION><VALOR>" & V & "</VALOR>"))
        Assert.Equal("OK Proceso Finalizado", U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>16</FUNCT><ITEM>" & Items & "</ITEM>"))
        ' The year's balances with the regularization period: 6 and 7 closed into 129.
        Dim Saldos = U.Pedir("BALSS", String.Join(vbTab, "Sumas", "Taller", "0", "14", "0", "0", "9999999999", "0", "False", "False"))
        Assert.Equal({"1290000001", "Cuenta sin Titulo", "40,00", "-100,00", "", "-60,00"}, BalancesTests.Fila(Saldos, "1290000001"))
        Assert.Equal({"40,00", "-40,00", "", ""}, BalancesTests.Fila(Saldos, "6000000001").Skip(2))
    End Sub
End Class
