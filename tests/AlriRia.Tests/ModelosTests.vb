Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports NSFileControl4
Imports Web.Tests
Imports Xunit

' Model entries, favourites, lookup lists, links, help and table tools, each test on a
' fresh user whose company "Taller" has a bank account and two posted entries.
<Collection("Servicio")>
Public Class ModelosTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Taller</EMPRESA>"
    Private ReadOnly Config As String = Path.Combine(Path.GetDirectoryName(U.Datos), "Config")
    Private ReadOnly Modelos As String = Path.Combine(Path.GetDirectoryName(U.Datos), "Modelo")
    Private Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))

    Public Sub New()
        U.CrearEmpresa("Taller")
        U.Pedir("CREARCTA", E & "<CUENTA>5720000001</CUENTA><TITULO>BANCO UNO</TITULO>")
        Asiento("15/03/25", "100", "Venta")
        Asiento("16/03/25", "50", "Cobro")
    End Sub

    Private Sub Asiento(Fecha As String, Importe As String, Texto As String)
        U.Asiento("Taller", Fecha, "5720000001", "7000000001", Importe, Texto)
    End Sub

    ''' <summary>An NSMENU request with the given values, and HIDDEN when one is given.</summary>
    Private Function Menu(Funct As String, Oculto As String, ParamArray Valores As String()) As String
        Dim X As String = String.Concat(Valores.Select(Function(V) "<DESCRIPCION>d</DESCRIPCION><VALOR>" & V & "</VALOR>"))
        Return U.Pedir("NSMENU", E & If(Oculto = "", "", "<HIDDEN>" & Oculto & "</HIDDEN>") & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & X & "</ITEM>")
    End Function

    Private Function Enlace(Opcion As String, Datos As String) As String
        Return U.Pedir("CNENLACE", Opcion & "<DATOS>" & Datos & "</DATOS>" & E)
    End Function

    <Fact> Public Sub CarpetasYApuntesModelo()
        ' The first look at a user's model entries creates the folder with one subfolder in it.
        Assert.Equal("Mis apuntes modelo", XElement.Parse(U.Pedir("LEERMODELOTREE", "")).Element("TreeNode").Attribute("text").Value)
        Assert.Equal("OK", U.Pedir("CREARDIRECTORIOMODELO", "Ventas"))
        Assert.Equal("OK", Menu(9010, "", "Ventas", "Mayo"))
        Assert.StartsWith(" Carpeta ", U.Pedir("CREARDIRECTORIOMODELO", "Ventas"))
        Assert.Equal("OK", Menu(9020, "", "Ventas/Mayo", "Factura", "uno"))
        Assert.Equal("OK", Menu(9020, "", "Ventas", "Cobro", "dos"))
        Assert.Equal("ERROR: Ruta no válida", Menu(9020, "", "../..", "Fuera", "x"))
        Assert.Equal({"Mis apuntes modelo", "Ventas", "Ventas/Mayo"}, U.Pedir("LEERCARPETASMODELO", "").Split(","c).OrderBy(Function(C) C))
        Dim Arbol = XElement.Parse(U.Pedir("LEERMODELOTREE", "")).Elements("TreeNode").Single(Function(N) N.Attribute("text").Value = "Ventas")
        Assert.Equal({"Mayo"}, Arbol.Elements("TreeNode").Where(Function(N) N.Attribute("text").Value <> "TEXTO").Select(Function(N) N.Attribute("text").Value))
        Assert.Equal({"Cobro" & ChrW(&HA0)}, Arbol.Elements("TreeNode").Where(Function(N) N.Attribute("text").Value = "TEXTO").Select(Function(N) N.Attribute("Value").Value))
        Assert.Equal("dos", U.Pedir("LEERMODELO", Path.Combine(Modelos, "Ventas", "Cobro.NSM")))
        Assert.Equal("", U.Pedir("LEERMODELO", Path.Combine(Modelos, "..", "Config", "GLOBAL00000.NSF")))
        ' The tree first drops empty entries and mends doubled spaces in their names.
        File.WriteAllText(Path.Combine(Modelos, "Ventas", "Vacio.NSM"), "")
        File.WriteAllText(Path.Combine(Modelos, "Ventas", "Doble  espacio.NSM"), "tres")
        Assert.Contains("Value=""Doble espacio", U.Pedir("LEERMODELOTREE", ""))
        Assert.Equal({"Cobro.NSM", "Doble espacio.NSM"}, Directory.GetFiles(Path.Combine(Modelos, "Ventas")).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F))
        ' ACTUALIZARAPMODELO makes a model folder named after the user's configuration folder.
        Assert.Equal("OK", U.Pedir("ACTUALIZARAPMODELO", E))
        Assert.StartsWith(" Carpeta ", U.Pedir("ACTUALIZARAPMODELO", E))
    End Sub

    <Fact> Public Sub EditarBorrarYSubirApuntesModelo()
        U.Pedir("CREARDIRECTORIOMODELO", "Ventas")
        Menu(9020, "", "Ventas", "Cobro", "dos")
        Assert.Equal("OK", Menu(9021, "Ventas/Cobro.NSM", "x", "&amp;lt;A&amp;gt;tres&amp;lt;/A&amp;gt;"))
        Assert.Equal("<A>tres</A>", File.ReadAllText(Path.Combine(Modelos, "Ventas", "Cobro.NSM")))
        Assert.Equal("ERROR - Debe marcar la casilla de confirmar", Menu(5013, "Ventas/Cobro.NSM", "x", "x", "0"))
        Assert.Equal("OK", Menu(9022, "Ventas/Cobro.NSM", "x", "x", "1"))
        Assert.Equal("ERROR:El apunte modelo no existe", Menu(5013, "Ventas/Cobro.NSM", "x", "x", "1"))
        Dim Subidas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Uploads")
        Directory.CreateDirectory(Subidas)
        File.WriteAllText(Path.Combine(Subidas, "Nuevo.NSM"), "cuatro")
        File.WriteAllText(Path.Combine(Subidas, "Nuevo.txt"), "x")
        Assert.Equal("OK", Menu(10010, "", "Nuevo.NSM", "Bancos", "Comisiones"))
        Assert.Equal("cuatro", File.ReadAllText(Path.Combine(Modelos, "Bancos", "Comisiones", "Nuevo.NSM")))
        Assert.StartsWith("ERROR Debe seleccionar", Menu(10010, "", "Nuevo.txt", "Bancos"))
        Assert.Equal("ERROR - Debe marcar la casilla de confirmar", Menu(9011, "", "x", "Bancos", "x", "0"))
        Assert.Equal("OK", Menu(9011, "", "x", "Bancos", "x", "1"))
        Assert.Equal("ERROR: La carpeta no existe", Menu(9011, "", "x", "Bancos", "x", "1"))
    End Sub

    <Fact> Public Sub ModelosDelServidorYSusVariables()
        Dim Puerto As Integer = Site.FreePort()
        Using Servidor = Diagnostics.Process.Start(New ProcessStartInfo("mono", $"""{Raiz}/stubs/ModeloServer/bin/ModeloServer.exe"" ""{Raiz}/stubs/ModeloServer/modelo"" {Puerto}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Servidor.StandardOutput.ReadLine()
            Environment.SetEnvironmentVariable("CN_MODELO_URL", "http://127.0.0.1:" & Puerto & "/modelo/")
            Try
                U.Pedir("LEERMODELOTREE2", "id1,Abrir,White,conta.aspx,F1")
                Dim Venta As String = Path.Combine(Modelos, "Ventas", "Factura de venta.NSM")
                Assert.Equal(File.ReadAllBytes(Path.Combine(Raiz, "stubs", "ModeloServer", "modelo", "Ventas", "Factura de venta.NSM")), File.ReadAllBytes(Venta))
                ' A local copy whose size differs from the server's list is downloaded again; the
                ' user's own entries are listed with the downloaded ones.
                File.WriteAllText(Venta, "x")
                Menu(9020, "", "Ventas", "Propio", "mio")
                Dim Lista As String = U.Pedir("LEERMODELOTREE2", "id1,Abrir,White,conta.aspx,F1")
                Assert.StartsWith("<MODELO>", File.ReadAllText(Venta))
                Assert.Equal({"Factura de compra", "Factura de venta", "Propio"}, Regex.Matches(Lista, "'>([^<]+)</a>").Cast(Of Match).Select(Function(M) M.Groups(1).Value).OrderBy(Function(N) N))
            Finally
                Environment.SetEnvironmentVariable("CN_MODELO_URL", Nothing)
                Servidor.Kill()
            End Try
        End Using
        Dim Vars = XElement.Parse(U.Pedir("LEERMODELOVARS", E & "<VARS><VAR><VARIABLE>TITULO1</VARIABLE><VALOR>572</VALOR></VAR>" &
            "<VAR><VARIABLE>DOC</VARIABLE><VALOR>0</VALOR></VAR><VAR><VARIABLE>IMPORTE</VARIABLE><VALOR>10</VALOR></VAR></VARS>")).Descendants("VALOR").Select(Function(V) V.Value)
        Assert.Equal({"Bancos e instituciones de crédito c/c vi", "000003", "10"}, Vars)
    End Sub

    <Fact> Public Sub FavoritosDelUsuario()
        Dim Fav = Function(Accion As String, Nombre As String) String.Join(vbTab, {"MENU", "", Accion, "CNMenu", "BOLA", Nombre})
        Assert.Equal("REDIRECT:conta.aspx", U.Pedir("PUTFAVORITO", Fav("77", "Ultimos")))
        U.Pedir("PUTFAVORITO", Fav("372", "Presupuestos"))
        U.Pedir("PUTFAVORITO", Fav("373", "Presupuestos"))
        Assert.Equal("1" & vbTab & Fav("77", "Ultimos") & vbCrLf & "2" & vbTab & Fav("373", "Presupuestos") & vbCrLf, U.Pedir("GETALLFAVORITOS", "x" & E))
        Assert.Equal(Fav("373", "Presupuestos"), U.Pedir("GETFAVORITOE", "2" & E))
        ' The E and M forms copy a standard button or one of the user's own favourites.
        Assert.Equal("REDIRECT:conta.aspx", U.Pedir("PUTFAVORITOM", "Buscar importe"))
        U.Pedir("PUTFAVORITOM", "Ultimos")
        Assert.Equal("", U.Pedir("PUTFAVORITOM", "Ninguno"))
        Assert.Equal({"Buscar importe", "Ultimos"}, U.Pedir("GETALLFAVORITOSM", "x" & E).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(L) L.Split(vbTab).Last()))
        Assert.Equal("", U.Pedir("ELIMINARFAVORITOM", "Buscar importe"))
        Assert.Equal("2" & vbTab & Fav("77", "Ultimos") & vbCrLf, U.Pedir("GETALLFAVORITOSM", "x" & E))
        Assert.StartsWith("ERROR:", U.Pedir("GETFAVORITO", "9" & E))
    End Sub

    <Fact> Public Sub FavoritoRepiteElMenuGuardado()
        Dim Balance = Function(Guardar As String) Menu(42, "", "x", "0", "9999999999", "1", "12", "3", "0", "0", "0", Guardar, "Mensual", "0")
        Assert.Equal("FAVORITO", Balance("1"))
        Assert.Contains("BALANCE" & vbTab & "Mensual.xml", U.Pedir("GETALLFAVORITOS", "x" & E))
        Dim SinForm = Function(S As String) Regex.Replace(S, "form_[0-9_]+", "")
        Assert.Equal(SinForm(Balance("0")), SinForm(U.Pedir("FAVORITO", "Mensual.xml" & E)))
        Assert.Equal("ERROR: Nombre de favorito no válido", U.Pedir("FAVORITO", "../Mensual.xml" & E))
    End Sub

    <Fact> Public Sub ConceptosMonedasYCanales()
        Assert.Equal("OK", U.Pedir("GRABACONCEPTO2", "CARTERA|2|/Cartera/Banco|Texto|"))
        Assert.Equal("OK", U.Pedir("GRABACONCEPTO2", "CARTERA|3|/Cartera/Dias|Numero|30"))
        Dim Cartera = U.Pedir("LEERCONCEPTO2", "CARTERA").Split(vbTab)
        Assert.Equal({"01 ", "02 /Cartera/Banco            Texto", "03 /Cartera/Dias             Numero    30", "04 "}, Cartera.Take(4))
        Assert.StartsWith("ERROR:System.InvalidCastException", U.Pedir("GRABACONCEPTO2", "CARTERA|4|/x|Numero|abc"))
        Assert.Equal("ERROR: nombre de fichero no válido", U.Pedir("GRABACONCEPTO2", "../x|1|a"))
        ' Any other list ends after 99 records too.
        Dim Otra = Task.Run(Function() U.Pedir("GRABACONCEPTO2", "FORMAS|1|x"))
        Assert.True(Otra.Wait(60000))
        Assert.Equal("OK", Otra.Result)
        Assert.Equal(99 * 26, New FileInfo(Path.Combine(Config, "FORMAS.nsg")).Length)
        ' MARCA keeps its last record when another one changes.
        Assert.Equal("OK", U.Pedir("GRABACONCEPTO2", "MARCA|98|Z|/Marca/Ultima"))
        Assert.Equal("OK", U.Pedir("GRABACONCEPTO2", "MARCA|1|A|/Marca/Uno"))
        Dim Marca = U.Pedir("LEERCONCEPTO2", "MARCA").Split(vbTab)
        Assert.Equal({"01 A/Marca/Uno", "98 Z/Marca/Ultima"}, {Marca(0), Marca(97)})
        ' Currencies: 64-byte records of the user's moneda1.nsf, name at byte 1 and rate at 55.
        Using W As New BinaryWriter(File.Create(Path.Combine(Config, "moneda1.nsf")), Encoding.GetEncoding(1252))
            For Each M In {("EURO", 1.0), ("DOLAR", 1.08)}
                W.Write(Encoding.GetEncoding(1252).GetBytes(" " & M.Item1.PadRight(22) & Space(28))) : W.Write(0) : W.Write(M.Item2) : W.Write(CByte(0))
            Next
        End Using
        Assert.Equal({"01 EURO 1,0", "02 DOLAR 1,08"}, XElement.Parse(U.Pedir("LEERMONEDA", "")).Descendants("REG").Select(Function(R) R.Value))
        ' Channels: the CANAL table of the configuration folder, with its layout beside it.
        Assert.StartsWith("ERROR:Error fatal: La tabla CANAL no existe", U.Pedir("LEERCANALALFA", ""))
        Dim Recurso = GetType(AlriRia.PelnoNo).Assembly.GetManifestResourceNames().First(Function(N) N.ToUpper.EndsWith("CANAL.NSA"))
        Using R = GetType(AlriRia.PelnoNo).Assembly.GetManifestResourceStream(Recurso), W = File.Create(Path.Combine(Config, "CANAL.nsa"))
            R.CopyTo(W)
        End Using
        Dim Canal As New NSFile("", "", False)
        Canal.OpenFile(Config & "\Canal00.nsd", Config)
        For Each C In {"001 Tienda", "002 Web"}
            Canal.AddNew() : Canal.Fields(1) = C.Substring(0, 3) : Canal.Fields(2) = C.Substring(4) : Canal.Update()
        Next
        Canal.CloseDB()
        Assert.Equal({"001 Tienda", "002 Web"}, XElement.Parse(U.Pedir("LEERCANALALFA", "")).Descendants("REG").Select(Function(R) R.Value.TrimEnd()))
    End Sub

    <Fact> Public Sub ListasExtraYAyuda()
        Assert.Equal("OK", U.Pedir("PUTDATALISTAEXTRA", "Clientes|Clientes" & vbTab & "CUENTA" & vbTab & "NOMBRE"))
        Assert.Equal("OK", U.Pedir("PUTDATALISTAEXTRA", "Bancos|Bancos" & vbTab & "CUENTA"))
        Assert.Equal({"", "Bancos", "Clientes"}, U.Pedir("GETLISTASEXTRA", "").Split(","c).OrderBy(Function(N) N))
        Assert.Equal("Clientes" & vbTab & "CUENTA" & vbTab & "NOMBRE", U.Pedir("GETDATALISTAEXTRA", "Clientes"))
        Assert.Equal("OK", U.Pedir("BORRARLISTAEXTRA", "Clientes"))
        Assert.Equal("ERROR El archivo Clientes.nsl no existe", U.Pedir("BORRARLISTAEXTRA", "Clientes"))
        Assert.StartsWith("System.ArgumentException: Nombre de lista no válido", U.Pedir("PUTDATALISTAEXTRA", "../x|a"))
        Assert.Equal("", U.Pedir("LHELPME", "GRABAR|Diario~Ayuda" & vbLf & "del diario" & E))
        Assert.Equal("Diario~Ayuda-del diario", U.Pedir("LHELPME", "LEER|Diario" & E))
        Assert.Equal("", U.Pedir("LHELPME", "LEER|../Config/GLOBAL00000" & E))
    End Sub

    <Fact> Public Sub EnlaceConsultaCuentasYSaldos()
        Dim Campos As String = String.Concat(U.Pedir("LEERCAMPOSTABLA", "DATOS" & E).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Take(19).Select(
            Function(L) "<DESCRIPCION>" & L.Split(vbTab)(0) & "</DESCRIPCION><VALOR>" & If(L.StartsWith("CUENTA"), "5720000001", If(L.StartsWith("N.I.F."), "A12345674", "")) & "</VALOR>"))
        Assert.Equal("OK", U.Pedir("NSMENU", E & "<FUNCT>107</FUNCT><ITEM>" & Campos & "</ITEM>"))
        Assert.Equal("5720000001", Enlace("CONSULTACUENTA", "5720#A12345674"))
        Assert.Equal("5720000002", Enlace("CONSULTACUENTA", "5720#"))
        Assert.Equal("5720000001#BANCO UNO" & Space(31) & "#A12345674      " & vbCr, Enlace("CONSULTACUENTATITULO", "57#BANCO"))
        Assert.Equal("No hay cuentas", Enlace("CONSULTACUENTATITULO", "#"))
        Dim Extracto = Enlace("CONSULTAEXTRACTO", "5720000001##").Split(vbCr)
        Assert.Equal({"5720000001#15/03/25#000001#Venta##1#000#100,00#0,00#100,00", "5720000001#16/03/25#000002#Cobro##1#000#50,00#0,00#150,00"}, Extracto.Skip(1).Take(2))
        Dim Acumulados = Enlace("CONSULTAACUMULADOS", "5720000001").Split(vbCr)
        Assert.Equal("Marzo#150,00#0,00#150,00#150,00", Acumulados(4))
        Assert.Equal("Total#150,00#0,00#0,00#150,00", Acumulados.Last())
        Assert.StartsWith("Cuenta#NIF#NOMBRE#", Enlace("CONSULTADATOSCUENTA", "A12345674"))
        Assert.Equal("OK", Enlace("PUTTOTALWS", "Nota~Hola"))
        Assert.Equal("Hola", Enlace("GETTOTALWS", "Nota"))
        Assert.Equal(vbTab & "A  Apertura" & vbTab & "B  Regularizacion" & vbTab & "C  Cierre", Enlace("LEERDIARIOS", ""))
        Assert.Contains("<Name>Taller</Name>", Enlace("CONSULTAREMPRESAS", "\"))
        Assert.Equal("No Existe", Enlace("NINGUNA", ""))
    End Sub

    <Fact> Public Sub EnlaceTablasYAsientos()
        Dim S As String = ChrW(127)
        Assert.Equal("OK", Enlace("NUEVO", "DATOS" & S & "4300000001" & vbTab & "UNO" & vbTab & "12345678Z"))
        Assert.Equal("OK", Enlace("NUEVO", "DATOS" & S & "4300000002" & vbTab & "DOS" & vbTab & "B12345674"))
        Assert.Equal("OK", Enlace("EDITAR", "DATOS" & S & "CUENTA = 4300000002" & S & "2" & S & "0" & S & "ALFA"))
        Dim Filas = Enlace("CONSULTAR", "DATOS" & S & "CUENTA = 43*" & S & "NOMBRE").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"4300000002" & vbTab & "ALFA", "4300000001" & vbTab & "UNO"}, Filas.Select(Function(F) String.Join(vbTab, F.Split(vbTab).Take(2))))
        Assert.Equal("ERROR EL FILTRO SOLO DEBE SELECIONAR UN REGISTRO", Enlace("BORRAR", "DATOS" & S & "CUENTA = 43*"))
        Assert.Equal("OK", Enlace("BORRAR", "DATOS" & S & "CUENTA = 4300000001"))
        Assert.Equal("ERROR NO ENCONTRADO", Enlace("EDITAR", "DATOS" & S & "CUENTA = 4300000001" & S & "2" & S & "0" & S & "X"))
        Assert.Equal("ERROR Tabla no válida: ../Config/x", Enlace("NUEVO", "../Config/x" & S & "a"))
        Assert.Equal("000001#000002#", Enlace("EXISTEREFERENCIA", ""))
        Assert.Equal("OK", Enlace("BORRARASIENTO", "000002#16/03/25"))
        Assert.Equal(2, Enlace("CONSULTAEXTRACTO", "5720000001##").Split({vbCr}, StringSplitOptions.RemoveEmptyEntries).Length)
        Assert.Equal("Error", Enlace("BORRARASIENTO", "#"))
    End Sub

    <Fact> Public Sub EnlaceCuentaUsuariosPorTipo()
        ' The users table (Prime00 and its layout) lies in the folder the request names.
        Dim Carpeta As String = Path.Combine(U.Datos, "Prime")
        Directory.CreateDirectory(Carpeta)
        Dim Fila = Function(T As String) T.PadRight(33)
        File.WriteAllText(Path.Combine(Carpeta, "PRIME.nsa"), Fila("03  01  Usuarios") & Fila("01  2000SERIECN").Remove(31) & "01" &
                          Fila("02  0200TIPO").Remove(31) & "04" & Fila("03  1000KEY").Remove(31) & "25" & Fila("I1010120"), Encoding.GetEncoding(1252))
        Dim Prime As New NSFile("", "", False)
        Prime.OpenFile(Carpeta & "\Prime00.nsd", Carpeta)
        For Each R In {"SERIE1 1 K1", "x 1 K1", "y 3 K1", "z 3 K2"}
            Dim P = R.Split(" "c)
            Prime.AddNew() : Prime.Fields(1) = P(0) : Prime.Fields(2) = P(1) : Prime.Fields(3) = P(2) : Prime.Update()
        Next
        Prime.CloseDB()
        Dim Tipos = Enlace("CONSULTARUSUARIOSYTIPOS", Carpeta & "\~SERIE1").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"Tipo 0: " & vbTab & "0", "Tipo 1: " & vbTab & "2", "Tipo 2: " & vbTab & "0", "Tipo 3: " & vbTab & "1"}, Tipos.Take(4))
        Assert.StartsWith("ERROR", Enlace("CONSULTARUSUARIOSYTIPOS", Path.GetTempPath() & "\~SERIE1"))
    End Sub

    <Fact> Public Sub BuscarFiltrarYCambiarPorFiltro()
        Dim Filas = Function(Filtro As String) U.Pedir("BUSCAR", E & "<ARCHIVO>2</ARCHIVO><FILTER>" & Filtro & "</FILTER>").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(F) F.Split(vbTab)(5) & " " & F.Split(vbTab)(6).Trim).ToArray()
        Assert.Equal({"000001 Venta", "000002 Cobro"}, Filas("CUENTA = 5720000001"))
        Dim Filtrado = U.Pedir("FILTRO", E & "<PARAMS>CUENTA = 5720000001</PARAMS><SORT>ASIENTO</SORT><INDEX>0</INDEX>")
        Assert.EndsWith("|0|1|3|150|0", Filtrado)
        Assert.Equal("CUENTA = 5720000001" & vbTab & "ASIENTO", U.Pedir("LEERFILTRO", E))
        Assert.Equal("Error No se ha seleccionado ningún filtro", U.Pedir("FILTRO", E & "<PARAMS></PARAMS>"))
        Assert.Equal("4", U.Pedir("FILTERUPDATE", E & "<ARCHIVO>2</ARCHIVO><FILTER>FECHA >= 15/03/25</FILTER><CAMPOS>4=Revisado</CAMPOS>"))
        Assert.Equal({"000001 Revisado", "000002 Revisado"}, Filas("CUENTA = 5720000001"))
        Assert.Equal("2", U.Pedir("FILTERBORRAR", E & "<ARCHIVO>2</ARCHIVO><FILTER>ASIENTO = 000002</FILTER>"))
        Assert.Equal({"000001 Revisado"}, Filas("CUENTA = 5720000001"))
        Assert.StartsWith("ERROR", U.Pedir("FILTERUPDATE", E & "<ARCHIVO>2</ARCHIVO><FILTER>ASIENTO = 000001</FILTER><CAMPOS>77=x</CAMPOS>"))
    End Sub

    <Fact> Public Sub CamposImprimirYExportarTabla()
        U.Pedir("UPDATE", E & "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000001" & vbTab & "2=UNO" & vbTab & "3=12345678Z</CAMPOS>")
        U.Pedir("UPDATE", E & "<ARCHIVO>4</ARCHIVO><CAMPOS>1=4300000002" & vbTab & "2=DOS" & vbTab & "3=B12345674</CAMPOS>")
        Assert.StartsWith("CUENTA" & vbTab & "10" & vbTab & "20" & vbCrLf & "NOMBRE" & vbTab & "40" & vbTab & "54" & vbCrLf, U.Pedir("LEERCAMPOSTABLA", "DATOS" & E))
        Assert.Equal("ERROR: NO SE HA PODIDO LEER LA TABLA", U.Pedir("LEERCAMPOSTABLA", "NADA" & E))
        Assert.Equal("0,0,|4300000001" & vbTab & "12345678Z" & Space(6) & vbTab & vbCrLf & "4300000002" & vbTab & "B12345674" & Space(6) & vbTab & vbCrLf,
                     U.Pedir("IMPRIMIRDESDETABLA", "DATOS#1,0,1" & E))
        Dim Listado = XElement.Parse(U.Pedir("IMPRIMIRPDFDESDETABLA", "Clientes|Cuenta,Nombre|4300000001" & vbTab & "UNO" & vbLf & "4300000002" & vbTab & "DOS|20,0" & E))
        Assert.Equal("Cuenta,Nombre", Listado.Element("ListHeadings").Value)
        Assert.Equal({"4300000001 UNO", "4300000002 DOS"}, Listado.Descendants("Row").Select(Function(R) R.Attribute("C0").Value & " " & R.Attribute("C1").Value))
        Assert.Equal("ERROR: El formato no es correcto", U.Pedir("IMPRIMIRPDFDESDETABLA", "Clientes" & E))
        Dim Csv = U.Pedir("EXPORTARDESDETABLA", "DATOS|0|1" & E).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"4300000001;UNO", "4300000002;DOS"}, Csv.Select(Function(L) String.Join(";", L.Split(";"c).Take(2).Select(Function(C) C.Trim))))
    End Sub

    <Fact> Public Sub PresupuestosDelGridYSusMayores()
        Dim Fila = Function(Cuenta As String, Titulo As String, Mes As String) Cuenta & vbTab & Titulo & vbTab & vbTab & String.Join(vbTab, Enumerable.Repeat(Mes, 12))
        Dim Grid As String = Uri.EscapeDataString(Fila("5720000001", "BANCO UNO", "10") & vbCrLf & Fila("7000000001", "VENTAS", "100"))
        Assert.Equal("OK", U.Pedir("PROCESSGRID", "3|x|x|x|" & Grid & E))
        Dim Enero = Function(Cuenta As String) U.Pedir("BUSCAR", E & "<ARCHIVO>6</ARCHIVO><FILTER>CUENTA = " & Cuenta & "</FILTER>").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)(1).Split(vbTab)(2)
        Assert.Equal({"10", "10", "100"}, {Enero("57"), Enero("57200"), Enero("7")})
        Assert.Equal("1", U.Pedir("FILTERUPDATE", E & "<ARCHIVO>6</ARCHIVO><FILTER>CUENTA = 5720000001</FILTER><CAMPOS>3=25</CAMPOS>"))
        Assert.Equal("10", Enero("57"))
        Assert.Equal("OK", Menu(517, "", "x", "1"))
        Assert.Equal({"25", "25"}, {Enero("57"), Enero("5")})
    End Sub
End Class
