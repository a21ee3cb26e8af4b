Imports System.IO
Imports System.Xml.Linq
Imports Xunit

' Fixed assets and depreciation: each test on a fresh user whose company "Activos"
' (year 25) has a van saved through GRABARAMORT: 24000 at 25 % a year, yearly charges, in use from
' 01/04/25. GRABARAMORT and DATOSAMORT number the fields by position (17/18 years and months,
' 19 periodicity, 21 start date, 8-10 accounts); the depreciation reads them by tag.
<Collection("Servicio")>
Public Class AmortizacionTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Activos</EMPRESA>"

    Public Sub New()
        U.CrearEmpresa("Activos")
        Assert.Equal("OK", Grabar())
    End Sub

    ''' <summary>GRABARAMORT: the van's fields by position, changed by "position=value" pairs.</summary>
    Private Function Grabar(ParamArray Cambios As String()) As String
        Dim V(51) As String
        For I = 33 To 49 : V(I) = "0" : Next
        For Each C In {"1=2180000001", "2=Furgoneta reparto", "6=M", "7=24000", "8=2180000001", "9=2818000001", "10=6818000001",
                       "13=Garaje", "14=0", "15=0", "16=25", "17=4" & vbTab & "4", "18=0" & vbTab & "0", "19=2", "21=01/04/25",
                       "22=01/04/25", "23=0", "28=0", "31=0", "32=0"}.Concat(Cambios)
            Dim P = C.IndexOf("="c)
            V(CInt(C.Substring(0, P))) = C.Substring(P + 1)
        Next
        Return U.Pedir("GRABARAMORT", String.Join("|", V.Select(Function(X) If(X, ""))) & E)
    End Function

    ''' <summary>An element's fields by position, as DATOSAMORT gives them.</summary>
    Private Function Datos(Codigo As String) As String()
        Return U.Pedir("DATOSAMORT", Codigo & vbTab & "0" & E).Split(CChar(vbTab)).Select(Function(F) F.Trim).ToArray()
    End Function

    Private Function Menu(Funct As String, Oculto As String, ParamArray Valores As String()) As String
        Dim Items As String = String.Concat(Valores.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR>"))
        Return U.Pedir("NSMENU", E & "<HIDDEN>" & Oculto & "</HIDDEN><FUNCT>" & Funct & "</FUNCT><ITEM>" & Items & "</ITEM>")
    End Function

    Private Shared Function Filas(Texto As String) As String()
        Return Texto.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Apuntes(Asto As String, Fecha As String) As String()
        Return U.Pedir("LEERDIARIO", E & "<ASIENTO>" & Asto & "</ASIENTO><FECHA>" & Fecha & "</FECHA><SALIDA>1</SALIDA>").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(L) L.StartsWith("<Row C0=""") AndAlso Not L.StartsWith("<Row C0=""""")).ToArray()
    End Function

    <Fact> Public Sub NuevoElementoConSusCuentas()
        ' Group 213 by the default settings: code 2130000001, accounts 2130000000, 2813..., 6813....
        Assert.Equal("2130000001|2130000000|2813000000|6813000000", U.Pedir("AMORT", "GETNEWCTAS|213" & E))
        Assert.Equal("2130000001", Menu("AmortNuevo", "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "10", "Torno CNC", "1", "", "Maquinaria, 213", "Nave 1", "12000"))
        Dim T = Datos("2130000001")
        Assert.Equal({"Torno CNC", "M|", "12000", "2130000000|Torno CNC", "2813000000|Torno CNC", "6813000000|Torno CNC", "Nave 1", "10", "1", "10", "0", "01"},
                     {T(2), T(6), T(7), T(8), T(9), T(10), T(13), T(16), T(15), T(17), T(18), T(19)})
        Assert.Equal("2130000001" & vbTab & "Torno CNC" & vbCrLf & "2180000001" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|" & E))
        Assert.Equal("2180000001" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|furgo" & E))
        Assert.Equal({"2130000001" & vbTab & "Torno CNC"}, Filas(Menu("BuscarAmort", "", "torno")).Select(Function(F) F.TrimEnd))
        ' The accounts now exist, so the next code's accounts come with their titles.
        Assert.Equal("2130000002|2130000000" & vbTab & "Torno CNC", U.Pedir("AMORT", "GETNEWCTAS|213" & E).Substring(0, 32).TrimEnd)
        ' DATOSAMORT walks the file and finds an element by any of its accounts.
        Assert.Equal("2130000001", U.Pedir("DATOSAMORT", "x" & vbTab & "FIRST" & E).Split(CChar(vbTab))(1))
        Assert.Equal("2180000001", U.Pedir("DATOSAMORT", "2818000001" & vbTab & "2" & E).Split(CChar(vbTab))(1))
        Assert.Equal("NF", U.Pedir("DATOSAMORT", "2819999999" & vbTab & "2" & E))
        Assert.Equal("", U.Pedir("DATOSAMORT", "2999999999" & vbTab & "0" & E))
        ' At 15 % the life is 100 / 15 = 6 years and 8 months.
        Dim Fresa = Menu("AmortNuevo", "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "15", "Fresadora", "1", "", "Maquinaria, 213", "Nave 1", "6000")
        Assert.Equal({"6", "8"}, {Datos(Fresa)(17), Datos(Fresa)(18)})
    End Sub

    <Fact> Public Sub CuotaAnualCalculadaAMano()
        ' 24000 at 25 % is 6000 a year; 2025 counts 275 of 365 days: 6000 * 275 / 365 = 4520,55.
        Dim T = Datos("2180000001")
        Assert.Equal({"004", "00", "12", "01/04/25", "30/04/29"}, {T(17), T(18), T(19), T(21), T(25)})
        Assert.Equal({vbTab & "01/04/2025" & vbTab & "0" & vbTab & "0" & vbTab & "24000",
                      "1" & vbTab & "31/12/2025" & vbTab & "4520,55" & vbTab & "4520,55" & vbTab & "19479,45",
                      "2" & vbTab & "31/12/2026" & vbTab & "6000" & vbTab & "10520,55" & vbTab & "13479,45"},
                     Filas(U.Pedir("VISUALIZAACTUAL", "2180000001" & E)).Take(3))
        Assert.Contains("5" & vbTab & "31/12/2029" & vbTab & "1479,45" & vbTab & "24000" & vbTab & "0", U.Pedir("VISUALIZAACTUAL", "2180000001" & E))
        Assert.Equal("Sin datos", U.Pedir("VISUALIZAACTUAL", "2180009999" & E))
        ' The listing to 31/12/25: December's charge (31 days, 509,59), the year's and the net value.
        Dim L = Filas(Menu("VisualizarAmortizaciones", "", "31/12/2025", "1", "0", "0", "0", "0", "0", "0"))
        Assert.Equal("2180000001" & vbTab & "Furgoneta reparto" & vbTab & "01/04/25" & vbTab & "25" & vbTab & "24000" & vbTab & "509,59" & vbTab & "4520,55" & vbTab & "4520,55" & vbTab & "19479,45", L(0))
        Assert.Contains("(1 Elementos)", L(3))
        Assert.Equal("k(1192)", Menu("VisualizarAmortizaciones", "", "31/12/2025", "0", "0", "0", "0", "0", "0", "0"))
        Assert.Equal("Conversion from string ""15/13/25"" to type 'Date' is not valid.", Grabar("1=2170000001", "21=15/13/25"))
    End Sub

    <Fact> Public Sub ContabilizarAmortizacionPublicaLosAsientos()
        ' A desk: 1200 at 10 %, monthly, from 15/01/25: 17, 28 and 31 days of 120/365 a day.
        Assert.Equal("OK", Grabar("1=2160000001", "2=Mesa", "7=1200", "8=2160000001", "9=2816000001", "10=6816000001", "16=10", "17=10" & vbTab & "10", "19=0", "21=15/01/25", "22=15/01/25"))
        Assert.Equal("000001 31/01/25 2160000001" & vbTab & "000002 28/02/25 2160000001" & vbTab & "000003 31/03/25 2160000001",
                     Menu("ContabilizarAmortizacion", "", "01/01/2025", "31/03/2025"))
        Assert.Equal({"<Row C0=""1"" C1=""6816000001"" C2=""Cuenta sin Titulo"" C3=""28/02/25"" C4=""000002"" C5=""Amortización. Mesa"" C6=""1"" C7=""9,21"" C8=""""/>",
                      "<Row C0=""2"" C1=""2816000001"" C2=""Cuenta sin Titulo"" C3=""28/02/25"" C4=""000002"" C5=""Amortización. Mesa"" C6=""1"" C7="""" C8=""-9,21""/>"},
                     Apuntes("000002", "28/02/25"))
        ' The element keeps what is depreciated, its net value and the last date.
        Dim T = Datos("2160000001")
        Assert.Equal({"24,99", "1175,01", "31/03/25"}, {T(14), T(20), T(24)})
        Assert.Equal("Error: No hay datos para grabar", Menu("ContabilizarAmortizacion", "", "01/01/2025", "31/03/2025"))
        ' Turning the last date back lets the months be posted again.
        Assert.Equal("OK", U.Pedir("REVERTIRFECHA", "31/12/24@~0@~CODIGO@~2160000001@~2160000001" & E))
        Assert.Equal("31/12/24", Datos("2160000001")(24))
        Assert.Equal("", Datos("2180000001")(24))
        Assert.StartsWith("000004 31/01/25", Menu("ContabilizarAmortizacion", "", "01/01/2025", "31/01/2025"))
        Assert.Equal("Error: Fecha no válida", U.Pedir("REVERTIRFECHA", "@~0" & E))
        ' With recalculation, the van's figures to the date are written back.
        Assert.Equal("OK", U.Pedir("REVERTIRFECHA", "31/12/25@~1@~CODIGO@~2180000001@~2180000001" & E))
        Assert.Equal({"4520,55", "19479,45"}, {Datos("2180000001")(14), Datos("2180000001")(20)})
        ' An element from the 31st with a month of life ends on the last day of February.
        Assert.Equal("OK", Grabar("1=2170000001", "8=2170000001", "9=2817000001", "10=6817000001", "17=0" & vbTab & "0", "18=1" & vbTab & "1", "21=31/01/25", "22=31/01/25"))
        Assert.Equal("OK", U.Pedir("REVERTIRFECHA", "31/12/25@~1@~CODIGO@~2170000001@~2170000001" & E))
        Assert.Equal("28/02/25", Datos("2170000001")(25))
    End Sub

    <Fact> Public Sub ConfiguracionDeLasCuentas()
        Assert.Equal(vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "2" & vbTab & "0000000" & vbTab & "0" & vbTab & "28BC000000" & vbTab & "0" & vbTab & "68BC000000" & vbTab & "3" & vbTab & vbTab & "10", U.Pedir("GETCONFIGAMORT", E))
        ' The company's own settings, posting on: the code and its accounts share the last digits.
        U.Pedir("GRABAAMORTCONFIG", String.Join(vbTab, {"false", "true", "0", "1", "2", "0000000", "0", "28BC000000", "0", "68BC000000", "3", "false", "9"}) & E)
        Assert.Equal(String.Join(vbTab, {"1", "1", "0", "1", "2", "0000000", "0", "28BC000000", "0", "68BC000000", "3", "0", "9"}), U.Pedir("GETCONFIGAMORT", E))
        Assert.True(File.Exists(Path.Combine(U.Datos, "amort01.nsf")))
        Assert.Equal("2130000001|2130000001|2813000001|6813000001", U.Pedir("AMORT", "GETNEWCTAS|213" & E))
        ' Shared settings again: digits outside 8 to 10 fall back to 10.
        U.Pedir("GRABAAMORTCONFIG", String.Join(vbTab, {"true", "false", "0", "0", "2", "0000000", "0", "28BC000000", "0", "68BC000000", "3", "true", "12"}) & E)
        Assert.Equal(String.Join(vbTab, {"0", "0", "0", "0", "2", "0000000", "0", "28BC000000", "0", "68BC000000", "3", "1", "10"}), U.Pedir("GETCONFIGAMORT", E))
    End Sub

    <Fact> Public Sub BajasSeRevisanYContabilizan()
        Assert.Equal("OK", Grabar("26=30/06/25", "14=4520,55"))
        Assert.Equal("2180000001" & vbTab & "Furgoneta reparto" & vbTab & vbTab & vbTab & "2180000001" & vbTab & "24.000,00" & vbTab & "2818000001" & vbTab & "4.520,55" & vbTab & "19.479,45" & vbTab & "30/06/25" & vbCrLf & "/@",
                     U.Pedir("REVISARBAJASYFINALIZACION", "01/01/25|31/12/25" & E))
        Assert.Equal("/@", U.Pedir("REVISARBAJASYFINALIZACION", "01/07/25|31/12/25" & E))
        Assert.Equal("ERROR: La fecha inicial no puede ser posterior a la fecha final.", U.Pedir("REVISARBAJASYFINALIZACION", "31/12/25|01/01/25" & E))
        Assert.Equal("ERROR: Debe indicar las fechas inicial y final.", U.Pedir("REVISARBAJASYFINALIZACION", "01/01/25" & E))
        ' Impairment: the asset leaves, its depreciation is cancelled, the net value is a loss.
        Dim Baja = String.Join(vbTab, {"2180000001", "Furgoneta reparto", "X", "DETERIORO", "6710000001", "", "", "0", "", "2180000001", "24000", "2818000001", "4520,55", "19479,45", "30/06/25"})
        Assert.Equal("000001 30/06/25 2180000001", U.Pedir("CONTABILIZARBAJASYFINALIZACION", Baja & E))
        Dim A = Apuntes("000001", "30/06/25")
        Assert.Equal(3, A.Length)
        Assert.Contains("C1=""2180000001"" C2=""Cuenta sin Titulo"" C3=""30/06/25"" C4=""000001"" C5=""Baja por deterioro del elemento"" C6=""1"" C7="""" C8=""-24.000,00""", A(0))
        Assert.Contains("C1=""2818000001""", A(1)) : Assert.Contains("C7=""4.520,55""", A(1))
        Assert.Contains("C1=""6710000001""", A(2)) : Assert.Contains("C7=""19.479,45""", A(2))
        ' A sale at 1000 + 21 % VAT (type 01 of the user's VAT table): the loss balances the entry.
        Using F As New BinaryWriter(File.Create(Path.Combine(Path.GetDirectoryName(U.Datos), "Config", "iva03.nsf")))
            F.Write(Text.Encoding.ASCII.GetBytes("IVA GENERAL".PadRight(25))) : F.Write(21.0F) : F.Write(0.0F)
        End Using
        Baja = String.Join(vbTab, {"2180000001", "Furgoneta reparto", "X", "ENAJENACIÓN", "6710000001", "4300000009", "4770000001", "1000", "01", "2180000001", "24000", "2818000001", "4520,55", "19479,45", "30/06/25"})
        Assert.Equal("000002 30/06/25 2180000001", U.Pedir("CONTABILIZARBAJASYFINALIZACION", Baja & E))
        A = Apuntes("000002", "30/06/25")
        Assert.Equal({"1.210,00", "4.520,55", "", "", "18.479,45"}, A.Select(Function(R) XElement.Parse(R).Attribute("C7").Value))
        Assert.Equal({"", "", "-24.000,00", "-210,00", ""}, A.Select(Function(R) XElement.Parse(R).Attribute("C8").Value))
    End Sub

    <Fact> Public Sub CodigosSeRenumeranModificanYBorran()
        Menu("AmortNuevo", "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "10", "Torno CNC", "1", "", "Maquinaria, 213", "Nave 1", "12000")
        U.Pedir("RENUMERARCODIGOELEMENTOAMORTIZACION", "10" & E)
        Assert.Equal("2130000000" & vbTab & "Torno CNC" & vbCrLf & "2180000000" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|" & E))
        ' Each code becomes its asset account.
        Assert.Equal("OK", U.Pedir("IGUALARCUENTAACTIVOCONCODIGO", E))
        Assert.Equal("2130000000" & vbTab & "Torno CNC" & vbCrLf & "2180000001" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|" & E))
        ' A second rate from a revision date, for one element whose rate is 25.
        Assert.Equal("OK", Menu("ModificarAmortizaciones", "", "", "2180000001", "25", "20", "01/01/26", "1", "", "0"))
        Assert.Equal({"01/01/26", "20"}, {Datos("2180000001")(29), Datos("2180000001")(31)})
        Assert.Equal("No se ha modificado ningún registro.", Menu("ModificarAmortizaciones", "", "", "2180000001", "10", "20", "01/01/26", "1", "", "0"))
        Assert.Equal("OK", U.Pedir("BORRARELEMENTO", "2130000000" & E))
        Assert.Equal("OK", U.Pedir("BORRARELEMENTO", "2130000000" & E))
        Assert.Equal("2180000001" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|" & E))
    End Sub

    <Fact> Public Sub ImagenDelElemento()
        Dim Pdf = Path.Combine(U.Datos, "factura.pdf")
        Dim Bytes = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf).Concat(Enumerable.Range(0, 256).Select(Function(B) CByte(B))).ToArray()
        File.WriteAllBytes(Pdf, Bytes)
        Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Downloads"))
        Assert.Equal("", U.Pedir("GRABARIMAGENAMORTIZACION", "2180000001¬@" & Pdf & E))
        Assert.Equal("SCAN2", Datos("2180000001")(50))
        Assert.Equal("Downloads/2180000001.pdf", U.Pedir("LEERIMAGENAMORTIZACION", "2180000001" & E))
        Assert.Equal(Bytes, File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Downloads", "2180000001.pdf")))
        Assert.Equal("OK", U.Pedir("BORRARIMAGENAMORTIZACION", "2180000001" & E))
        Assert.Equal("", U.Pedir("LEERIMAGENAMORTIZACION", "2180000001" & E))
        ' PDFAMORTIZACIONES stores the file the same way.
        U.Pedir("PDFAMORTIZACIONES", "2180000001¬@" & Pdf & E)
        Assert.Equal("SCAN2", Datos("2180000001")(50))
    End Sub

    <Fact> Public Sub InformesYComprobaciones()
        Grabar("1=2170000001", "2=Portatil" & vbTab & "HP", "7=1500")
        ' Fields chosen by position (code, description, acquisition value); a range on field 7.
        Assert.Equal("CODIGO¬0" & vbTab & "DESCRIPCION¬54" & vbTab & "VALOR ADQUISICION¬3" & vbTab & "¬@" &
                     "2170000001" & vbTab & "Portatil" & vbTab & "HP" & vbTab & "1500" & vbTab & vbCrLf & "2180000001" & vbTab & "Furgoneta reparto" & vbTab & "24000" & vbTab & vbCrLf,
                     U.Pedir("IMPRIMIRINFORMEPERSONALIZADO", "1,1,0,0,0,0,1|0|x,y,0|INMO3" & E))
        Dim Xml = U.Pedir("IMPRIMIRINFORMEPERSONALIZADO", "1,1,0,0,0,0,1|0,0,0,0,0,0,1,0|10000,30000,1|INMO3" & E)
        Assert.Contains("<Row C0=""2180000001"" C1=""Furgoneta reparto"" C2=""24.000,00""", Xml)
        Assert.DoesNotContain("2170000001", Xml)
        ' The check of the elements finds the tab in the laptop's description.
        Assert.Equal("2170000001" & vbTab & "Portatil" & vbTab & "HP".PadRight(31) & vbCrLf & vbTab & "Campo DESCRIPCION tiene un tabulador" & vbCrLf & vbCrLf,
                     U.Pedir("INFORMEVALIDACIONELEMENTOS", "x" & E))
        Assert.Equal("", U.Pedir("COMPROBARAMORTIZACIONES", "1" & E))
        Assert.StartsWith("ERROR:", U.Pedir("COMPROBARAMORTIZACIONES", "x" & E))
    End Sub

    <Fact> Public Sub ConsolidaLosElementosDelAñoAnterior()
        U.CrearEmpresa("Activos26", "26")
        Dim Consolidar = Function() U.Pedir("NSMENU", "<EMPRESA>Activos26</EMPRESA><FUNCT>CONSOLIDARAMORTIZACIONES</FUNCT><ITEM><DESCRIPCION>a</DESCRIPCION><VALOR>Activos</VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>1</VALOR><DESCRIPCION>c</DESCRIPCION><VALOR>0</VALOR><DESCRIPCION>d</DESCRIPCION><VALOR>0</VALOR></ITEM>")
        Consolidar()
        Consolidar()
        Assert.Equal("2180000001" & vbTab & "Furgoneta reparto" & vbCrLf, U.Pedir("AMORT", "LIST|<EMPRESA>Activos26</EMPRESA>"))
        Assert.Equal("01/04/25", U.Pedir("DATOSAMORT", "2180000001" & vbTab & "0<EMPRESA>Activos26</EMPRESA>").Split(CChar(vbTab))(21))
    End Sub
End Class
