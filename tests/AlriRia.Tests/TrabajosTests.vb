Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports Web.Tests
Imports Xunit

' The first jobs of the web service, each on a fresh user and data folder. The
' requests share files of the program (FreeFile numbers, settings), so they run one at a time.
<Collection("Servicio")>
Public Class TrabajosTests
    Private ReadOnly U As New Usuario()

    Private Function Asiento(Fecha As String, Debe As String, Haber As String, Optional Empresa As String = "Taller") As String
        Return U.Pedir("GRABARASIENTO", "<EMPRESA>" & Empresa & "</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" &
                       "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""Venta"" TIPO=""D"" IMPORTE=""" & Debe & """/>" &
                       "<APUNTE CUENTA=""7000000001"" DESCRIPCION=""Venta"" TIPO=""H"" IMPORTE=""" & Haber & """/></ASIENTO>")
    End Function

    Private Function Diario(Fecha As String, Asto As String) As String
        Return U.Pedir("LEERDIARIO", "<EMPRESA>Taller</EMPRESA><ASIENTO>" & Asto & "</ASIENTO><FECHA>" & Fecha & "</FECHA><SALIDA>1</SALIDA>")
    End Function

    <Fact> Public Sub CrearEmpresaPorHttp()
        Using Site As New Site("001_AlriRia/site"), Web As New WebClient()
            Dim Form As New Specialized.NameValueCollection From {{"XMLStr", U.Peticion("CREAREMPRESA", "Taller<EMPRESA></EMPRESA><VALOR>A=25/P=01/I=0/Z=00</VALOR>")}}
            Dim Respuesta As String = Text.Encoding.UTF8.GetString(Web.UploadValues(Site.Url & "Servicio.asmx/CNXML", Form))
            Assert.Equal("Taller", XElement.Parse(Respuesta).Value)
        End Using
        Assert.True(File.Exists(Path.Combine(U.Datos, "Taller.nst")))
        Assert.True(File.Exists(Path.Combine(U.Datos, "PLANC01.NSD")))
    End Sub

    <Fact> Public Sub MenuCreaEmpresa()
        Dim Items As String = "<ITEM><DESCRIPCION>Nombre</DESCRIPCION><VALOR>Taller 26</VALOR><TIPO>0</TIPO>" &
            "<DESCRIPCION>Mes</DESCRIPCION><VALOR>1</VALOR><DESCRIPCION>Año</DESCRIPCION><VALOR>26</VALOR>" &
            "<DESCRIPCION>IVA</DESCRIPCION><VALOR>0</VALOR><DESCRIPCION>Plan</DESCRIPCION><VALOR>1</VALOR></ITEM>"
        Assert.Equal("Taller 26", U.Pedir("NSMENU", "<EMPRESA></EMPRESA><FUNCT>10001</FUNCT>" & Items))
        Assert.Equal("26", U.Pedir("GETTOTAL", "AÑO<EMPRESA>Taller 26</EMPRESA>"))
    End Sub

    <Fact> Public Sub LeerEmpresas()
        U.CrearEmpresa("Taller")
        U.CrearEmpresa("Tienda")
        Dim Nombres = XElement.Parse(U.Pedir("LEEREMPRESAS", "")).Elements("EMPRESA").Select(Function(E) E.Element("Name").Value)
        Assert.Equal({"", "Taller", "Tienda"}, Nombres.OrderBy(Function(N) N))
    End Sub

    <Fact> Public Sub EmpresaExiste()
        U.CrearEmpresa("Taller")
        Assert.Equal("", U.Pedir("EMPRESAEXISTS", "Taller"))
        Assert.Equal("NO", U.Pedir("EMPRESAEXISTS", "Tienda"))
    End Sub

    <Fact> Public Sub CrearCuenta()
        U.CrearEmpresa("Taller")
        Dim Plan As String = "<EMPRESA>Taller</EMPRESA><CUENTA>4300000001</CUENTA>"
        Assert.Equal("", U.Pedir("LEERPLAN", Plan))
        Assert.Equal("4300000001", U.Pedir("CREARCTA", Plan & "<TITULO>CLIENTE UNO</TITULO>"))
        Assert.StartsWith("<?xml", U.Pedir("LEERPLAN", Plan))
    End Sub

    <Fact> Public Sub GrabarAsientoNumeraCadaAsiento()
        U.CrearEmpresa("Taller")
        Assert.Equal("OK " & vbTab & "15/03/25" & vbTab & "000001", Asiento("15/03/25", "100", "100"))
        Assert.Equal("OK " & vbTab & "16/03/25" & vbTab & "000002", Asiento("16/03", "50", "50"))
    End Sub

    <Fact> Public Sub LeerAsiento()
        U.CrearEmpresa("Taller")
        U.Pedir("CREARCTA", "<EMPRESA>Taller</EMPRESA><CUENTA>5720000001</CUENTA><TITULO>BANCO</TITULO>")
        Asiento("15/03/25", "100", "100")
        Dim Apuntes = XElement.Parse(U.Pedir("LEERASIENTO", "<EMPRESA>Taller</EMPRESA><ASIENTO>000001</ASIENTO><FECHA>15/03/25</FECHA>")).Descendants("APUNTE").ToList()
        Assert.Equal({"5720000001", "7000000001"}, Apuntes.Select(Function(A) A.Attribute("CUENTA").Value))
        Assert.Equal({"100", "-100"}, Apuntes.Select(Function(A) A.Attribute("IMPORTE").Value))
        Assert.Equal("BANCO", Apuntes(0).Attribute("TITULO").Value)
    End Sub

    <Fact> Public Sub LeerDiario()
        U.CrearEmpresa("Taller")
        Asiento("15/03/25", "100", "100")
        Dim Filas = XElement.Parse(Diario("15/03/25", "000001")).Descendants("Row").ToList()
        Assert.Equal({"5720000001", "7000000001", ""}, Filas.Select(Function(F) F.Attribute("C1").Value))
        Assert.Equal({"100,00", "", "100,00"}, Filas.Select(Function(F) F.Attribute("C7").Value))
        Assert.Equal({"", "-100,00", "-100,00"}, Filas.Select(Function(F) F.Attribute("C8").Value))
    End Sub

    <Fact> Public Sub ElSaldoDeLaCuentaYDeSuGrupoSeMueve()
        U.CrearEmpresa("Taller")
        Asiento("15/03/25", "100", "100")
        Asiento("02/04/25", "20", "20")
        For Each Cta In {"5720000001", "572"}
            Dim Meses = XElement.Parse(U.Pedir("LEERPLAN", "<EMPRESA>Taller</EMPRESA><CUENTA>" & Cta & "</CUENTA>")).Elements("Mes").ToList()
            Assert.Equal("100,00", Meses(3).Element("Debe").Value)
            Assert.Equal("120,00", Meses(4).Element("Acumulado").Value)
        Next
    End Sub

    <Fact> Public Sub EmpresaDesconocida()
        Assert.Equal("NO", U.Pedir("EMPRESAEXISTS", "Nadie"))
        Assert.Equal("ERROR:La empresa no existe", U.Pedir("CREARCTA", "<EMPRESA>Nadie</EMPRESA><CUENTA>5720000001</CUENTA>"))
        Assert.Equal("ERROR:  La empresa no existe", Asiento("15/03/25", "100", "100", "Nadie"))
        Assert.False(File.Exists(Path.Combine(U.Datos, "Nadie.nst")))
    End Sub

    <Fact> Public Sub FechaFueraDelEjercicioNoSeGraba()
        U.CrearEmpresa("Taller")
        Assert.Equal("ERROR:  ERROR: Fecha de asiento no corresponde con el año actual de la contabilidad", Asiento("15/03/24", "100", "100"))
        Assert.Equal("ERROR Fecha no válida: 31/02/25", Asiento("31/02/25", "100", "100"))
        Assert.EndsWith("000001", Asiento("15/03/25", "100", "100"))
    End Sub

    <Fact> Public Sub AsientoDescuadradoSeGrabaYElDiarioMuestraLaDiferencia()
        ' GRABARASIENTO does not refuse it: the journal shows both totals.
        U.CrearEmpresa("Taller")
        Assert.EndsWith("000001", Asiento("15/03/25", "100", "90"))
        Dim Total = XElement.Parse(Diario("15/03/25", "000001")).Descendants("Row").Last()
        Assert.Equal({"100,00", "-90,00"}, {Total.Attribute("C7").Value, Total.Attribute("C8").Value})
    End Sub
End Class
