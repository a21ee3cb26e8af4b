Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

' VAT types and books, mismatch checks, withholdings, form 347, the inspection book, NIF
' checks and account nature. The reading tests share one company (Libro) whose entries are:
' 1 F1 to 4300000001, base 100 type 01 (21%); 2 F2 to 4300000002, base 200 type 02 (10%);
' 3 P1 from 4000000001, base 50 type 01; 4 F3 to 4300000001, base 300 type 05 (21% + 5,2% R.E.);
' 5 a sale with a 477 line and no VAT record; 6 an unbalanced entry; 7 a lawyer's bill with a
' withholding of key G; 8 a rent with a withholding of key R. Tests that change data use their own.
<Collection("Servicio")>
Public Class IvaTests
    Private Shared ReadOnly Compartido As New Lazy(Of Usuario)(AddressOf Preparar)

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
    End Sub

    Private Shared ReadOnly Property Libro As Usuario
        Get
            Return Compartido.Value
        End Get
    End Property

    Private Shared Function Preparar() As Usuario
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Pedir(U, "CREARCTA", "<CUENTA>4300000001</CUENTA><TITULO>CLIENTE UNO</TITULO>")
        Factura(U, "15/03/25", "4300000001", "B12345674", "F1", 100, "01", 21)
        Factura(U, "20/03/25", "4300000002", "12345678Z", "F2", 200, "02", 20)
        Asiento(U, "21/03/25", Apunte("6000000001", "D", 50) & Apunte("4720000021", "D", 10.5) & Apunte("4000000001", "H", 60.5) & Iva("4000000001", "A58818501", "P1", "21/03/25", 50, "01", "4720000021"))
        Factura(U, "22/04/25", "4300000001", "B12345674", "F3", 300, "05", 78.6)
        Asiento(U, "10/05/25", Apunte("4300000003", "D", 121) & Apunte("7000000001", "H", 100) & Apunte("4770000021", "H", 21))
        Asiento(U, "11/05/25", Apunte("5720000001", "D", 50) & Apunte("7000000001", "H", 40))
        Asiento(U, "12/05/25", Apunte("6230000001", "D", 1000) & Apunte("4720000021", "D", 210) & Apunte("4751000001", "H", 150) & Apunte("4100000001", "H", 1060) &
                Iva("4100000001", "12345678Z", "A1", "12/05/25", 1000, "01", "4720000021") & Retencion("4100000001", "A1", "12/05/25", 1000, "G", "000007", "4751000001", 15, 150))
        Asiento(U, "01/06/25", Apunte("6210000001", "D", 500) & Apunte("4751000002", "H", 95) & Apunte("4100000002", "H", 405) &
                Retencion("4100000002", "R1", "01/06/25", 500, "R", "000008", "4751000002", 19, 95))
        Assert.Equal("OK", Menu(U, "LNaturalezaCuentasGrabarNaturalezaCuentas", "", "7000000001", "I01 Ingresos"))
        Return U
    End Function

    ''' <summary>A request with the company after its first text, as most commands read it.</summary>
    Private Shared Function Pedir(U As Usuario, Comando As String, Texto As String) As String
        Dim P As Integer = Texto.IndexOf("<"c)
        Const E As String = "<EMPRESA>Taller</EMPRESA>"
        Return U.Pedir(Comando, If(P < 0, Texto & E, Texto.Insert(P, E)))
    End Function

    ''' <summary>An NSMENU request; a value "*1" is a checked option (type 31).</summary>
    Private Shared Function Menu(U As Usuario, Funct As String, Oculto As String, ParamArray Valores As String()) As String
        Dim X As String = ""
        For I As Integer = 0 To Valores.Length - 1
            Dim Opcion As Boolean = Valores(I).Length = 2 AndAlso Valores(I).StartsWith("*")
            X &= "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & New XText(If(Opcion, Valores(I).Substring(1), Valores(I))).ToString() & "</VALOR><TIPO>" & If(Opcion, "31", "0") & "</TIPO>"
        Next
        Return U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><TITULO>T</TITULO><HIDDEN>" & Oculto & "</HIDDEN><FUNCT>" & Funct & "</FUNCT><ITEM>" & X & "</ITEM>")
    End Function

    Private Shared Function Apunte(Cuenta As String, Tipo As String, Importe As Double) As String
        Return "<APUNTE CUENTA=""" & Cuenta & """ DESCRIPCION=""Fra"" TIPO=""" & Tipo & """ IMPORTE=""" & Importe.ToString(CultureInfo.InvariantCulture) & """/>"
    End Function

    Private Shared Function Iva(Cuenta As String, Nif As String, Fra As String, Fecha As String, Base As Double, Tipo As String, CuentaIva As String) As String
        Return "<IVA CUENTA=""" & Cuenta & """ NIF=""" & Nif & """ FACTURA=""" & Fra & """ FECHA_FRA=""" & Fecha & """ BASE=""" & Base & """ TIPO=""" & Tipo & """ CTA_IVA=""" & CuentaIva & """ ORDEN=""(AUTO)""/>"
    End Function

    Private Shared Function Retencion(Cuenta As String, Fra As String, Fecha As String, Base As Double, Clave As String, Doc As String, CuentaRet As String, Tipo As Double, Importe As Double) As String
        Return "<RETENCIONES CODIGO=""" & Cuenta & """ NOMBRE=""PROFESIONAL"" FACTURA=""" & Fra & """ BASE=""" & Base & """ CLAVE=""" & Clave & """ DOC=""" & Doc & """ CTA_RET=""" & CuentaRet &
            """ FECHA_FACTURA=""" & Fecha & """ TIPO_RET=""" & Tipo & """ RETENCION=""" & Importe & """ FECHA_RETENCIONES=""" & Fecha & """/>"
    End Function

    Private Shared Sub Asiento(U As Usuario, Fecha As String, Apuntes As String)
        Assert.StartsWith("OK", Pedir(U, "GRABARASIENTO", "<ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" & Apuntes & "</ASIENTO>"))
    End Sub

    ''' <summary>A sale: customer debit, income and output VAT credits, and its VAT record.</summary>
    Private Shared Sub Factura(U As Usuario, Fecha As String, Cliente As String, Nif As String, Fra As String, Base As Double, Tipo As String, Cuota As Double)
        Asiento(U, Fecha, Apunte(Cliente, "D", Base + Cuota) & Apunte("7000000001", "H", Base) & Apunte("4770000021", "H", Cuota) & Iva(Cliente, Nif, Fra, Fecha, Base, Tipo, "4770000021"))
    End Sub

    ''' <summary>A report's text without its markup, blanks collapsed.</summary>
    Private Shared Function Texto(Html As String) As String
        Return Regex.Replace(Regex.Replace(Html, "<[^>]*>", " "), "\s+", " ")
    End Function

    Private Shared Function Filas(T As String) As String()()
        Return T.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(F) F.Split(CChar(vbTab))).ToArray()
    End Function

    <Fact> Public Sub TiposDeIvaIncluidos()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Dim Tipos = XElement.Parse(Pedir(U, "LEERTIPOSIVA", "<X/>")).Elements("TIVA").Select(Function(T) T.Value).ToList()
        Assert.Equal("01 IVA GENERAL=21,00", Tipos(0))
        Assert.Equal("05 GENERAL CON R.E. 21,00+5,20=26,20", Tipos(4))
        Dim Clip = Pedir(U, "CLIPTIPOSIVA", "").Split({vbCr}, StringSplitOptions.RemoveEmptyEntries)
        ' Every code from 01 to 300 (U0) once.
        Assert.Equal(300, Clip.Select(Function(L) L.Split(CChar(vbTab))(0)).Distinct().Count())
        Assert.Equal("02 " & vbTab & "IVA REDUCIDO" & vbTab & "10,00" & vbTab & "0,00", Clip(1).Substring(0, 27))
    End Sub

    <Fact> Public Sub GrabarTiposDeIvaPorEmpresa()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        ' From here on the company keeps its own copy of the types.
        Assert.Equal("", U.Pedir("TIPOIVAPOREMPRESA", "1<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("OK", Pedir(U, "WSIVAIGIC", "GRABARLOSTIPOSIVA|08 @~IVA ESPECIAL@~7@~0@~@~"))
        Assert.Contains("08 @~IVA ESPECIAL@~7,00@~0,00@~@~", Pedir(U, "WSIVAIGIC", "EDITARLOSTIPOSIVA|X"))
        ' A code past the stored records is saved too, and an accented name keeps its 21 bytes.
        Assert.Equal("OK", Pedir(U, "WSIVAIGIC", "GRABARLOSTIPOSIVA|U0 @~IVA AÑADIDO@~5@~0@~@~"))
        Assert.Contains("U0 @~IVA AÑADIDO@~5,00@~0,00@~@~", Pedir(U, "WSIVAIGIC", "EDITARLOSTIPOSIVA|X"))
        Assert.Equal(300, Pedir(U, "CLIPTIPOSIVA", "").Split({vbCr}, StringSplitOptions.RemoveEmptyEntries).Select(Function(L) L.Split(CChar(vbTab))(0)).Distinct().Count())
        Assert.Equal("", Pedir(U, "WSIVAIGIC", "OTRA|X"))
        Factura(U, "15/03/25", "4300000001", "B12345674", "E1", 100, "08", 7)
        Assert.Contains(" 100,00 08 7,00 7,00 107,00 ", Texto(Menu(U, "9", "", "01/01/25", "31/12/25", "", "", "Libro", "", "", "0")))
        ' GRABARTIPOSIVA rewrites the shared file from its first record.
        Assert.Equal("", Pedir(U, "GRABARTIPOSIVA", "<TIPO NUM=""1"" DES=""NORMAL"" IVA=""21"" RE=""5.2""/>"))
        ' The shorter list leaves none of the earlier types behind.
        Assert.Equal({"01 NORMAL 21,00+5,20=26,20"}, XElement.Parse(U.Pedir("LEERTIPOSIVA", "<X/>")).Elements("TIVA").Select(Function(T) T.Value))
        Assert.StartsWith("01 " & vbTab & "IVA GENERAL" & vbTab, Pedir(U, "CLIPTIPOSIVA", ""))
    End Sub

    <Fact> Public Sub LibrosDeIvaYTotales()
        Dim Emitidas = Texto(Menu(Libro, "9", "", "01/01/25", "31/12/25", "", "", "Libro", "", "", "0"))
        Assert.Contains("IVA GENERAL 100,00 01 21,00 0 21,00 0 121,00", Emitidas)
        Assert.Contains("GENERAL CON R.E. 300,00 05 21,00 5,20 63,00 15,60 378,60", Emitidas)
        Assert.Contains("Totales 600,00 5,20 104,00 15,60 719,60", Emitidas)
        Assert.Contains("Totales 200,00 0 20,00 0 220,00", Texto(Menu(Libro, "9", "", "01/01/25", "31/12/25", "02", "02", "Libro", "", "", "0")))
        Assert.Contains("Totales 1.050,00 0 220,50 0 1.270,50", Texto(Menu(Libro, "10", "", "01/01/25", "31/12/25", "", "", "Libro", "", "", "0")))
        Assert.Equal("MSG:No se encontraron datos", Menu(Libro, "9", "", "01/01/26", "31/12/26", "", "", "Libro", "", "", "0"))
        Dim Acumulados = Texto(Menu(Libro, "110", "", "01/01/25", "31/12/25", "", "", "0", "0"))
        Assert.Contains("Total Repercutido 600,00 104,00 15,60 719,60", Acumulados)
        Assert.Contains("Total Soportado 1.050,00 220,50 0 1.270,50", Acumulados)
        Assert.Contains("Diferencia -450,00 -116,50 15,60 -550,90", Acumulados)
    End Sub

    <Fact> Public Sub ConsultasDelLibroDeIva()
        Dim Lineas = Filas(Pedir(Libro, "LEERLIBROIVA", "<SRTC>r</SRTC><DESDEFECHA>01/01/25</DESDEFECHA><HASTAFECHA>31/12/25</HASTAFECHA>"))
        Assert.Equal({"F1", "F2", "F3"}, Lineas.Select(Function(L) L(3)))
        Assert.Equal({"121", "220", "378,6"}, Lineas.Select(Function(L) L(14)))
        Assert.StartsWith("CLIENTE/PROVEEDOR-20-10" & vbTab & "NOMBRE-54-40", Pedir(Libro, "CABECERASIVA", "X"))
        Assert.Contains("CLIENTE UNO B12345674 F3 300,00 05 21,00 5,20 63,00 15,60 378,60 R", Texto(Pedir(Libro, "LEERIVAENLACE", "22/04/25|000004")))
        Assert.Contains("SIN DATOS", Pedir(Libro, "LEERIVAENLACE", "10/05/25|000005"))
        Assert.StartsWith("ERROR", Pedir(Libro, "LEERIVAENLACE", "4300000001"))
        Dim Registro = Pedir(Libro, "LIBROIVA", "BUSCAREGISTROIVA|4300000001~F3~22/04/25").Split(CChar(vbLf))(1).Split(CChar(vbTab))
        Assert.Equal({"4300000001", "300", "05", "000004"}, {Registro(0), Registro(4), Registro(5), Registro(7)})
    End Sub

    <Fact> Public Sub AltaEdicionYBajaEnElLibroDeIva()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Factura(U, "15/03/25", "4300000001", "B12345674", "F1", 100, "01", 21)
        Dim Consulta = Function(Libro As String) Filas(Menu(U, "LibroIvaConsultarlibro", "", Libro, "0", "9999999999", "01/01/25", "31/12/25", "0000000000", "9999999999", "01/01/25", "31/12/25"))
        ' A new received invoice with order 0000000000 takes the next order number of its book.
        Assert.Equal("OK", Menu(U, "LibroIvaGrabarRegistro", "#0", "4000000002", "PROVEEDOR2", "B12345674", "P2", "80", "02", "0", "000005", "4720000010", "S", "25/03/25", "0000000000", "10", "0", "88", "8", "0", "", "25/03/25"))
        Dim Recibida = Consulta("Recibidas (S)").Single()
        Assert.Equal({"4000000002", "P2", "80", "0000000001"}, {Recibida(0), Recibida(3), Recibida(4), Recibida(11)})
        ' An edit sends every field back; the base keeps all its digits.
        Dim Campos = Consulta("Emitidas (R)").Single().Take(53).ToArray()
        Campos(4) = "250"
        Assert.Equal("OK", Menu(U, "LibroIvaGrabarRegistro", "#1", Campos))
        Assert.Equal("250", Consulta("Emitidas (R)").Single()(4))
        Assert.Equal("OK", Menu(U, "LibroIvaEliminarRegistro2", "#1", "x"))
        Assert.Empty(Consulta("Emitidas (R)"))
    End Sub

    <Fact> Public Sub DescuadresEntreDiarioYLibro()
        Assert.Equal("4770000021" & vbTab & "10/05/25" & vbTab & "000005" & vbTab & "Fra" & vbTab & "-21" & vbTab & "0" & vbTab & "No existe el apunte de Iva/Igic" & vbCrLf,
                     Pedir(Libro, "LIBROIVADESCUADRES", "0"))
        Assert.Equal("000" & vbTab & "10,00" & vbCrLf, Pedir(Libro, "LIBROIVADESCUADRES", "9"))
        Assert.Equal("OK", Pedir(Libro, "LIBROIVADESCUADRES", "5"))
        Assert.Equal("ERROR", Pedir(Libro, "LIBROIVADESCUADRES", "7"))
        Assert.StartsWith("_4300000003", Pedir(Libro, "LIBROIVADESCUADRESPROV", "430#0"))
        Assert.Equal("OK", Pedir(Libro, "LIBROIVADESCUADRESPROV", "4300000001#0"))
        Assert.Equal("ERROR", Pedir(Libro, "LIBROIVADESCUADRESPROV", "430"))
        Dim Busqueda = Pedir(Libro, "MENUBUSCARDESCUADRES", "01/01/25#1#1#0#0#0")
        Assert.Contains("10/05/25" & vbTab & "000005" & vbTab & vbTab & "0,00" & vbTab & "Apunte IVA/IGIC inexistente", Busqueda)
        Assert.Contains("11/05/25" & vbTab & "000006" & vbTab & vbTab & "10" & vbTab & "Asiento descuadrado", Busqueda)
        ' The search starts at the date given.
        Busqueda = Pedir(Libro, "MENUBUSCARDESCUADRES", "11/05/25#1#1#0#0#0")
        Assert.Contains("11/05/25" & vbTab & "000006", Busqueda)
        Assert.DoesNotContain("10/05/25", Busqueda)
        Assert.Equal("11/05/25" & vbTab & "000006" & vbTab & "10" & vbCrLf, Menu(Libro, "270", "", "01/01/25", "0", "0", "0", "0", "0"))
        Assert.Equal("MSG Fecha no válida", Menu(Libro, "270", "", "xx", "0", "0", "0", "0", "0"))
        Assert.Contains("4770000021" & vbTab & "10/05/25" & vbTab & "000005" & vbTab & "-21" & vbTab & "No tiene equivalencia en el libro de IVA/IGIC", Pedir(Libro, "DESCUADRESPORCUENTAIVAYTIPO", "4770000021#01#R"))
    End Sub

    <Fact> Public Sub CrearRegistrosDeIvaQueFaltan()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Asiento(U, "10/05/25", Apunte("4300000003", "D", 121) & Apunte("7000000001", "H", 100) & Apunte("4770000021", "H", 21))
        Asiento(U, "11/05/25", Apunte("4300000004", "D", 50) & Apunte("7000000001", "H", 50))
        Assert.Equal("OK", Pedir(U, "CREARIVAINEXISTENTES", "X" & vbTab & "10/05/25" & vbTab & "000001"))
        ' The rate comes from quota over base, matched to the type file: 21% is type 01.
        Dim Creado = Filas(Menu(U, "LibroIvaConsultarlibro", "", "(R)", "0", "9999999999", "01/01/25", "31/12/25", "0000000000", "9999999999", "01/01/25", "31/12/25")).Single()
        Assert.Equal({"4300000003", "100", "01", "000001", "21", "121"}, {Creado(0), Creado(4), Creado(5), Creado(7), Creado(12), Creado(14)})
        ' A zero-rate record for an entry with no VAT: accounts, type, then code, account, date, entry and amount.
        Assert.Equal("OK", Pedir(U, "CREARIVACERO", "4720000000#4770000000#04#R" & vbTab & "4300000004" & vbTab & "11/05/25" & vbTab & "000002" & vbTab & "-50"))
        Dim Cero = Filas(Menu(U, "LibroIvaConsultarlibro", "", "(R)", "0", "9999999999", "01/01/25", "31/12/25", "0000000000", "9999999999", "01/01/25", "31/12/25"))(1)
        Assert.Equal({"4300000004", "50", "04", "000002", "4770000000", "0", "50"}, {Cero(0), Cero(4), Cero(5), Cero(7), Cero(8), Cero(12), Cero(14)})
        Assert.Equal("ERROR", Pedir(U, "CREARIVACERO", "4720000000#4770000000#04"))
    End Sub

    <Fact> Public Sub LibroDeRetenciones()
        Dim Libros = Filas(Menu(Libro, "LRetencionesConsultaLibroRetenciones", "", "0", "9999999999", "01/01/25", "31/12/25", "TODAS LAS CLAVES"))
        Assert.Equal({"4100000001~A1~12/05/25~000007~1~", "4100000002~R1~01/06/25~000008~2~"}, Libros.Select(Function(L) L(0)))
        Assert.Equal({"1000", "G", "4751000001", "15", "150"}, {Libros(0)(5), Libros(0)(6), Libros(0)(8), Libros(0)(12), Libros(0)(23)})
        Assert.Single(Filas(Menu(Libro, "LRetencionesConsultaLibroRetenciones", "", "0", "9999999999", "01/01/25", "31/12/25", "R-Arrendamientos")))
        Assert.StartsWith("CLIENTE/PROVEEDOR-20-10" & vbTab & "NOMBRE-54-40", Pedir(Libro, "CABECERASRETENCION", "X"))
        Assert.Equal("4100000002", Pedir(Libro, "BUSCAREGISTRORETENCION", "4100000002~R1~01/06/25~000008~2~").Split(CChar(vbLf))(1).Split(CChar(vbTab))(0))
        Assert.Equal("Clave G" & vbTab & "1000" & vbTab & "15" & vbTab & "150" & vbTab & "0" & vbLf & vbLf & "Clave R" & vbTab & "500" & vbTab & "19" & vbTab & "95" & vbTab & "0",
                     Menu(Libro, "LRetencionesInformeAcumulados", "", "", "1", "12").Split({vbLf & vbLf & vbLf}, StringSplitOptions.None)(0))
        Assert.Contains("TOTAL" & vbTab & "500", Menu(Libro, "LRetencionesInformeAcumulados", "", "R", "6", "6"))
    End Sub

    <Fact> Public Sub ClavesDeRetencionYCotejo()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Asiento(U, "12/05/25", Apunte("6230000001", "D", 1000) & Apunte("4751000001", "H", 150) & Apunte("4100000001", "H", 850) &
                Retencion("4100000001", "A1", "12/05/25", 1000, "G", "000001", "4751000001", 15, 150))
        Asiento(U, "13/05/25", Apunte("6230000001", "D", 100) & Apunte("4751000001", "H", 15) & Apunte("4100000001", "H", 85))
        ' Key G (7) takes two accounts and a range; key R (16) one account.
        Assert.Equal("OK", Menu(U, "LRetencionesConfigGrabaRetenciones", "7", "", "4751000003", "", "4751000004", "", "4751000010", "4751000019"))
        Assert.Equal("4751000003,4751000004,4751000010:4751000019", Pedir(U, "GETCLAVERETENCIONES", "7"))
        Assert.Contains("7" & vbTab & "Clave G. Profesionales" & vbTab & "4751000003,4751000004,4751000010:4751000019", Pedir(U, "LEERCONFIGURACIONRETENCIONES", "X"))
        Assert.Equal("OK", Menu(U, "LNaturalezaCuentasConfigGrabaNaturaleza", "8", "", "4751", "", "", ""))
        ' Entry 2 is not in the book, and 4751000001 is no account of key G.
        Assert.Equal("Revise apuntes inexistentes" & vbLf & vbTab & "13/05/25" & vbTab & "000002" & vbTab & vbLf & vbLf & vbLf & vbLf & vbLf &
                     "Revise Cuenta de retencion y clave asignada" & vbLf & "Cuenta no coincide con la clave seleccionada." & vbLf & vbTab & "12/05/25" & vbTab & "000001" & vbTab & "Cuenta Libro: 4751000001 Clave Libro: G" & vbLf & vbLf,
                     U.Pedir("COTEJARRETENCIONES", "<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("OK", Pedir(U, "BORRARCLAVERETENCIONES", "7"))
        Assert.Equal("", Pedir(U, "GETCLAVERETENCIONES", "7"))
        Assert.StartsWith("A-Empleados por cuenta ajena,B-", Pedir(U, "GETCLAVESRETENCIONES", "X"))
        Assert.Equal(",G01-Actividades profesionales  tipo general,G02-Actividades profesionales  tipo reducido por inicio de actividad", Pedir(U, "GETSUBCLAVERETENCIONES", "G"))
        Assert.Equal("", Pedir(U, "GETSUBCLAVERETENCIONES", "A"))
    End Sub

    <Fact> Public Sub Modelo347()
        Assert.Equal("", Menu(Libro, "300", "", "100"))
        Dim Informe = Texto(Menu(Libro, "301", "", "100", "*"))
        ' Bases above 100 by account; the last account of the book (4300000002) is counted too.
        Assert.Contains("4100000001 Cuenta sin Titulo 1.000,00 4300000001 CLIENTE UNO 400,00 4300000002 Cuenta sin Titulo 200,00 ", Informe)
        Assert.DoesNotContain("4000000001", Informe)
        Assert.DoesNotContain("4100000001", Texto(Menu(Libro, "301", "", "100", "43")))
        Assert.Equal("", Menu(Libro, "NS347Informe347", "", "347", "0"))
        Assert.StartsWith("ERROR", Menu(Libro, "NS347UltimoInforme347", "", "347", "0"))
    End Sub

    <Fact> Public Sub LibroDeRequerimientosYComprobacionDeNif()
        Dim Resumen = Pedir(Libro, "RESUMENLIBROREQUERIMIENTOS", "X")
        Assert.StartsWith("INGRESOS INTEGROS", Resumen)
        Assert.Contains("Total ingresos computables [(171)a(179)].Actividad" & vbTab & "180" & vbTab & "740", Resumen)
        Dim Recibidas = Pedir(Libro, "CREARLIBROREQUERIMIENTOS", "1~25~B87654321").Split({"/~/"}, StringSplitOptions.None)
        Assert.StartsWith("Ejercicio;Periodo;", Recibidas(0))
        Assert.Contains("2025;;;;;F1;6230000001;1000;12/05/25;12/05/25;A1;;;;;02;ES;12345678Z;Cuenta sin Titulo;;;;;;;1210;1000;21;210;210;0;0;;;;;15;150;", Recibidas(1))
        Assert.Contains("2025;;;;;F1;I01;100;15/03/25;15/03/25;;F1;;02;ES;B12345674;CLIENTE UNO;;;;121;100;21;21;0;0;;;;;0;0;", Pedir(Libro, "CREARLIBROREQUERIMIENTOS", "0~25~B87654321"))
        Assert.StartsWith("ERROR", Pedir(Libro, "CREARLIBROREQUERIMIENTOS", "X~25~B87654321"))
        Assert.Equal("", Pedir(Libro, "COMPROBARNIF", "12345678Z"))
        Assert.Equal("ERROR: NIF INCORRECTO", Pedir(Libro, "COMPROBARNIF", "12345678A"))
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Datos(U, "4300000001", "CLIENTE UNO SL", "B12345674")
        Datos(U, "4300000002", "CLIENTE DOS", "12345678A")
        Assert.Equal("12345678A      " & vbTab & "CLIENTE DOS" & vbTab & "Incorrecto" & vbTab & "NO IDENTIFICADO" & vbCrLf & "B12345674      " & vbTab & "CLIENTE UNO SL" & vbTab & "Correcto" & vbTab & "NO IDENTIFICADO" & vbCrLf,
                     Pedir(U, "INFORMECOMPROBACION", "0"))
        Assert.Equal({"4300000002", "4300000001"}, Filas(Pedir(U, "INFORMECOMPROBACION", "1")).Select(Function(F) F(0)))
    End Sub

    ''' <summary>The account's fiscal data through menu 107, which also files the NIF globally.</summary>
    Friend Shared Sub Datos(U As Usuario, Cuenta As String, Nombre As String, Nif As String)
        Pedir(U, "CREARCTA", "<CUENTA>" & Cuenta & "</CUENTA><TITULO>" & Nombre & "</TITULO>")
        Dim Campos = {"CUENTA", "NOMBRE", "N.I.F.", "DOMICILIO", "CODIGO_POSTAL", "POBLACION", "PROVINCIA", "RESERVADO_8", "IMPORTE.347", "TELEFONO", "RESERVADO_11", "RESERVADO_12", "RESERVADO_13", "RESERVADO_14", "PAIS", "DATOS_FISCALES", "CUENTA_BANCARIA", "RESERVADO_18", "RESERVADO_19"}
        Dim Valores = Campos.Select(Function(C) If(C = "CUENTA", Cuenta, If(C = "NOMBRE", Nombre, If(C = "N.I.F.", Nif, If(C = "IMPORTE.347", "0", ""))))).ToArray()
        Assert.Equal("OK", U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>107</FUNCT><ITEM>" & String.Concat(Campos.Select(Function(C, I) "<DESCRIPCION>" & C & "</DESCRIPCION><VALOR>" & Valores(I) & "</VALOR><TIPO>0</TIPO>")) & "</ITEM>"))
    End Sub

    <Fact> Public Sub NaturalezaDeLasCuentas()
        Dim U As New Usuario()
        U.CrearEmpresa("Taller")
        Asiento(U, "12/05/25", Apunte("6230000001", "D", 1000) & Apunte("4751000001", "H", 150) & Apunte("7000000001", "H", 850))
        Assert.StartsWith("I01 Ingresos de explotación,IX1 ", Pedir(U, "GETCONCEPTOSNATURALEZA", "0"))
        Assert.StartsWith("GX1 Consumos de explotación.,", Pedir(U, "GETCONCEPTOSNATURALEZA", "1"))
        Assert.StartsWith("A-Empleados", Pedir(U, "GETCONCEPTOSNATURALEZA", "2"))
        Assert.Equal("OK", Menu(U, "LNaturalezaCuentasGrabarNaturalezaCuentas", "", "7000000001", "I01 Ingresos de explotacion"))
        Assert.Equal("OK", Menu(U, "LNaturalezaCuentasGrabarNaturalezaCuentas", "", "4751000001", "G-Profesionales ", "G01 x"))
        Assert.Equal("OK", Menu(U, "LNaturalezaCuentasConfigGrabaNaturaleza", "8", "", "4751", "", "", ""))
        Assert.Equal("4751", Pedir(U, "GETCLAVENATURALEZACUENTAS", "8"))
        Assert.Contains("8" & vbTab & "Retenciones Proveedores/Acreedores" & vbTab & "4751" & vbTab, Pedir(U, "LEERCONFIGURACIONNATURALEZA", "X"))
        Assert.Contains("7000000001" & vbTab & "7000000001" & vbTab & "Cuenta sin Titulo" & vbTab & "I01" & vbCrLf, Menu(U, "LNaturalezaCuentasConsultaNaturalezaCuentas", "", "*1", "*0", "*0"))
        Assert.Equal("4751000001" & vbTab & "4751000001" & vbTab & "Cuenta sin Titulo" & vbTab & "G" & vbTab & "G01" & vbCrLf, Menu(U, "LNaturalezaCuentasConsultaNaturalezaCuentas", "", "*0", "*0", "*1"))
        Assert.Contains("6230000001" & vbTab & "6230000001" & vbTab & "Cuenta sin Titulo" & vbTab & vbTab & vbCrLf, Pedir(U, "LNATURALEZADELASCUENTAS", "CONSULTANATURALEZACUENTAS|2"))
        Assert.StartsWith(",0,0,0,0,0,1,0~,,0,0,0,0,I01,0~,I01 ", Pedir(U, "GETNATURALEZACUENTAS", "7000000001"))
        Assert.Contains("~,G01-Actividades profesionales  tipo general,", Pedir(U, "GETNATURALEZACUENTAS", "4751000001"))
        Assert.Equal("OK", Pedir(U, "LNATURALEZADELASCUENTAS", "BORRARCLAVENATURALEZA|8"))
        Assert.Equal("", Pedir(U, "GETCLAVENATURALEZACUENTAS", "8"))
        Assert.Equal("", Pedir(U, "LNATURALEZADELASCUENTAS", "OTRA|1"))
    End Sub
End Class
