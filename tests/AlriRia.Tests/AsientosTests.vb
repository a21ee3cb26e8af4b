Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' Journal entries: each test on a fresh user whose company "Taller" has a bank sale
' (entry 1) and an invoice (entry 2) with its VAT line, due item, two analytic lines on the
' analytic account 7000000002 and a withholding. EXTRA records 1-2 are entry 1, 3-5 entry 2.
<Collection("Servicio")>
Public Class AsientosTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Taller</EMPRESA>"

    Public Sub New()
        U.CrearEmpresa("Taller")
        Pedir("CREARCTA", "<CUENTA>7000000002</CUENTA><TITULO>VENTAS TALLER</TITULO>")
        Pedir("ANALITICACUENTAS", "x" & vbTab & "x" & vbTab & "x" & vbTab & "7000000002" & vbTab & "1")
        Asiento("15/03/25", "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""Venta"" TIPO=""D"" IMPORTE=""100""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""Venta"" TIPO=""H"" IMPORTE=""100""/>")
        Asiento("20/03/25", "<APUNTE CUENTA=""4300000001"" DESCRIPCION=""Fra 1"" TIPO=""D"" IMPORTE=""121""/>" &
                "<APUNTE CUENTA=""4770000001"" DESCRIPCION=""Fra 1"" TIPO=""H"" IMPORTE=""21""/><APUNTE CUENTA=""7000000002"" DESCRIPCION=""Fra 1"" TIPO=""H"" IMPORTE=""100""/>" &
                "<IVA CUENTA=""4300000001"" TITULO=""Cliente"" NIF=""12345678Z"" FACTURA=""F-1"" BASE=""100"" TIPO=""1"" TOTAL=""121"" SRTC=""S"" FECHA_FRA=""20/03/25"" ORDEN=""(AUTO)"" CTA_IVA=""4770000001""/>" &
                "<CARTERA CUENTA=""4300000001"" FECHA_VTO=""20/04/25"" CA=""01"" TOTAL=""121"" NOTAS=""Fra F-1""/>" &
                "<ANALI CUENTA=""7000000002"" CODANALI=""1000000001"" IMPORTE=""60""/><ANALI CUENTA=""7000000002"" CODANALI=""2000000001"" IMPORTE=""40""/>" &
                "<RETENCIONES CODIGO=""4300000001"" NOMBRE=""Cliente"" N_NIF=""12345678Z"" FACTURA=""F-1"" BASE=""100"" CLAVE=""A"" DOC=""000002"" CTA_RET=""4730000001"" TIPO_RET=""15"" RETENCION=""15""/>")
    End Sub

    Private Function Asiento(Fecha As String, Apuntes As String) As String
        Return Pedir("GRABARASIENTO", "<ASIENTO NUMERO=""(AUTO)"" FECHA=""" & Fecha & """>" & Apuntes & "</ASIENTO>")
    End Function

    ''' <summary>A request with the company after its first text, as most commands read it.</summary>
    Private Function Pedir(Comando As String, Texto As String) As String
        Dim P As Integer = Texto.IndexOf("<"c)
        Return U.Pedir(Comando, If(P < 0, Texto & E, Texto.Insert(P, E)))
    End Function

    ''' <summary>An NSMENU request; a value "*1" is a checked option (type 31).</summary>
    Private Function Menu(Funct As String, Oculto As String, ParamArray Valores As String()) As String
        Dim X As String = ""
        For I As Integer = 0 To Valores.Length - 1
            Dim Opcion As Boolean = Valores(I).StartsWith("*")
            X &= "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & If(Opcion, Valores(I).Substring(1), Valores(I)) & "</VALOR><TIPO>" & If(Opcion, "31", "0") & "</TIPO>"
        Next
        Return U.Pedir("NSMENU", E & "<HIDDEN>" & Oculto & "</HIDDEN><FUNCT>" & Funct & "</FUNCT><ITEM>" & X & "</ITEM>")
    End Function

    Private Function Leer(Asto As String, Fecha As String) As XElement
        Return XElement.Parse(Pedir("LEERASIENTO", "<ASIENTO>" & Asto & "</ASIENTO><FECHA>" & Fecha & "</FECHA>")).Descendants("ASIENTO").Single()
    End Function

    Private Function Atributos(A As XElement, Elemento As String, Atributo As String) As String()
        Return A.Descendants().Where(Function(N) N.Name.LocalName.StartsWith(Elemento) AndAlso N.Attribute(Atributo) IsNot Nothing).Select(Function(N) N.Attribute(Atributo).Value).ToArray()
    End Function

    ''' <summary>Debit (1) or credit (2) of an account in month Mes, from LEERPLAN.</summary>
    Private Function Mes(Cuenta As String, N As Integer, Columna As String) As String
        Return XElement.Parse(Pedir("LEERPLAN", "<CUENTA>" & Cuenta & "</CUENTA>")).Elements("Mes")(N).Element(Columna).Value
    End Function

    ''' <summary>A table's rows as BUSCAR lists them, header of tags first.</summary>
    Private Function Buscar(Tabla As String, Filtro As String) As String()
        Return Pedir("BUSCAR", "<ARCHIVO>" & Tabla & "</ARCHIVO><FILTER>" & Filtro & "</FILTER>").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>The March credit of a cost-centre account (COSTO field HABER 03).</summary>
    Private Function HaberCosto(Cuenta As String) As String
        Dim Filas = Buscar("8", "CUENTA = " & Cuenta)
        Return If(Filas.Length < 2, "", Filas(1).Split(vbTab)(21))
    End Function

    Private Function Diario(Desde As String, Hasta As String) As String()
        Dim X = XElement.Parse(Menu(30, "", Desde, "000001", Hasta, "999999", "", "0", "z", "1", "0", "0", "0", "1", "0", "0", "0", "1"))
        Return X.Descendants("Row").Where(Function(R) R.Attribute("C1").Value <> "").Select(Function(R) R.Attribute("C4").Value & " " & R.Attribute("C1").Value).ToArray()
    End Function

    <Fact> Public Sub AsientoConIvaCarteraAnaliticaYRetencion()
        Dim A = Leer("000002", "20/03/25")
        Assert.Equal({"4300000001", "4770000001", "7000000002"}, Atributos(A, "APUNTE", "CUENTA"))
        Assert.Equal({"121", "-21", "-100"}, Atributos(A, "APUNTE", "IMPORTE"))
        Dim Iva = A.Descendants("IVA").Single()
        Assert.Equal({"F-1", "100", "21", "121", "S", "0000000001"}, {"FACTURA", "BASE", "CUOTA", "TOTAL", "SRTC", "ORDEN"}.Select(Function(N) Iva.Attribute(N).Value))
        Dim Vto = A.Descendants("CARTERA").Single()
        Assert.Equal({"20/04/25", "121", "01", "Fra F-1"}, {"FECHA_VTO", "TOTAL", "CA", "NOTAS"}.Select(Function(N) Vto.Attribute(N).Value))
        Assert.Equal({"1000000001", "2000000001"}, Atributos(A, "ANALITICA", "CODANALI"))
        Assert.Equal({"-60", "-40"}, Atributos(A, "ANALITICA", "IMPORTE"))
        ' Ledger, cost centres and withholdings book move with the entry.
        Assert.Equal("-100,00", Mes("7000000002", 3, "Haber"))
        Assert.Equal("-60", HaberCosto("1000000001"))
        Assert.Contains("<TD align='left'>F-1</TD>", Pedir("CONTEXTUAL", "RETENCIONES|3"))
        Assert.Equal(2, Buscar("RET01", "CLIENTE/PROVEEDOR = 4300000001").Length)
        ' Not booked before the company's closing date.
        Pedir("PUTTOTAL", "FechaLimite<VALOR>31/03/25</VALOR>")
        Assert.StartsWith("ERROR No se puede contabilizar antes de 31/03/2025", Asiento("31/03/25", "<APUNTE CUENTA=""5720000001"" TIPO=""D"" IMPORTE=""1""/>"))
        ' An invoice without an order number takes the next one of its book. With a withholding
        ' rate, its net amount is the total less that rate of the base.
        Assert.EndsWith("000003", Asiento("01/04/25", "<APUNTE CUENTA=""4300000001"" DESCRIPCION=""x"" TIPO=""D"" IMPORTE=""12,1""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""x"" TIPO=""H"" IMPORTE=""12,1""/>" &
                                                "<IVA CUENTA=""4300000001"" FACTURA=""F-2"" BASE=""10"" TIPO=""1"" TOTAL=""12,1"" SRTC=""S"" RETENCION=""15""/>"))
        Assert.Equal("0000000002", Leer("000003", "01/04/25").Descendants("IVA").Single().Attribute("ORDEN").Value)
        Dim Libro = Buscar("IVA01", "FACTURA NO. = F-2")
        Assert.Equal("10,6", Libro(1).Split(vbTab)(Array.IndexOf(Libro(0).Split(vbTab), "31")).Trim)
    End Sub

    <Fact> Public Sub AsientosDesdeContaSec()
        Dim Sec As String = "5720000001,01/04/25,000050,Cobro,D,50" & vbCr & "7000000001,01/04/25,000050,Cobro,H,-50" & vbCr &
                            "5720000001,02/04/25,000051,Cobro 2,D,70" & vbCr & "7000000001,02/04/25,000051,Cobro 2,H,-70" & vbCr
        ' 0 keeps the numbers of the text, 1 numbers the entries after the last one.
        Assert.Equal("ASIENTOS GRABADOS: 000050 01/04/25 " & vbTab & "000051 02/04/25 ", Pedir("GRABARCONTASEC", "0<CARPETA></CARPETA><DATOS>" & Sec & "</DATOS>"))
        Assert.Equal("ASIENTOS GRABADOS: 000003 01/04/25 " & vbTab & "000004 02/04/25 ", Pedir("GRABARCONTASEC3", "1<CARPETA></CARPETA><DATOS>" & Sec & "</DATOS>"))
        Assert.Equal("000050 01/04/25 " & vbTab & "000051 02/04/25 ", Pedir("GRABARCONTASEC2", Sec))
        Assert.Equal({"000050 5720000001", "000050 7000000001", "000050 5720000001", "000050 7000000001", "000051 5720000001", "000051 7000000001", "000051 5720000001", "000051 7000000001",
                      "000003 5720000001", "000003 7000000001", "000004 5720000001", "000004 7000000001"}.OrderBy(Function(S) S), Diario("01/04/25", "30/04/25").OrderBy(Function(S) S))
        Assert.Equal("-360,00", Mes("7000000001", 4, "Haber"))
        Assert.Equal("ERROR: Formato de conta.sec incorrecto.", Pedir("GRABARCONTASEC", "0<CARPETA></CARPETA><DATOS>5720000001,01/04/25,1,x,D,5</DATOS>"))
    End Sub

    <Fact> Public Sub CopiarAnularYDeshacerUnAsiento()
        Dim Copia As String = Pedir("COPIARASIENTO", "000002" & vbTab & "20/03/25")
        Assert.Equal({"@EXTRA", "@EXTRA", "@EXTRA", "@IVA01", "@ANALI", "@ANALI", "@EFECT"}, Copia.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(L) L.Split(vbTab)(0)).ToArray())
        Assert.Equal("", Pedir("ANULARASIENTO", "<ASIENTO>000002</ASIENTO><FECHA>20/03/25</FECHA>"))
        Assert.Equal("0,00", Mes("7000000002", 3, "Haber"))
        Assert.Equal("0", HaberCosto("1000000001"))
        Assert.Empty(Leer("000002", "20/03/25").Descendants("IVA"))
        Assert.Equal("ERROR: El Asiento no existe Fecha: 20/03/25 Asiento: 000002", Pedir("ANULARASIENTO", "<ASIENTO>000002</ASIENTO><FECHA>20/03/25</FECHA>"))
        ' UNDO posts the copy again under its own number, with every child line.
        Assert.Equal("000002 20/03/25 ", Pedir("UNDO", Copia))
        Dim A = Leer("000002", "20/03/25")
        Assert.Equal({"121", "-21", "-100"}, Atributos(A, "APUNTE", "IMPORTE"))
        Assert.Equal("21", A.Descendants("IVA").Single().Attribute("CUOTA").Value)
        Assert.Equal("121", A.Descendants("CARTERA").Single().Attribute("TOTAL").Value)
        Assert.Equal({"-60", "-40"}, Atributos(A, "ANALITICA", "IMPORTE"))
        Assert.Equal("-100,00", Mes("7000000002", 3, "Haber"))
        Assert.Equal("-60", HaberCosto("1000000001"))
    End Sub

    <Fact> Public Sub ZonasYContrapartidas()
        Dim Sec As String = "5720000001,04/04/25,,Zona,D,30,1,000,,,05" & vbCr & "7000000001,04/04/25,,Zona,H,-30,1,000,,,05" & vbCr
        Assert.Equal("ASIENTOS GRABADOS: 050001 04/04/25 ", Pedir("GRABARCONTASEC", "1<CARPETA></CARPETA><DATOS>" & Sec & "</DATOS>"))
        Assert.Equal("ASIENTOS GRABADOS: 050002 04/04/25 ", Pedir("GRABARCONTASEC", "1<CARPETA></CARPETA><DATOS>" & Sec & "</DATOS>"))
        Assert.Equal("OK", Pedir("CREA_ZONAS", ""))
        Assert.Equal("05" & vbTab & "050002" & vbTab, Buscar("ZONAS", "ZONA = 05")(1))
        Assert.Equal("01" & vbTab & "000000" & vbTab, Buscar("ZONAS", "ZONA = 01")(1))
        Assert.Equal("", Pedir("SETCONTRAPARTIDA", "5720000001,,7000000001"))
        Assert.Equal("", Pedir("SETCONTRAPARTIDA", "4300000001,venta,7000000002"))
        Assert.Equal("7000000001", Pedir("GETCONTRAPARTIDA", "5720000001"))
        Assert.Equal("7000000002", Pedir("GETCONTRAPARTIDA", "4300000001,VENTA"))
        Assert.Equal("", Pedir("GETCONTRAPARTIDA", "4300000001,OTRO"))
    End Sub

    <Fact> Public Sub DiarioYUltimosApuntes()
        Assert.Equal({"000001 5720000001", "000001 7000000001", "000002 4300000001", "000002 4770000001", "000002 7000000002"}, Diario("01/01/25", "31/12/25"))
        Dim Mas = XElement.Parse(Pedir("MASDIARIO", "20/03/25;31/03/25;000001;999999;;0;z;True;False;False;0;0;0;True")).Descendants("Row").Last()
        Assert.Equal({"Total Diario", "121,00", "-121,00"}, {"C5", "C7", "C8"}.Select(Function(C) Mas.Attribute(C).Value))
        Dim Ultimos = Pedir("ULTIMOSAPUNTES2", "").Split("|"c)(2).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(5, Ultimos.Length)
        Assert.Equal("000002", Ultimos(4).Split(vbTab)(3))
        Assert.Contains("tooltiptext'>VENTAS TALLER<", Pedir("ULTIMOSAPUNTES", ""))
        ' The page shown starts at the first record: nothing before it, the same page again.
        Assert.Equal("MSGNo hay apuntes contables", Pedir("GETPREVIOASTO", "P0"))
        Assert.Contains("000002", Pedir("GETPREVIOASTO", "C1"))
        ' Paging on from the lines shown starts right after the last one, and back right before the first.
        File.WriteAllText(Path.Combine(U.Datos, "F0001xx.nsf"), "x|1,2")
        Assert.Contains("4300000001", Pedir("GETPREVIOASTO", "S1"))
        File.WriteAllText(Path.Combine(U.Datos, "F0001xx.nsf"), "x|3,4")
        Assert.Contains("7000000001", Pedir("GETPREVIOASTO", "P1"))
        ' An entry written in lower case is saved too.
        Assert.StartsWith("OK", Pedir("GRABARASIENTO", "<asiento NUMERO=""(AUTO)"" FECHA=""02/04/25""><apunte CUENTA=""5720000001"" DESCRIPCION=""Cobro"" TIPO=""D"" IMPORTE=""5""/><apunte CUENTA=""7000000001"" DESCRIPCION=""Cobro"" TIPO=""H"" IMPORTE=""5""/></asiento>"))
        Assert.Equal({"000003 5720000001", "000003 7000000001"}, Diario("01/04/25", "30/04/25"))
        ' A page of one line ends after entry 1 with a link whose values MASDIARIO reads back.
        Assert.Equal("", Pedir("WRITEGLOBALCONFIG", "Lineas" & vbTab & "1"))
        Dim Pagina = Menu(30, "", "01/01/25", "000001", "31/12/25", "999999", "", "0", "z", "1", "0", "0", "0", "1", "0", "0", "0", "1")
        Dim Enlace = System.Text.RegularExpressions.Regex.Match(Pagina, "AceptarAjax\(701,'([^']*)'").Groups(1).Value
        Assert.Contains("Total Asiento", Pedir("MASDIARIO", Enlace))
    End Sub

    <Fact> Public Sub ExtractosDeCuentaYDeCentro()
        Asiento("02/04/25", "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""Cobro"" TIPO=""D"" IMPORTE=""121""/><APUNTE CUENTA=""4300000001"" DESCRIPCION=""Cobro"" TIPO=""H"" IMPORTE=""121""/>")
        Dim Saldos = XElement.Parse(Pedir("LEEREXTRACTO", "<CUENTA>4300000001</CUENTA>")).Elements("Extracto").Select(Function(X) X.Element("Saldo").Value.Trim).ToArray()
        Assert.Equal({"121,00", "0,00"}, Saldos)
        Dim Lineas = Pedir("LEEREXTRACTO1", "<CUENTA>5720000001</CUENTA><DESDEFECHA>01/04/25</DESDEFECHA>").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("02/04/25" & vbTab & "5720000001", Lineas.Single().Substring(0, 19))
        Assert.Contains("<TD ALIGN RIGHT>121,00</TD><TD ALIGN RIGHT>-121,00</TD><TD ALIGN RIGHT>0,00</TD>", Pedir("LEEREXTRACTO2", "4300000001"))
        Assert.Contains("<TD>7000000002</TD><TD/><TD ALIGN=RIGHT>-60,00</TD>", Pedir("LEEREXTRACTO2", "1000000001|3| |COSTO"))
        Dim Filas = XElement.Parse(Pedir("LEEREXTRACTO3", "4300000001")).Descendants("Row").Select(Function(R) R.Attribute("C6").Value).ToArray()
        Assert.Equal({"121,00", "0,00", ""}, Filas)
        Dim Extracto = XElement.Parse(Menu(62, "", "4300000001", "4300000001", "01/01/25", "31/12/25", "0", "0", "", "", "", "1")).Descendants("Row").Select(Function(R) R.Attribute("C2").Value & "=" & R.Attribute("C7").Value).ToArray()
        Assert.Equal({"Descripción=Saldo", "Fra 1=121,00", "Cobro=0,00", "Total extracto=0,00"}, Extracto.Skip(1).Take(4))
    End Sub

    <Fact> Public Sub NotasFechasYGuid()
        Assert.Equal("", Pedir("CONTEXTUAL", "NOTASGRABAR|3|Llamar al cliente"))
        Assert.Equal("Llamar al cliente", Pedir("GETNOTAS", "3"))
        Assert.Equal("Llamar al cliente", Pedir("CONTEXTUAL", "NOTAS|3"))
        Asiento("02/04/25", "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""x"" TIPO=""D"" IMPORTE=""5"" ASTO=""2""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""x"" TIPO=""H"" IMPORTE=""5"" ASTO=""2""/>")
        Assert.Equal("20/03/25" & vbTab & "02/04/25" & vbTab, Pedir("GETFECHAS", "<ASIENTO>000002</ASIENTO>"))
        Assert.Equal("OK", Pedir("SETGUID", "<ASIENTO>000001</ASIENTO><VALOR>ab-12</VALOR>"))
        Assert.Equal("OK", Pedir("SETGUID", "<ASIENTO>000002</ASIENTO><VALOR>ab-12</VALOR>"))
        Assert.Equal("ab-12", Pedir("GETGUID", "<ASIENTO>000002</ASIENTO>").Trim)
        Assert.Equal({"000001", "000002"}, Pedir("GETASIENTOS", "<GUID>ab-12</GUID>").Split({vbTab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(S) S.Trim))
        Assert.Equal("OK", Pedir("SETGUID", "<ASIENTO>000001</ASIENTO><VALOR></VALOR>"))
        Assert.Equal("000002", Pedir("GETASIENTOS", "<GUID>ab-12</GUID>").Trim)
    End Sub

    <Fact> Public Sub PanelContextual()
        Assert.Equal("121" & vbTab & "-121" & vbTab & "0", Pedir("CONTEXTUAL", "SUMAR|3" & vbTab & "4" & vbTab & "5"))
        Assert.StartsWith("4300000001" & vbTab & "20/03/25" & vbTab & "000002", Pedir("CONTEXTUAL", "COPIARSENCILLO|3"))
        Assert.EndsWith("|4300000001" & vbTab & "20/03/25" & vbTab & "000002" & vbTab & "Fra 1" & Space(35) & vbTab & "1" & vbTab & "121" & vbTab & "000" & vbTab & Space(30), Pedir("CONTEXTUAL", "EDITARDIARIO|#0~3"))
        Assert.Contains("<TH>Cuenta</TH><TH>Nombre</TH>", Pedir("CONTEXTUAL", "IVA|3"))
        Assert.Contains("20/04/25", Pedir("CONTEXTUAL", "CARTERA|3"))
        Assert.Contains(">2000000001</a>", Pedir("CONTEXTUAL", "ANALITICA|5"))
        Assert.Equal("ERROR NO ES UNA CUENTA DE ANALITICA", Pedir("CONTEXTUAL", "ANALITICA|1"))
        Assert.Equal("12345678Z" & vbTab & "20-03-2025" & vbTab & "F-1" & vbTab & "121.00" & vbCrLf, Pedir("CONTEXTUAL", "LEERFACTURA|3"))
        ' Copy then paste under a new number and date: the pasted credit analytic lines keep their sign.
        Dim Copia = Pedir("CONTEXTUAL", "COPIAR|0|3" & vbTab & "4" & vbTab & "5")
        Assert.Equal("000003 25/03/25 ", Pedir("CONTEXTUAL", "PEGAR|1125/03/25|" & Copia))
        Assert.Equal({"-60", "-40"}, Atributos(Leer("000003", "25/03/25"), "ANALITICA", "IMPORTE"))
        Assert.Equal("-120", HaberCosto("1000000001"))
        ' Cutting the pasted lines takes them off the ledger and the cost centres.
        Assert.StartsWith("@EXTRA", Pedir("CONTEXTUAL", "CORTAR|0|6" & vbTab & "7" & vbTab & "8"))
        Assert.Equal("-60", HaberCosto("1000000001"))
        Assert.Equal("-100,00", Mes("7000000002", 3, "Haber"))
        Assert.Empty(Leer("000003", "25/03/25").Descendants("APUNTE"))
    End Sub

    <Fact> Public Sub PanelContextualDesdeElMenu()
        Assert.Equal("OK", Menu("ContextPUNTEO3", "3" & vbTab & "4", "X"))
        Assert.Equal(3, Buscar("2", "PUNTEO = X").Length)
        Assert.Equal("OK", Menu("ContextEDITARCARTERA2", "#0~3", "4300000001", "Cliente", "20/05/25", "02", "Segundo plazo", "50"))
        Assert.Equal("OK", Menu("ContextEDITARCARTERA2", "#1~3", "4300000001", "Cliente", "20/04/25", "01", "Primer plazo", "71"))
        Assert.Equal({"71", "50"}, Atributos(Leer("000002", "20/03/25"), "CARTERA", "TOTAL"))
        Assert.Equal("OK", Menu("ContextELIMINARREGISTROCARTERA2", "#2~3"))
        Assert.Equal({"71"}, Atributos(Leer("000002", "20/03/25"), "CARTERA", "TOTAL"))
        Assert.Equal("OK", Menu("ContextEDITARANALITICA2", "#0~5", "3000000001", "Taller C", "-5"))
        Assert.Equal("-5", HaberCosto("3000000001"))
        Assert.Equal("OK", Menu("ContextELIMINARREGISTROANALITICA2", "#3~5"))
        Assert.Equal("0", HaberCosto("3000000001"))
        Assert.Equal("ERROR REGISTRO NO EXISTE", Menu("ContextEDITARANALITICA2", "#0~99", "3000000001", "x", "1"))
    End Sub

    <Fact> Public Sub PdfDeUnApunte()
        Dim Subidas = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Uploads")
        Directory.CreateDirectory(Subidas)
        File.WriteAllText(Path.Combine(Subidas, "fra1.pdf"), "%PDF-1.4")
        Assert.Equal("OK", Pedir("CONTEXTUAL", "PDF|fra1.pdf|3"))
        Dim Pdf = Leer("000002", "20/03/25").Descendants("APUNTE").First().Attribute("PDF").Value
        Assert.Equal("C503200000024300000001.pdf", Pdf)
        Assert.True(File.Exists(Path.Combine(U.Datos, "Taller", Pdf)))
        Assert.StartsWith("ERROR", Pedir("CONTEXTUAL", "PDF|../fra1.pdf|4"))
        Assert.Equal("OK", Pedir("CONTEXTUAL", "PDFELIMINAR|3"))
        Assert.False(File.Exists(Path.Combine(U.Datos, "Taller", Pdf)))
    End Sub

    <Fact> Public Sub FacturaRepetida()
        Assert.Equal("La referencia F-1 ya existe en el Libro de Iva/Igic <br> y en el asiento 000002 para el proveedor 430*", Pedir("APUNTEMODELO", "CHECKFACTURA|4300000001|F-1"))
        Assert.Equal("", Pedir("APUNTEMODELO", "CHECKFACTURA|4300000001|F-2"))
        Assert.Equal("", Pedir("APUNTEMODELO", "CHECKFACTURA|4300000001|F-00000000000000001"))
        Asiento("26/03/25", "<APUNTE CUENTA=""6000000001"" DESCRIPCION=""Compra"" TIPO=""D"" IMPORTE=""80""/><APUNTE CUENTA=""4000000001"" DESCRIPCION=""Compra"" TIPO=""H"" IMPORTE=""80"" REFERENCIA=""ALB-77""/>")
        Assert.Equal("La referencia ALB-77 ya existe en el diario <br> en el asiento 000003 para el proveedor 4000000001", Pedir("APUNTEMODELO", "CHECKFACTURA|4000000001|ALB-77"))
    End Sub

    <Fact> Public Sub ExportacionBetel()
        Dim Glosario = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "betel", "PRUEBAS", "glosario.csv")
        If File.Exists(Glosario) Then File.Delete(Glosario)
        Assert.StartsWith("ERROR El archivo ", Menu("BetelGestionFin2", "", "01/01/25", "31/12/25", "P"))
        Directory.CreateDirectory(Path.GetDirectoryName(Glosario))
        File.WriteAllText(Glosario, "CUENTA;SUBGRUPO;X;GRUPO" & vbCrLf & "7000000002;Ventas taller;x;Ventas" & vbCrLf & "5720000001;Bancos;x;Tesoreria" & vbCrLf)
        Dim Lineas = Menu("BetelGestionFin2", "", "01/01/25", "31/12/25", "P").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"P00100;;15/03/25;5720000001;5720000001;000001", "P00200;;20/03/25;7000000002;7000000002;000002"}, Lineas.Skip(1).Select(Function(L) L.Substring(0, 45)))
        Assert.EndsWith(";;-100;;Ventas;Ventas taller;", Lineas(2))
    End Sub

    <Fact> Public Sub ReemplazarCanalCuentaFechaYAsiento()
        Assert.Equal("", Menu("ReemplazarCanal2", "", "", "000", "007"))
        Assert.Equal({"007", "007", "007"}, Atributos(Leer("000002", "20/03/25"), "APUNTE", "CANAL"))
        Assert.Equal("ERROR Canal erróneo", Menu("ReemplazarCanal2", "", "", "007", "7"))
        Assert.Equal("MSG El Recálculo se completó con éxito", Menu("ReemplazarCuenta2", "", "", "5720000001", "5720000002"))
        Assert.Equal("100,00", Mes("5720000002", 3, "Debe"))
        Assert.Equal("0,00", Mes("5720000001", 3, "Debe"))
        Assert.Equal("OK", Menu("ReemplazarFecha", "000002" & vbTab & "20/03/25", "21/03/25"))
        Assert.Equal("ERROR Fecha no válida", Menu("ReemplazarFecha", "000002" & vbTab & "21/03/25", "21/03/24"))
        Assert.Equal("OK", Menu("ReemplazarAsiento", "000002" & vbTab & "21/03/25", "000010"))
        Dim A = Leer("000010", "21/03/25")
        Assert.Equal(3, A.Descendants("APUNTE").Count)
        Assert.Equal("F-1", A.Descendants("IVA").Single().Attribute("FACTURA").Value)
        Assert.Equal("121", A.Descendants("CARTERA").Single().Attribute("TOTAL").Value)
    End Sub

    <Fact> Public Sub RenumerarYEliminarDelDiario()
        Assert.Equal("", Pedir("ANULARASIENTO", "<ASIENTO>000001</ASIENTO><FECHA>15/03/25</FECHA>"))
        Assert.Equal("MSG:OK Asientos Renumerados con éxito ", Menu(60, "", "*1", "*0"))
        Dim A = Leer("000001", "20/03/25")
        Assert.Equal({"4300000001", "4770000001", "7000000002"}, Atributos(A, "APUNTE", "CUENTA"))
        Assert.Equal("F-1", A.Descendants("IVA").Single().Attribute("FACTURA").Value)
        Assert.Single(A.Descendants("CARTERA"))
        Asiento("10/04/25", "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""D2"" TIPO=""D"" IMPORTE=""7"" DIARIO=""2""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""D2"" TIPO=""H"" IMPORTE=""7"" DIARIO=""2""/>")
        Asiento("11/04/25", "<APUNTE CUENTA=""5720000001"" DESCRIPCION=""C5"" TIPO=""D"" IMPORTE=""9"" CANAL=""005""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""C5"" TIPO=""H"" IMPORTE=""9"" CANAL=""005""/>")
        Assert.Equal("16,00", Mes("5720000001", 4, "Debe"))
        Assert.Equal("MSG Diario Eliminado Correctamente", Menu(123, "", "", "2"))
        Assert.Equal("9,00", Mes("5720000001", 4, "Debe"))
        Assert.Equal("MSG Canal Eliminado Correctamente", Menu(124, "", "", "005"))
        Assert.Equal("0,00", Mes("5720000001", 4, "Debe"))
        Assert.Equal({"000001 4300000001", "000001 4770000001", "000001 7000000002"}, Diario("01/01/25", "31/12/25"))
        Assert.Equal("", Menu(126, "", "x"))
        Assert.Equal("Error: Debe marcar la casilla 'Confirmar' ", Menu(118, "", "", "0"))
        Assert.Equal("MSG Extractos Borrados", Menu(118, "", "", "1"))
        Assert.Equal("MSG No hay datos", Menu(30, "", "01/01/25", "000001", "31/12/25", "999999", "", "0", "z", "1", "0", "0", "0", "1", "0", "0", "0", "1"))
        Assert.Equal("0,00", Mes("4300000001", 3, "Debe"))
    End Sub

    <Fact> Public Sub PegarYExportarDiario()
        Dim Sec As String = "5720000001,12/04/25,,Pegado,D,15" & vbCr & "7000000001,12/04/25,,Pegado,H,-15" & vbCr
        Assert.Equal("000003 12/04/25 ", Menu(119, "", "", Sec, "1", "0", ""))
        Assert.Equal("000000 13/04/25 ", Menu(119, Sec, "", "", "0", "1", "13/04/25"))
        Assert.Equal("30,00", Mes("5720000001", 4, "Debe"))
        Assert.Equal("Destino", U.CrearEmpresa("Destino"))
        Assert.Equal("OK Proceso Exportado Correctamente", Menu(125, "", "Destino", "4300000000", "4399999999", "01/01/25", "31/12/25", "000000", "999999", "0", "z", "", ""))
        Assert.Equal("MSG: No se exportó ningún dato", Menu(125, "", "Destino", "4400000000", "4499999999", "01/01/25", "31/12/25", "000000", "999999", "0", "z", "", ""))
        Assert.StartsWith("20/03/25" & vbTab & "4300000001", U.Pedir("LEEREXTRACTO1", "<EMPRESA>Destino</EMPRESA><CUENTA>4300000001</CUENTA>"))
    End Sub

    <Fact> Public Sub TituloYDatosDeLaCuenta()
        Assert.Equal("REDIRECT:conta.aspx", Menu(67, "", "", "4300000001", "CLIENTE UNO", ""))
        Assert.Equal("ERROR Cuenta no encontrada", Menu(67, "", "", "4399999999", "NADIE", ""))
        Assert.Equal("REDIRECT:conta.aspx", Menu(2067, "4,1,1,0,0,0,0", "", "4300000001", "CLIENTE UNO SL", "Taller", "B12345674", "1"))
        Dim Cuenta = Buscar("1", "CUENTA = 4300000001")(1).Split(vbTab)
        Assert.Equal({"CLIENTE UNO SL", "1", "B12345674"}, {Cuenta(1).Trim, Cuenta(5), Cuenta(40).Trim})
    End Sub

    <Fact> Public Sub AsientoDeApertura()
        U.CrearEmpresa("Taller 24", "24")
        U.Pedir("GRABARASIENTO", "<EMPRESA>Taller 24</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""10/05/24""><APUNTE CUENTA=""5720000001"" DESCRIPCION=""Venta"" TIPO=""D"" IMPORTE=""500""/><APUNTE CUENTA=""7000000001"" DESCRIPCION=""Venta"" TIPO=""H"" IMPORTE=""500""/></ASIENTO>")
        U.Pedir("GRABARASIENTO", "<EMPRESA>Taller 24</EMPRESA><ASIENTO NUMERO=""(AUTO)"" FECHA=""11/05/24""><APUNTE CUENTA=""6000000001"" DESCRIPCION=""Compra"" TIPO=""D"" IMPORTE=""200""/><APUNTE CUENTA=""4000000001"" DESCRIPCION=""Compra"" TIPO=""H"" IMPORTE=""200""/></ASIENTO>")
        Assert.Equal("MSG Solo se permite apertura simulada por el plan contable Español", Menu(751, "", "", "2", "0"))
        Pedir("PUTTOTAL", "Empresa Anterior<VALOR>Taller 24</VALOR>")
        Assert.Contains("Consultar asiento: 01/01/25 - 000000", Menu(751, "", "", "1", "0"))
        Dim A = Leer("000000", "01/01/25")
        Assert.Equal({"4000000001", "5720000001", "1290000000"}, Atributos(A, "APUNTE", "CUENTA"))
        Assert.Equal({"-200", "500", "-300"}, Atributos(A, "APUNTE", "IMPORTE"))
        Assert.Equal("500,00", XElement.Parse(Pedir("LEERPLAN", "<CUENTA>5720000001</CUENTA>")).Elements("Mes")(0).Element("Debe").Value)
    End Sub
End Class
