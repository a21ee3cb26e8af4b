Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' The chart of accounts: each test on a fresh user whose company "Taller" has two
' customers with supplementary data and two posted invoices.
<Collection("Servicio")>
Public Class PlanTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Taller</EMPRESA>"

    Public Sub New()
        U.CrearEmpresa("Taller")
        For Each C In {"4300000001 CLIENTE UNO", "4300000002 CLIENTE DOS", "7000000001 VENTAS"}
            U.Pedir("CREARCTA", E & "<CUENTA>" & C.Substring(0, 10) & "</CUENTA><TITULO>" & C.Substring(11) & "</TITULO>")
        Next
        Asiento("15/03/25", "4300000001", "100")
        Asiento("10/04/25", "4300000002", "250,50")
        Pedir("UPDATE", "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000001" & vbTab & "2=CLIENTE UNO SL" & vbTab & "3=12345678Z" & vbTab & "4=CALLE MAYOR 1</CAMPOS>")
        Pedir("UPDATE", "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000002" & vbTab & "2=CLIENTE DOS SA" & vbTab & "3=B12345674</CAMPOS>")
    End Sub

    Private Sub Asiento(Fecha As String, Cuenta As String, Importe As String)
        U.Pedir("GRABARASIENTO", E & "<ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" &
                "<APUNTE CUENTA=""" & Cuenta & """ DESCRIPCION=""Fra " & Importe & """ TIPO=""D"" IMPORTE=""" & Importe & """/>" &
                "<APUNTE CUENTA=""7000000001"" DESCRIPCION=""Fra"" TIPO=""H"" IMPORTE=""" & Importe & """/></ASIENTO>")
    End Sub

    ''' <summary>A request whose company follows its first text, as most commands read it.</summary>
    Private Function Pedir(Comando As String, Texto As String) As String
        Return U.Pedir(Comando, If(Texto.StartsWith("<"), E & Texto, Texto & E))
    End Function

    ''' <summary>An NSMENU request: items are "description=value" or "description=value=type".</summary>
    Private Function Menu(Funct As String, ParamArray Items As String()) As String
        Dim X As String = ""
        For Each I In Items
            Dim P = I.Split("="c)
            X &= "<DESCRIPCION>" & P(0) & "</DESCRIPCION><VALOR>" & P(1) & "</VALOR><TIPO>" & If(P.Length > 2, P(2), "0") & "</TIPO>"
        Next
        Return U.Pedir("NSMENU", E & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & X & "</ITEM>")
    End Function

    Private Function Cuentas(Patron As String) As String()
        Return Pedir("GETCOINCIDENTES", Patron).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact> Public Sub SaldosDeLaCuentaYDeSusMayores()
        Dim Mes = Function(Cta As String, N As Integer) XElement.Parse(Pedir("LEERPLAN", "<CUENTA>" & Cta & "</CUENTA>")).Elements("Mes")(N)
        Assert.Equal("250,50", Mes("43", 4).Element("Debe").Value)
        Assert.Equal("350,50", Mes("430", 12).Element("Acumulado").Value)
        Assert.Equal("-350,50", Mes("7", 4).Element("Acumulado").Value)
        Dim Cuenta = Function(Cta As String, Dhs As String, Desde As String, Hasta As String) Pedir("LEERCUENTA", "<CUENTA>" & Cta & "</CUENTA><DHS>" & Dhs & "</DHS><DESDE>" & Desde & "</DESDE><HASTA>" & Hasta & "</HASTA>")
        Assert.Equal("250,5", Cuenta("430", "D", "4", "4"))
        Assert.Equal("100", Cuenta("4300000001", "S", "1", "12"))
        Assert.Equal("350,5", Cuenta("43000000*", "D", "1", "12"))
        Assert.Equal("ERROR: Tipo no correcto (DHS)", Cuenta("430", "X", "1", "12"))
        Assert.Equal("ERROR: La cuenta no existe", Cuenta("4399999999", "S", "1", "12"))
        Assert.Equal("", Pedir("LEERPLAN", "<CUENTA>4399999999</CUENTA>"))
    End Sub

    <Fact> Public Sub SaldosPorMesEnTextoYHtml()
        Dim Lineas = Pedir("LEERPLAN1", "4300000001|").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(15, Lineas.Length)
        Assert.Equal("4300000001¬3¬Taller¬PLANC¬CLIENTE UNO¬0¬" & vbTab & "Marzo" & vbTab & "100,00" & vbTab & "0,00" & vbTab & "100,00" & vbTab & "100,00", Lineas(3))
        Assert.Equal("ERROR La Cuenta 4399 No existe", Pedir("LEERPLAN1", "4399|"))
        Dim Html As String = Pedir("LEERPLAN2", "4300000002|")
        Assert.Contains("<title>4300000002 CLIENTE DOS", Html)
        Assert.Contains("Abril</A></TD><TD ALIGN=RIGHT>250,50", Html)
        ' LEERPLAN4 heads its lines with the account's settings: level, year and the flags.
        Dim Plan4 = Pedir("LEERPLAN4", "430|").Split({vbCrLf}, StringSplitOptions.None)
        Assert.StartsWith("430       |Clientes|3|25|", Plan4(0))
        Assert.Equal("Abril" & vbTab & "250,50" & vbTab & "0,00" & vbTab & "250,50" & vbTab & "350,50", Plan4(4))
    End Sub

    <Fact> Public Sub BuscarCuentasPorCodigoYTitulo()
        ' Group accounts of the bundled chart carry their level, so searches list accounts only.
        Dim Buscar = Function(Q As String) XElement.Parse(Pedir("BUSCARCUENTAS", "<CUENTAS>" & Q & "</CUENTAS>")).Elements("Cuentas").Select(Function(C) C.Value.Trim).ToArray()
        Assert.Equal({"4300000001 CLIENTE UNO", "4300000002 CLIENTE DOS"}, Buscar("43").Select(Function(C) C.Replace("  ", "")).ToArray())
        Assert.Equal(2, Buscar("cliente").Length)
        Assert.Equal({""}, Buscar("zzz"))
        Assert.Equal({"4300000001 CLIENTE UNO", "4300000002 CLIENTE DOS"}, Cuentas("430"))
        Assert.Equal({"*4300000003"}, Cuentas("4300*"))
        Assert.Equal({"*4310000000"}, Cuentas("431?"))
        Assert.Equal("CLIENTE UNO" & vbTab & vbTab & vbTab & " " & vbTab & Space(15) & vbTab & "100" & vbTab & "0" & vbTab & "x", Pedir("GETTITULOCUENTA", "4300000001"))
        Assert.Equal("ERROR Cuenta inexistente (4399999999)", Pedir("GETTITULOCUENTA", "4399999999"))
    End Sub

    <Fact> Public Sub VerElPlan()
        Dim Filas = XElement.Parse(Pedir("VISU", "PLANC")).Descendants("Row").Select(Function(R) R.Attribute("C0").Value).ToList()
        Assert.Contains("*4", Filas)
        Assert.Contains("430", Filas)
        Assert.Contains("4300000002", Filas)
        Assert.Equal("4300000001" & vbTab & "CLIENTE UNO" & Space(29) & vbCr & "4300000002" & vbTab & "CLIENTE DOS" & Space(29) & vbCr, Menu(40, "Desde=43", "Hasta=", "Ordenar=0"))
        Assert.StartsWith("4300000002" & vbTab & "CLIENTE DOS", Menu("LEVisuPlan", "Desde=4", "Hasta=", "Ordenar=1"))
        Assert.Equal("43" & vbTab & "CLIENTES" & vbCrLf, Menu(1111, "Desde=43", "Hasta=43", "Nivel=2"))
        Assert.Equal("430" & vbTab & "Clientes" & vbCrLf & "4300" & vbTab & "Mayor sin Titulo" & vbCrLf & "43000" & vbTab & "Mayor sin Titulo" & vbCrLf &
                     "4300000001" & vbTab & "CLIENTE UNO" & vbCrLf & "4300000002" & vbTab & "CLIENTE DOS" & vbCrLf, Menu(1111, "Desde=430", "Hasta=4300000009", "Nivel=6"))
    End Sub

    <Fact> Public Sub DatosSupletoriosYNif()
        Dim Campos = XElement.Parse(Pedir("LEERDATOS", "<CUENTA>4300000001</CUENTA><TIPO>1</TIPO>")).Elements("Field").ToDictionary(Function(F) F.Element("Campo").Value, Function(F) F.Element("Valor").Value)
        Assert.Equal("12345678Z", Campos("N.I.F."))
        Assert.Equal("CALLE MAYOR 1", Campos("DOMICILIO"))
        Dim Items = XElement.Parse(Pedir("LEERDATOS", "<CUENTA>4300000002</CUENTA>")).Descendants("ITEM").ToList()
        Assert.Equal({"CUENTA", "4300000002"}, {Items(0).Element("DESCRIPCION").Value, Items(0).Element("VALOR").Value})
        Assert.Equal(19, Items.Count)
        Assert.Contains("<TD>N.I.F.</TD><TD>B12345674</TD>", Pedir("LEERDATOS2", "4300000002"))
        Assert.Equal("", Pedir("LEERDATOS2", "7000000001"))
        Assert.Equal({"4300000001", "4300000002"}, XElement.Parse(Pedir("LEERDATOSCOMPLETO", "<CUENTA>430</CUENTA>")).Elements("REGISTRO").Select(Function(R) R.Element("CUENTA").Value))
        ' The NIF lives in the data table until CORREGIRNIFPLAN copies it to the plan.
        Assert.Equal("", Pedir("LEENIF", "4300000001"))
        ' Data of an account the plan lacks files that account with its NIF.
        Pedir("UPDATE", "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000009" & vbTab & "3=X1234567L</CAMPOS>")
        Assert.Equal("Proceso Finalizado", Pedir("CORREGIRNIFPLAN", "x"))
        Assert.Equal("12345678Z", Pedir("LEENIF", "4300000001"))
        Assert.Equal("X1234567L", Pedir("LEENIF", "4300000009"))
        Dim Simple = Pedir("LEERDATOSSIMPLE", "4300000002").Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("N.I.F.</>55</>15</>B12345674", Simple(2))
        Assert.Equal("CUENTA</>10</>10</>7000000001", Pedir("LEERDATOSSIMPLE", "7000000001").Split({vbCrLf}, StringSplitOptions.None)(0))
    End Sub

    <Fact> Public Sub DatosGlobalesPorNif()
        ' Menu 107 with the global data grid files them by NIF; the account's data then show them.
        Dim Nombres = ("NIF|NOMBRE|APELLIDOS/RAZON SOCIAL|TIPO VIA|DOMICILIO|NUMERO|TIPO IDENTIFICACION|AÑO ALTA|RAZON SOCIAL|CODIGO POSTAL|" &
            "POBLACION|PROVINCIA|RESERVADO 8|RESERVADO 9|TELEFONO|FAX|SIN USO 20|RESERVADO 12|CUENTA BANCARIA|RESERVADO 18|RESERVADO 13|" &
            "RESERVADO 14|PAIS|DATOS FISCALES|RESERVADO 19|CRITERIO CAJA|ENTIDAD|SIN USO 60|SIN USO 61").Split("|"c)
        Dim Valor = Function(N As String) If(N = "NIF", "12345678Z", If(N = "POBLACION", "TOLEDO", ""))
        Assert.Equal("OK", U.Pedir("NSMENU", E & "<HIDDEN>4300000001</HIDDEN><FUNCT>107</FUNCT>" &
                                    "<ITEM>" & String.Concat(Nombres.Select(Function(N) "<DESCRIPCION>" & N & "</DESCRIPCION><VALOR>" & Valor(N) & "</VALOR>")) & "</ITEM>"))
        Dim Html As String = Pedir("LEERDATOS2", "4300000001")
        Assert.Contains("<TD>NIF</TD><TD>12345678Z</TD>", Html)
        Assert.EndsWith("<title>Datos Globales</title>", Html)
        Assert.Contains("<TD>POBLACION</TD><TD>TOLEDO</TD>", Html)
    End Sub

    <Fact> Public Sub CrearYRenombrarCuentas()
        Assert.Equal("4300000003", Pedir("CREARCTA", "<CUENTA>4300*</CUENTA><TITULO>CLIENTE TRES</TITULO>").Trim)
        Assert.Equal("OK", Pedir("UPDATE", "<ARCHIVO>1</ARCHIVO><CAMPOS>1=4300000004" & vbTab & "2=CLIENTE CUATRO" & vbTab & "3=0</CAMPOS>"))
        Assert.Equal("ERROR:No fue posible crear/actualizar la cuenta", Pedir("UPDATE", "<ARCHIVO>1</ARCHIVO><CAMPOS>2=SIN CUENTA</CAMPOS>"))
        ' MODIFICARPLAN takes rows of the grid: the account in column 3, the new title in 4.
        Assert.Equal("OK", Pedir("MODIFICARPLAN", "C0" & vbTab & "C1" & vbTab & "C2" & vbTab & "CUENTA" & vbTab & "TITULO" & vbLf &
                                                 "" & vbTab & "" & vbTab & "" & vbTab & "4300000002" & vbTab & "CLIENTE DOS SA"))
        Assert.Equal("OK", U.Pedir("NSMENU", E & "<TITULO>4300000001 CLIENTE UNO</TITULO><FUNCT>114</FUNCT><ITEM><DESCRIPCION>Nuevo Titulo</DESCRIPCION><VALOR>CLIENTE PRIMERO</VALOR></ITEM>"))
        Assert.Equal("La cuenta 4399999999 no existe", U.Pedir("NSMENU", E & "<TITULO>4399999999 X</TITULO><FUNCT>114</FUNCT><ITEM><DESCRIPCION>Nuevo Titulo</DESCRIPCION><VALOR>Y</VALOR></ITEM>"))
        Assert.Equal({"4300000001 CLIENTE PRIMERO", "4300000002 CLIENTE DOS SA", "4300000003 CLIENTE TRES", "4300000004 CLIENTE CUATRO"}, Cuentas("430"))
        ' Menu 1124 adds the accounts its items name; the one of auxiliary length takes the NIF.
        Assert.StartsWith("CTA:{""Cuenta"":""6290000001"",""Titulo"":""TELEFONO"",""Nif"":""B12345674""", Menu(1124, "629=Otros servicios", "6290000001=TELEFONO", "NIF=B12345674"))
        Assert.Equal("B12345674", Pedir("LEENIF", "6290000001"))
        Assert.Equal("", Menu(108, "Cuenta=4300000005"))
    End Sub

    <Fact> Public Sub ImportarPlanSec()
        Dim Lista As String = "4100000001" & vbTab & "ACREEDOR UNO" & vbLf & "4300000001" & vbTab & "OTRO NOMBRE"
        Dim Primera = Pedir("GRABARPLANSEC", "0" & E & "<CARPETA></CARPETA><DATOS>" & Lista & "</DATOS>")
        Assert.Contains("Cuentas ya existentes</TH></TR><TR> <TD align='left'>4300000001", Primera)
        Assert.Contains("Cuentas Traspasadas</TH></TR><TR> <TD align='left'>4100000001</TD><TD align='left'>ACREEDOR UNO", Primera)
        Assert.Contains("Cuentas Modificadas", Pedir("GRABARPLANSEC", "1" & E & "<CARPETA></CARPETA><DATOS>" & Lista & "</DATOS>"))
        Assert.Equal({"4300000001 OTRO NOMBRE"}, Cuentas("4300000001"))
        Assert.Equal("ERROR:La empresa no existe: Nadie", U.Pedir("GRABARPLANSEC", "0<EMPRESA>Nadie</EMPRESA><CARPETA></CARPETA><DATOS>" & Lista & "</DATOS>"))
        ' Menu 29 reads PLAN.SEC from the uploads folder.
        Dim Subidas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Uploads")
        Directory.CreateDirectory(Subidas)
        File.WriteAllText(Path.Combine(Subidas, "PLAN.SEC"), "5720000001" & vbTab & "BANCO UNO" & vbCrLf & "5720000002" & vbTab & "BANCO DOS" & vbCrLf)
        Assert.Contains("<TD align='left'>5720000002</TD><TD align='left'>BANCO DOS", Menu(29, "a=", "b=", "Archivo=PLAN.SEC"))
        Assert.Equal({"5720000001 BANCO UNO", "5720000002 BANCO DOS"}, Cuentas("572"))
    End Sub

    <Fact> Public Sub BorrarSoloCuentasSinApuntes()
        Assert.Equal("MSG:La cuenta: 4300000001  tiene apuntes contables", Pedir("BORRARCUENTA", "4300000001"))
        Assert.Equal("MSG:La cuenta: 430  tiene apuntes contables", Pedir("BORRARCUENTA", "430"))
        Pedir("CREARCTA", "<CUENTA>4300000009</CUENTA><TITULO>SIN USO</TITULO>")
        Assert.Equal("MSG Debe marcar la casilla 'Seguro de borrar cuenta'", Menu(109, "Empresa=", "Cuenta=4300000009", "Seguro=0"))
        Assert.Equal("REDIRECT:conta.aspx", Menu(109, "Empresa=", "Cuenta=4300000009", "Seguro=1"))
        ' Deleting takes the account out of the plan and of the data table.
        Pedir("CREARCTA", "<CUENTA>4300000003</CUENTA><TITULO>CLIENTE TRES</TITULO>")
        Pedir("UPDATE", "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000003" & vbTab & "2=CLIENTE TRES SL</CAMPOS>")
        Assert.Equal("OK", Pedir("BORRARCUENTA", "4300000003"))
        Assert.Equal("", Pedir("LEERDATOS2", "4300000003"))
        Assert.Equal({"4300000001 CLIENTE UNO", "4300000002 CLIENTE DOS"}, Cuentas("430"))
    End Sub

    <Fact> Public Sub BloquearYDesbloquear()
        Assert.Equal("0", Pedir("ESTACUENTABLOQUEADA", "4300000001"))
        Assert.Equal("OK", Pedir("BLOQUEARCUENTAPLAN", "4300000001#Moroso"))
        Assert.Equal("1", Pedir("ESTACUENTABLOQUEADA", "4300000001"))
        Assert.Equal("0", Pedir("ESTACUENTABLOQUEADA", "4300000002"))
        Assert.Equal("OK", Pedir("BLOQUEARCUENTAPLAN", "4300000001"))
        Assert.Equal("0", Pedir("ESTACUENTABLOQUEADA", "4300000001"))
    End Sub

    <Fact> Public Sub AnalizarYCorregirElPlan()
        Pedir("CREARCTA", "<CUENTA>43000001</CUENTA><TITULO>CORTA</TITULO>")
        Pedir("CREARCTA", "<CUENTA>6290000001</CUENTA><TITULO>TELEFONO</TITULO>")
        Dim Informe As String = Menu(122, "Analizar=1=31", "Corregir=0=31")
        Assert.Contains("Cuentas erróneas</TH></TR><TR> <TD align='left'>43000001</TD><TD align='left'>CORTA", Informe)
        Assert.Contains("<TD align='left'>6290</TD><TD align='left'>Mayor sin Título</TD><TD align='left'>4</TD>", Informe)
        Menu(122, "Analizar=0=31", "Corregir=1=31")
        Informe = Menu(122, "Analizar=1=31", "Corregir=0=31")
        Assert.DoesNotContain("Cuentas erróneas", Informe)
        Assert.DoesNotContain("inexistentes", Informe)
        Assert.Equal({"4300000001 CLIENTE UNO", "4300000002 CLIENTE DOS"}, Cuentas("4300"))
        Assert.Equal("62900" & vbTab & "Mayor sin Título" & vbCrLf, Menu(1111, "Desde=62900", "Hasta=62900", "Nivel=5"))
        ' A stored level beyond the five of the chart is a wrong level.
        Assert.Equal("OK", Pedir("UPDATE", "<ARCHIVO>1</ARCHIVO><CAMPOS>1=6291" & vbTab & "2=RARA" & vbTab & "3=7</CAMPOS>"))
        Assert.Contains("<TD align='left'>RARA</TD><TD align='left'>7</TD>", Menu(122, "Analizar=1=31", "Corregir=0=31"))
    End Sub

    <Fact> Public Sub ConceptosDeUnaLista()
        Assert.Equal("OK", U.Pedir("NSMENU", E & "<TITULO>1 Diarios</TITULO><FUNCT>104</FUNCT><ITEM><DESCRIPCION>x</DESCRIPCION><VALOR></VALOR>" &
                                    "<DESCRIPCION>1</DESCRIPCION><VALOR>GENERAL</VALOR><DESCRIPCION>2</DESCRIPCION><VALOR>VENTAS</VALOR></ITEM>"))
        Assert.StartsWith("GENERAL" & vbTab & "VENTAS" & vbTab, Pedir("LEERCONCEPTO", "Diarios"))
        ' A shorter list leaves none of the earlier entries behind.
        For Each Lista In {"<VALOR>TIENDA</VALOR><DESCRIPCION>2</DESCRIPCION><VALOR>WEB</VALOR><DESCRIPCION>3</DESCRIPCION><VALOR>BANCO</VALOR>", "<VALOR>CAJA</VALOR>"}
            Assert.Equal("OK", U.Pedir("NSMENU", E & "<TITULO>2 Canales</TITULO><FUNCT>104</FUNCT><ITEM><DESCRIPCION>x</DESCRIPCION><VALOR></VALOR><DESCRIPCION>1</DESCRIPCION>" & Lista & "</ITEM>"))
        Next
        Assert.Equal("CAJA", Pedir("LEERCONCEPTO", "Canales").TrimEnd(CChar(vbTab)))
        Assert.Equal("ERROR: nombre de fichero no válido", U.Pedir("NSMENU", E & "<TITULO>1 ../x</TITULO><FUNCT>104</FUNCT><ITEM><DESCRIPCION>1</DESCRIPCION><VALOR>A</VALOR></ITEM>"))
    End Sub

    <Fact> Public Sub FuncionesVarias()
        U.Pedir("NSMENU", E & "<HIDDEN>DATOS~2</HIDDEN><FUNCT>LFuncionesVariasCambiarMayMin</FUNCT><ITEM><DESCRIPCION>May</DESCRIPCION><VALOR>0</VALOR><TIPO>31</TIPO>" &
                "<DESCRIPCION>Min</DESCRIPCION><VALOR>0</VALOR><TIPO>31</TIPO><DESCRIPCION>Nombre</DESCRIPCION><VALOR>1</VALOR><TIPO>31</TIPO></ITEM>")
        Assert.Equal({"Cliente Uno Sl", "Cliente Dos Sa"}, XElement.Parse(Pedir("LEERDATOSCOMPLETO", "<CUENTA>430</CUENTA>")).Elements("REGISTRO").Select(Function(R) R.Element("NOMBRE").Value))
        ' Option 2 drops the digit at the given position from the accounts in the range.
        Pedir("CREARCTA", "<CUENTA>6400000001</CUENTA><TITULO>SUELDOS</TITULO>")
        Assert.Equal("OK", Menu("LFuncionesVariasCambiarTamanoCuenta", "Ampliar=0=31", "Reducir=1=31", "a=", "b=", "Posicion=4", "Desde=6400000001", "Hasta=6400000001", "Relleno=0"))
        Assert.Equal({"640000001 SUELDOS"}, Cuentas("640"))
        ' The reference takes the entry number where it is empty, and keeps one already there.
        Dim Referencias = Function() XElement.Parse(Pedir("LEERASIENTO", "<ASIENTO>000002</ASIENTO><FECHA>10/04/25</FECHA>")).Descendants("APUNTE").Select(Function(A) A.Attribute("REFERENCIA").Value).ToArray()
        Dim Pasar = Function(Opcion As String) U.Pedir("NSMENU", E & "<HIDDEN>" & Opcion & "</HIDDEN><FUNCT>LFuncionesVariasPasarFacturaAReferencia</FUNCT><ITEM><DESCRIPCION>Texto</DESCRIPCION><VALOR>Fra</VALOR><DESCRIPCION>Renumerar</DESCRIPCION><VALOR>0</VALOR></ITEM>")
        Assert.Equal("OK", Pasar("1"))
        Assert.Equal({"000002", "000002"}, Referencias())
        Assert.Equal("OK", Pasar("0"))
        Assert.Equal({"000002", "000002"}, Referencias())
        Assert.Equal("OK", Menu("LFuncionesVariasRecalcEuros", "a=1"))
        Assert.Equal("", Menu("LFuncionesVariasImprimirPlanContable", "a=1"))
    End Sub
End Class
