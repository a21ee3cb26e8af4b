Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq
Imports AlriRia
Imports Web.Tests
Imports Xunit

' Companies, folders, users, settings and related companies, each through
' PelnoNo.CNXML as the web service calls it, on companies the program itself creates.
<Collection("Servicio")>
Public Class EmpresasTests
    Private ReadOnly U As New Usuario()

    Shared Sub New()
        ' READREG/WRITEREG use HKLM; Mono keeps that registry in the folder this variable names.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Usuario.Raiz, "registro"))
    End Sub

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
    End Sub

    ''' <summary>An NSMENU request; each item is "DESCRIPCION=VALOR", a value "?1"/"?0" is an option.</summary>
    Private Function Menu(Funct As String, Empresa As String, ParamArray Items() As String) As String
        Dim Xml As String = ""
        For Each Item In Items
            Dim P = Item.Split({"="c}, 2)
            Dim Opcion = P(1).StartsWith("?")
            Xml &= "<DESCRIPCION>" & P(0) & "</DESCRIPCION><VALOR>" & If(Opcion, P(1).Substring(1), P(1)) & "</VALOR><TIPO>" & If(Opcion, "31", "0") & "</TIPO>"
        Next
        Return U.Pedir("NSMENU", "<EMPRESA>" & Empresa & "</EMPRESA><FUNCT>" & Funct & "</FUNCT><ITEM>" & Xml & "</ITEM>")
    End Function

    Private Function Emp(Nombre As String) As String
        Return "<EMPRESA>" & Nombre & "</EMPRESA>"
    End Function

    Private Function Configuracion(Orden As String, Empresa As String) As String
        Return U.Pedir("CONFIGURACION", Orden & Emp(Empresa))
    End Function

    Private Sub Asiento(Empresa As String, Fecha As String, Importe As String)
        Assert.StartsWith("OK", U.Asiento(Empresa, Fecha, "5720000001", "7000000001", Importe, "Venta"))
    End Sub

    Private Function Nombres(Xml As String) As String()
        Return XElement.Parse(Xml).Elements("EMPRESA").Select(Function(E) E.Element("Name").Value).OrderBy(Function(N) N).ToArray()
    End Function

    <Fact> Public Sub SondasDelServicio()
        U.CrearEmpresa("Taller")
        Assert.Equal("", New PelnoNo().CNXML("<?xml version=""1.0""?><ID>" & U.Id & "</ID>", Nothing))
        Assert.Equal("ERROR: ID INCORRECTO", New PelnoNo().CNXML("<?xml version=""1.0""?><STATS></STATS>", Nothing))
        Assert.Equal("01", U.Pedir("GETTIPOUSER", ""))
        Assert.Equal("DO COMANDO", U.Pedir("COMANDO", ""))
        Assert.Equal("ERROR: MSI remoto deshabilitado", U.Pedir("MSI", ""))
        Assert.Equal("Español.nsi", U.Pedir("LEERIDIOMA", ""))
        Assert.Equal("ERROR: NOEXISTE No existe", U.Pedir("NOEXISTE", ""))
        Dim Usuario As String = U.Pedir("USERDIR", "")
        Assert.Equal(Usuario & "DATOS\\", U.Pedir("DATOSDIR", ""))
        Assert.Equal(Path.GetFullPath(Path.Combine(U.Datos, "..")) & "/", Usuario.Replace("\", "/"))
        Assert.StartsWith("SrvMapPath", U.Pedir("TEST", "LANGUAGE" & Emp("Taller")))
        Assert.Equal("25|0|0|01|", U.Pedir("STATS", Emp("Taller")))
        Asiento("Taller", "15/03/25", "100")
        Assert.Equal("25|100|-100|01|", U.Pedir("STATS", Emp("Taller")))
        Assert.Equal("", U.Pedir("READPROGRESS", ""))
        U.Pedir("INFORMECOMPROBACION", "1" & Emp("Taller"))
        Assert.Matches("^\d+,\d+,xxx$", U.Pedir("READPROGRESS", ""))
    End Sub

    <Fact> Public Sub SondasPorHttp()
        Using Site As New Site("001_AlriRia/site"), Web As New WebClient()
            Dim Pedir = Function(Cmd As String)
                            Web.Headers("User-Agent") = "PruebasA1"
                            Dim Form As New Specialized.NameValueCollection From {{"XMLStr", U.Peticion(Cmd, "")}}
                            Return XElement.Parse(Text.Encoding.UTF8.GetString(Web.UploadValues(Site.Url & "Servicio.asmx/CNXML", Form))).Value
                        End Function
            Assert.Equal("PruebasA1", Pedir("USERAGENT"))
            Assert.StartsWith("1.0.0", Pedir("VERSION"))
        End Using
    End Sub

    <Fact> Public Sub TotalesDeLaEmpresa()
        U.Pedir("CREAREMPRESA", "Julio" & Emp("") & "<VALOR>A=25/P=07/I=0/Z=00/N=12345/X=0010/M=0</VALOR>")
        Assert.Equal("", U.Pedir("PUTTOTAL", Emp("Julio") & "<CLAVE>NIF</CLAVE><VALOR>B12345674</VALOR>"))
        Assert.Equal("B12345674", U.Pedir("GETTOTAL", "NIF" & Emp("Julio")).Trim)
        U.Pedir("PUTTOTAL", "CAPITAL_SOCIAL" & Emp("Julio") & "<VALOR>3000,5</VALOR>")
        Assert.Equal("3000,5", U.Pedir("GETTOTAL", "CAPITAL_SOCIAL" & Emp("Julio")))
        ' A key with no fixed place goes to the key=value lines after byte 1024.
        U.Pedir("PUTTOTAL", Emp("Julio") & "<CLAVE>EMPRESA PROXIMA</CLAVE><VALOR>Julio 26</VALOR>")
        Assert.Equal("Julio 26", U.Pedir("GETTOTAL", "EMPRESA PROXIMA" & Emp("Julio")))
        ' A key is not the start of a longer one: EmpRelW1 leaves EmpRelW10 in place.
        U.Pedir("PUTTOTAL", Emp("Julio") & "<CLAVE>EmpRelW10</CLAVE><VALOR>Diez</VALOR>")
        U.Pedir("PUTTOTAL", Emp("Julio") & "<CLAVE>EmpRelW1</CLAVE><VALOR>Uno</VALOR>")
        Assert.Equal({"Diez", "Uno"}, {"EmpRelW10", "EmpRelW1"}.Select(Function(C) U.Pedir("GETTOTAL", C & Emp("Julio"))))
        ' The 4-byte counters hold more than a Short.
        U.Pedir("PUTTOTAL", "CONTADOR1" & Emp("Julio") & "<VALOR>70000</VALOR>")
        Assert.Equal("70000", U.Pedir("GETTOTAL", "CONTADOR1" & Emp("Julio")))
        U.Pedir("PUTTOTAL", "PASSWORD1" & Emp("Julio") & "<VALOR>abcd</VALOR>")
        Assert.Equal("abcd", U.Pedir("GETTOTAL", "PASSWORD1" & Emp("Julio")))
        ' The existence check tells that there is a password, not what it is.
        Assert.Equal("CLAVE", U.Pedir("EMPRESAEXISTS", "Julio"))
        ' The year opens in July: it ends in June of the next one.
        Assert.Equal("01/07/25", U.Pedir("INICIO", Emp("Julio")))
        Assert.Equal("30/06/26", U.Pedir("FIN", Emp("Julio")))
        Dim Config = XElement.Parse(U.Pedir("GETCONFIG", Emp("Julio")))
        Assert.Equal({"10", "25", "10"}, {Config.Element("MaxAux").Value, Config.Element("ANNO").Value, Config.Element("ANALI").Value})
        Assert.Equal("10", U.Pedir("GETMAXAUX", Emp("Julio")))
        Assert.Equal("10", U.Pedir("GETMAXANALI", Emp("Julio")))
        Assert.Equal("ERROR:La empresa no existe", U.Pedir("GETTOTAL", "AÑO" & Emp("Nadie")))
    End Sub

    <Fact> Public Sub NotaDeLaEmpresa()
        U.CrearEmpresa("Taller")
        Assert.StartsWith("ERROR:", U.Pedir("LEERMEMORIA", "Taller"))
        U.Pedir("WRITEMEMORIA", "Nota de la empresa, línea 1" & Emp("Taller"))
        Assert.Equal("Nota de la empresa, línea 1", U.Pedir("LEERMEMORIA", "Taller"))
        U.Pedir("WRITEMEMORIA", "Corta" & Emp("Taller"))
        Assert.Equal("Corta", U.Pedir("LEERMEMORIA", "Taller"))
    End Sub

    <Fact> Public Sub InformacionJson()
        U.CrearEmpresa("Taller")
        U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>4300000001</CUENTA><TITULO>ZETA</TITULO>")
        U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>4300000002</CUENTA><TITULO>ACME</TITULO>")
        Dim Leer = Function() U.Pedir("GETINFO", "{""GetTotals"":[{""Key"":""AÑO"",""Empresa"":""Taller""}],""NSInfos"":[{""Empresa"":""Taller"",""Tabla"":""Planc"",""Filter"":""CUENTA LIKE 430000000*"",""Fields"":[""1"",""2""]}]}")
        Dim Json As String = Leer()
        Assert.Contains("""ErrorMsg"":""""", Json)
        Assert.Contains("""Key"":""AÑO"",""Value"":""25""", Json)
        Dim Registro = Regex.Match(Json, """RecordNumber"":(\d+),""Operation"":0,""Values"":\[""\d+"",""4300000002").Groups(1).Value
        Assert.Equal(2, Regex.Matches(Json, """RecordNumber""").Count)
        Assert.Equal("{""ErrorMsg"":""""", U.Pedir("SETINFO", "{""SetTotals"":[{""Empresa"":""Taller"",""Key"":""NIF"",""Value"":""B12345674""}],""NSInfos"":[{""Empresa"":""Taller"",""Tabla"":""PLANC"",""NSInfo"":" &
            "{""Records"":[{""RecordNumber"":" & Registro & ",""Operation"":0,""Values"":[""" & Registro & """,""4300000002"",""ACME SA""]}],""Fields"":[0,""1"",""2""]}}]}").Substring(0, 14))
        Assert.Contains("""ACME SA  ", Leer())
        Assert.Equal("B12345674", U.Pedir("GETTOTAL", "NIF" & Emp("Taller")).Trim)
    End Sub

    <Fact> Public Sub AjustesDelUsuario()
        Assert.Equal("", U.Pedir("GLOBALCONFIG", "Lineas"))
        Assert.Equal("", U.Pedir("WRITEGLOBALCONFIG", "Lineas" & vbTab & "150"))
        Assert.Equal("150", U.Pedir("GLOBALCONFIG", "Lineas"))
        Assert.Equal("Nada no existe", U.Pedir("GLOBALCONFIG", "Nada"))
        Dim Html As String = U.Pedir("LEERCONFIGHTML", "")
        Assert.StartsWith("<?xml", Html)
        Assert.Contains("<FUNCT>ConfiguracionHTML2</FUNCT>", Html)
        ' The form comes back as a menu of its own and is saved as the user's document.
        Dim Cuerpo = Html.Substring(Html.IndexOf("<NSMENU>") + 8).Replace("</NSMENU>", "")
        Assert.Contains("<VALOR>DARKRED</VALOR>", Cuerpo)
        Assert.Equal("OK", U.Pedir("NSMENU", Cuerpo.Replace("DARKRED", "NAVY")))
        Assert.Contains("<VALOR>NAVY</VALOR>", U.Pedir("LEERCONFIGHTML", ""))
        ' Output option 2 (PDF) is stored as 1; item 13 holds the lines per page.
        Dim Items = {"Pantalla=?0", "PDF=?1"}.Concat(Enumerable.Range(2, 11).Select(Function(I) "V" & I & "=x")).Concat({"Lineas=1.500"}).ToArray()
        U.CrearEmpresa("Taller")
        Assert.Equal("", Menu("ConfiguracionInformes2", "Taller", Items))
        Assert.Equal("1500", U.Pedir("GLOBALCONFIG", "Lineas"))
        Assert.Equal("1", U.Pedir("GLOBALCONFIG", "Salida"))
        Assert.Equal("", Menu("ConfiguracionCopias2", "Taller", "No=?0", "Si=?1"))
        Assert.Equal("2", U.Pedir("GLOBALCONFIG", "RestauraCopia"))
        ' A value longer than its place is cut there, and the next setting keeps its own.
        Assert.Equal("", U.Pedir("WRITEGLOBALCONFIG", "Lineas" & vbTab & "123456789"))
        Assert.Equal({"1234567", "2"}, {U.Pedir("GLOBALCONFIG", "Lineas"), U.Pedir("GLOBALCONFIG", "RestauraCopia")})
    End Sub

    <Fact> Public Sub CarpetasDeEmpresas()
        Assert.Equal("OK", Menu("201", "", "Raiz=", "Nombre=Grupo"))
        Assert.Equal("Error: Ya existe la carpeta: Grupo", Menu("201", "", "Raiz=", "Nombre=Grupo"))
        Assert.Equal("Error: Nombre de directorio no válido: ../x", Menu("201", "", "Raiz=", "Nombre=../x"))
        Assert.Equal("", U.Pedir("FIJARCARPETA", "00001" & vbTab & "Grupo"))
        Assert.EndsWith("\DATOS\Grupo\", U.Pedir("DATOSDIR", ""))
        U.CrearEmpresa("Tienda")
        U.CrearEmpresa("Almacen")
        Assert.True(File.Exists(Path.Combine(U.Datos, "Grupo", "Tienda.nst")))
        ' The new folder holds an empty company of its own.
        Assert.Equal({"", "Almacen", "Empresa vacia", "Tienda"}, Nombres(U.Pedir("LEEREMPRESAS", "")))
        Assert.Equal({"", "Almacen", "Empresa vacia", "Tienda"}, U.Pedir("GETEMPRESASPORCARPETA", "Grupo").Split(","c).OrderBy(Function(N) N))
        Assert.StartsWith("03,04,", U.Pedir("NUMEROSLIBRES", ""))
        Dim Capacidad = U.Pedir("CAPACIDADDEEMPRESAS", "x")
        Assert.Matches("0[12]" & vbTab & "Tienda" & vbTab & "\d+", Capacidad)
        Assert.Contains("Totales", Capacidad)
        Assert.Contains(">Tienda</a>", U.Pedir("LEEREMPRESASPORCARPETAS", "idx,fn,White,pag.aspx,F1,,1"))
        Assert.Equal({"Grupo"}, Nombres(U.Pedir("LEERCARPETAS", "")))
        Assert.Equal({"Grupo"}, Nombres(U.Pedir("LEERCARPETASSELVORIO", "")))
        Assert.Equal("Grupo,", U.Pedir("LEERCARPETASSELVORIO2", ""))
        ' A base folder (users of type 01 and 02) sits between DATOS and the chosen folder.
        Assert.Equal("", U.Pedir("CARPETA", ""))
        U.Pedir("FIJARCARPETABASE", "00001" & vbTab & "Grupo")
        Assert.Equal("Grupo", U.Pedir("CARPETA", ""))
        Assert.Equal("", Menu("202", "", "Carpeta="))
        Assert.Equal({"", "Almacen", "Empresa vacia", "Tienda"}, Nombres(U.Pedir("LEEREMPRESAS", "")))
    End Sub

    <Fact> Public Sub CopiarRenombrarMoverYBorrarEmpresas()
        U.CrearEmpresa("Taller")
        U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>5720000001</CUENTA><TITULO>BANCO</TITULO>")
        Assert.Equal("Taller Copia", Menu("20", "Taller", "Nombre=Taller Copia"))
        Assert.Equal("02", U.Pedir("GETTOTAL", "COMUN" & Emp("Taller Copia")))
        Assert.Contains("5720000001 BANCO", U.Pedir("BUSCARCUENTAS", Emp("Taller Copia") & "<CUENTAS>572</CUENTAS><NIVEL>?</NIVEL>"))
        Assert.Equal("Taller B", Menu("120", "Taller Copia", "Nombre=Taller B"))
        Assert.Equal("ERROR: Empresa ya existe", Menu("120", "Taller B", "Nombre=Taller"))
        Menu("201", "", "Raiz=", "Nombre=Otra")
        Assert.Equal("", Menu("121", "Taller B", "Carpeta=Otra"))
        Assert.Equal("NO", U.Pedir("EMPRESAEXISTS", "Taller B"))
        ' In its new folder the company takes the first free number.
        Assert.True(File.Exists(Path.Combine(U.Datos, "Otra", "PLANC01.NSD")))
        Dim Borrar = Function(Si As String) U.Pedir("NSMENU", "<CARPETA>Otra</CARPETA>" & Emp("Taller B") & "<FUNCT>4</FUNCT><ITEM>" &
            "<DESCRIPCION>Si</DESCRIPCION><VALOR>" & Si & "</VALOR><TIPO>31</TIPO><DESCRIPCION>No</DESCRIPCION><VALOR>" & (1 - CInt(Si)) & "</VALOR></ITEM>")
        Assert.Equal("ERROR Debe marcar SI para borrar la empresa", Borrar("0"))
        Assert.Equal("", Borrar("1"))
        Assert.False(File.Exists(Path.Combine(U.Datos, "Otra", "Taller B.nst")))
        Assert.False(File.Exists(Path.Combine(U.Datos, "Otra", "PLANC01.NSD")))
        ' Menus 11 and 100 check the company's two passwords.
        U.Pedir("PUTTOTAL", "PASSWORD1" & Emp("Taller") & "<VALOR>abcd</VALOR>")
        U.Pedir("PUTTOTAL", "PASSWORD2" & Emp("Taller") & "<VALOR>zz12</VALOR>")
        Assert.Equal("La clave no es válida", Menu("11", "", "Empresa=Taller", "Clave=abcx"))
        Assert.Equal("", Menu("11", "", "Empresa=Taller", "Clave=abcd"))
        Assert.Equal("ERROR La clave para acceder a la configuración no es válida", Menu("100", "Taller", "Empresa=Taller", "Clave=zz11"))
        Assert.Equal("", Menu("100", "Taller", "Empresa=Taller", "Clave=zz12"))
    End Sub

    Private Function DatosDeCuenta(Empresa As String, Cuenta As String, Nombre As String, Nif As String) As String
        Dim Campos = {"CUENTA=" & Cuenta, "NOMBRE=" & Nombre, "N.I.F.=" & Nif, "DOMICILIO=Calle Mayor 1", "CODIGO_POSTAL=28001", "POBLACION=Madrid",
            "PROVINCIA=Madrid", "RESERVADO_8=", "IMPORTE.347=0", "TELEFONO=911", "RESERVADO_11=", "RESERVADO_12=", "RESERVADO_13=", "RESERVADO_14=",
            "PAIS=ES", "DATOS_FISCALES=", "CUENTA_BANCARIA=", "RESERVADO_18=", "RESERVADO_19="}
        Return Menu("107", Empresa, Campos)
    End Function

    <Fact> Public Sub DatosAdicionalesYGlobales()
        ' Global data reads the companies of the folder named DATOS.
        U.Pedir("FIJARCARPETA", "00001" & vbTab & "DATOS")
        U.CrearEmpresa("Taller")
        For Each Cta In {"4300000001", "4300000002"}
            U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>" & Cta & "</CUENTA><TITULO>CLIENTE</TITULO>")
        Next
        Assert.Equal("OK", DatosDeCuenta("Taller", "4300000001", "ZETA SL", "B12345674"))
        Assert.Equal("OK", DatosDeCuenta("Taller", "4300000002", "ACME SA", "A58818501"))
        Dim Lista = Menu("66", "Taller", "Desde=4300000000", "Hasta=4309999999", "Ordenar=1", "Mascara=")
        Assert.True(Lista.IndexOf(">ACME SA<") < Lista.IndexOf(">ZETA SL<") AndAlso Lista.IndexOf(">ACME SA<") > 0)
        Assert.Contains(">Calle Mayor 1<", Lista)
        Assert.Equal("MSG:No hay datos", Menu("66", "Taller", "Desde=4000000000", "Hasta=4009999999", "Ordenar=0", "Mascara="))
        ' The chart's NIF now differs from the account data: the global data report names it.
        Assert.Equal("OK", U.Pedir("GRABARCAMPOSACUMULADOS", "4300000001#TITULO#ZETA~B99999999" & Emp("Taller")))
        Dim Informe = U.Pedir("CREARDATOSGLOBALES", "x")
        Assert.StartsWith("OK¬4300000001" & vbTab & "Hay diferencias de Nif entre plan y datos supletorios: Plan: B99999999 Datos: B12345674 ", Informe)
        Assert.EndsWith("Taller" & vbCrLf, Informe)
    End Sub

    <Fact> Public Sub EpigrafesYCodigosPostalesDeLasTablasComunes()
        ' VSNSN00 and CPNSN00 ship with the service and reach DatosComunes on first use.
        U.CrearEmpresa("Taller")
        Assert.StartsWith("501.1 Construcción completa reparación y conservación de edificaciones,641 ", Configuracion("LEETODOSEPIGRAFES|x", "Taller"))
        Assert.Equal("01~Sevilla~Sevilla~Sevilla~41091~", Configuracion("RELLENARDATOSEMPRESA|41001", "Taller"))
    End Sub

    <Fact> Public Sub ConfiguracionDeLaEmpresa()
        U.CrearEmpresa("Taller")
        Assert.Equal("OK", U.Pedir("NSMENU", Emp("Taller") & "<FUNCT>105</FUNCT><ITEM><DESCRIPCION>Referencia</DESCRIPCION><VALOR>1</VALOR><CLAVE>#REFERENCIA</CLAVE>" &
            "<DESCRIPCION>Ref</DESCRIPCION><VALOR>R-77</VALOR><CLAVE>#REF</CLAVE><DESCRIPCION>Otro</DESCRIPCION><VALOR>zz</VALOR></ITEM>"))
        Assert.Equal("1", U.Pedir("GETTOTAL", "REFERENCIA" & Emp("Taller")))
        Assert.Equal("R-77", U.Pedir("GETTOTAL", "REF" & Emp("Taller")).Trim)
        Assert.Equal("ERROR Verifique bien la estructura !", Menu("1005", "Taller", "N1=4", "N2=3", "N3=5", "N4=6", "N5=10"))
        Assert.Equal("OK", U.Pedir("NSMENU", Emp("Taller") & "<FUNCT>ConfiguracionGrabaConfig</FUNCT><ITEM><DESCRIPCION>Ref</DESCRIPCION><VALOR>R-88</VALOR><CLAVE>#REF</CLAVE></ITEM>"))
        Assert.Equal("R-88", U.Pedir("GETTOTAL", "REF" & Emp("Taller")).Trim)
        U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>5720000001</CUENTA><TITULO>BANCO</TITULO>")
        Assert.Equal("0" & vbTab & "5720000001" & vbTab & "BANCO" & vbCrLf, Menu("ConfiguracionGraficosCuentas2", "Taller", "Desde=570", "Hasta=579", "Nivel=0"))
        ' Links to other companies (10 rows), and the switch that turns them on.
        Assert.Contains(vbTab & "9~0~0~0" & vbTab, Configuracion("READENLACES|", "Taller"))
        Assert.Equal("OK", Configuracion("SAVEENLACES|0~Almacen~1~0~1", "Taller"))
        Assert.StartsWith("images/BT2/upload.png" & vbTab & "Almacen" & vbTab & "images/BT2/on_.png" & vbTab & "images/BT2/on_gris.png" & vbTab & "images/BT2/on_.png",
                          Configuracion("READENLACES|", "Taller"))
        Assert.Equal("", Configuracion("READENLAZADO|", "Taller"))
        Assert.Equal("OK", Configuracion("SAVEENLAZADO|", "Taller"))
        Assert.Equal("1", Configuracion("READENLAZADO|", "Taller"))
        ' With the link on, an entry still adds to its own company's totals. Entries are saved
        ' with the settings of user 00000.
        Dim Config = Path.Combine(Path.GetDirectoryName(U.Datos), "Config")
        File.Copy(Path.Combine(Config, "GLOBAL00001.NSF"), Path.Combine(Config, "GLOBAL00000.NSF"), True)
        U.CrearEmpresa("Almacen")
        Asiento("Taller", "15/03/25", "121")
        Assert.Equal({"121", "0"}, {"Taller", "Almacen"}.Select(Function(N) U.Pedir("GETTOTAL", "CARGOSA" & Emp(N))))
        ' Linked for entries too, an entry is posted to both companies, and deleting it takes it
        ' out of each one's totals once.
        Assert.Equal("OK", Configuracion("SAVEENLACES|0~Almacen~1~1~0", "Taller"))
        Asiento("Taller", "16/03/25", "50")
        Assert.Equal({"171", "50"}, {"Taller", "Almacen"}.Select(Function(N) U.Pedir("GETTOTAL", "CARGOSA" & Emp(N))))
        U.Pedir("ANULARASIENTO", Emp("Taller") & "<ASIENTO>000002</ASIENTO><FECHA>16/03/25</FECHA>")
        Assert.Equal({"121", "0"}, {"Taller", "Almacen"}.Select(Function(N) U.Pedir("GETTOTAL", "CARGOSA" & Emp(N))))
        Assert.Equal("", Configuracion("NADA|", "Taller"))
    End Sub

    <Fact> Public Sub EpigrafesYDireccionFiscal()
        U.CrearEmpresa("Taller")
        Assert.Equal("ERROR: No se puede grabar epigrafes sin Nif", Configuracion("GRABAEPIGRAFES|651 Comercio~P~1000~1", "Taller"))
        Dim Campos(27) As String
        Campos(1) = "Calle Sol 5" : Campos(2) = "Sevilla" : Campos(3) = "41001" : Campos(6) = "B12345674" : Campos(27) = "ZETA SOCIEDAD LIMITADA"
        Assert.Equal("OK", Configuracion("GRABATABEMPRESA|" & String.Join("~", Campos), "Taller"))
        Assert.Equal("B12345674", U.Pedir("GETTOTAL", "NIF" & Emp("Taller")).Trim)
        Dim Leido = Configuracion("LEETABEMPRESA|B12345674", "Taller").Split(CChar(vbTab))
        Assert.Equal({"Calle Sol 5", "Sevilla", "41001", "B12345674", "~ZETA SOCIEDAD LIMITADA"}, {Leido(1), Leido(2), Leido(3), Leido(6), Leido(27)})
        Assert.Equal("OK", Configuracion("GRABAEPIGRAFES|651 Comercio~P~1000~1", "Taller"))
        Dim Epigrafe = Configuracion("LEEEPIGRAFES|", "Taller").Split(CChar(vbTab))
        Assert.Equal({"1", "651", "6", "P", "1000,00", "S"}, Epigrafe.Take(6).Select(Function(C) C.Trim))
        Assert.Equal("OK", Configuracion("BORRAEPIGRAFE|" & Epigrafe(7).Trim, "Taller"))
        Assert.Equal("", Configuracion("LEEEPIGRAFES|", "Taller"))
    End Sub

    <Fact> Public Sub CambioDeAño()
        U.CrearEmpresa("Taller")
        Asiento("Taller", "15/03/25", "100")
        Assert.Equal("ERROR:Debe marcar la casilla confirmar", Configuracion("MODIFICARAÑO|a~b~c~26~0", "Taller"))
        Assert.Equal("OK", Configuracion("MODIFICARAÑO|a~b~c~26~1", "Taller"))
        Assert.Equal("26", U.Pedir("GETTOTAL", "AÑO" & Emp("Taller")))
        Dim Fila = XElement.Parse(U.Pedir("LEERDIARIO", Emp("Taller") & "<ASIENTO>000001</ASIENTO><FECHA>15/03/26</FECHA><SALIDA>1</SALIDA>")).Descendants("Row").First()
        Assert.Equal("15/03/26", Fila.Attribute("C3").Value)
        Assert.Equal("OK", Menu("ConfiguracionModificaAño2", "Taller", "a=1", "b=1", "c=1", "Año=25", "Confirmar=1"))
        Assert.Equal("25", U.Pedir("GETTOTAL", "AÑO" & Emp("Taller")))
    End Sub

    <Fact> Public Sub EmpresasRelacionadas()
        For Each Nombre In {"Tienda", "Almacen", "Oficina"}
            U.CrearEmpresa(Nombre)
        Next
        Assert.Equal("", U.Pedir("GRABAREMPRESARELACIONADA", "Almacen" & vbTab & "B11111111" & Emp("Tienda")))
        Assert.Equal("Almacen" & vbTab & "B11111111|Tienda" & vbTab & "Tienda|", U.Pedir("EMPRESASRELACIONADAS", Emp("Almacen")))
        U.Pedir("GRABAREMPRESARELACIONADA", "Oficina" & vbTab & "B22222222" & Emp("Tienda"))
        ' Removing one empties its slot: every company left keeps the list without it.
        Assert.Equal("", U.Pedir("BORRAREMPRESARELACIONADA", "Almacen" & Emp("Tienda")))
        For Each Nombre In {"Tienda", "Oficina"}
            Assert.Equal("Tienda" & vbTab & "Tienda|Oficina" & vbTab & "B22222222|", U.Pedir("EMPRESASRELACIONADAS", Emp(Nombre)))
        Next
        U.Pedir("PUTTOTAL", Emp("Tienda") & "<CLAVE>EMPRESA PROXIMA</CLAVE><VALOR>Oficina</VALOR>")
        Assert.Equal("Oficina", U.Pedir("EMPRESARELACIONADA", "Tienda,2" & Emp("Tienda")))
        Assert.Equal("", U.Pedir("EMPRESARELACIONADA", "Tienda,1" & Emp("Tienda")))
    End Sub

    <Fact> Public Sub AltaDeUsuario()
        Assert.Equal("", U.Pedir("ALTAUSUARIO", "<USEDIR>990001</USEDIR>"))
        For Each Carpeta In {"DATOS/DATOS", "Global", "Modelo"}
            Assert.True(Directory.Exists(Path.Combine(Usuario.Raiz, "99", "00", "01", Carpeta)), Carpeta)
        Next
    End Sub

    <Fact> Public Sub EmpresaDePruebas()
        Assert.Equal("Empresa de Pruebas", Menu("EmpresaPruebas", "", "Año=25", "IVA=0", "Tipo=01=21", "Plan=1", "Facturas=6"))
        Dim Stats = U.Pedir("STATS", Emp("Empresa de Pruebas")).Split("|"c)
        Assert.Equal("25", Stats(0))
        Assert.True(CDbl(Stats(1)) > 0)
        Assert.Equal(-CDbl(Stats(1)), CDbl(Stats(2)))
        Assert.Contains("4300000", U.Pedir("LEERDIARIO", Emp("Empresa de Pruebas") & "<ASIENTO>000001</ASIENTO><FECHA>02/01/25</FECHA><SALIDA>1</SALIDA>"))
    End Sub

    <Fact> Public Sub CamposDelPlan()
        U.CrearEmpresa("Taller")
        U.Pedir("CREARCTA", Emp("Taller") & "<CUENTA>5720000001</CUENTA><TITULO>BANCO</TITULO>")
        Assert.Equal("OK", U.Pedir("GRABARCAMPOSACUMULADOS", "5720000001#TITULO#BANCO SANTANDER~B12345674" & Emp("Taller")))
        Assert.Contains("5720000001 BANCO SANTANDER", U.Pedir("BUSCARCUENTAS", Emp("Taller") & "<CUENTAS>572</CUENTAS><NIVEL>?</NIVEL>"))
        Assert.Equal("ERROR: El formato no es correcto", U.Pedir("GRABARCAMPOSACUMULADOS", "5720000001" & Emp("Taller")))
    End Sub

    <Fact> Public Sub LicenciaYRegistro()
        Assert.Equal("", U.Pedir("ISSERIALGOOD", "ABCD-EFGH-IJKL"))
        Assert.Equal("", U.Pedir("ISSERIALGOOD", "1234"))
        Assert.Equal("", U.Pedir("CHECKSERIAL", "123456|000000"))
        Assert.Equal("", Menu("IsSerialGood", "", "Serie=ABCD-EFGH-IJKL"))
        Assert.Equal("NO", U.Pedir("CHECKCLAVEIP", "<CLAVEIP>abcdef</CLAVEIP>"))
        Assert.Equal("", U.Pedir("READCLAVEIP", ""))
        Assert.Equal("valor1", U.Pedir("WRITEREG", "<CLAVE>PruebaA1,valor1</CLAVE>"))
        Assert.Equal("valor1", U.Pedir("READREG", "<CLAVE>PruebaA1</CLAVE>"))
    End Sub
End Class
