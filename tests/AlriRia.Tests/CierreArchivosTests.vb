Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml.Linq
Imports Web.Tests
Imports Xunit

' Year end, integrity checks, files and backups, each on a fresh user and data folder.
' In-process the site folder (AppPath) is the test's own folder, so Uploads\ and Downloads\ are
' made here as the site's build makes them.
<Collection("Servicio")>
Public Class CierreArchivosTests
    Private ReadOnly U As New Usuario()
    Private ReadOnly Sitio As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Usuario As String = Path.GetDirectoryName(U.Datos)

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Directory.CreateDirectory(Path.Combine(Sitio, "Uploads"))
        Directory.CreateDirectory(Path.Combine(Sitio, "Downloads"))
        U.CrearEmpresa("Taller")
        Asiento("(AUTO)", "15/03/25", "5720000001", "7000000001", "100")
        Asiento("(AUTO)", "16/03/25", "6000000001", "5720000001", "40")
        Asiento("000005", "17/03/25", "5720000002", "1000000001", "500")
    End Sub

    Private Sub Asiento(Numero As String, Fecha As String, Debe As String, Haber As String, Importe As String)
        Assert.StartsWith("OK", U.Asiento("Taller", Fecha, Debe, Haber, Importe, Numero:=Numero))
    End Sub

    ''' <summary>NSMENU with the FUNCT code and one item per value, as the menus send them.</summary>
    Private Function Menu(Funct As String, Empresa As String, ParamArray Valores As String()) As String
        Dim Items As String = String.Concat(Valores.Select(Function(V) "<DESCRIPCION>d</DESCRIPCION><VALOR>" & V & "</VALOR><TIPO>0</TIPO>"))
        Return U.Pedir("NSMENU", "<EMPRESA>" & Empresa & "</EMPRESA><FUNCT>" & Funct & "</FUNCT><ITEM>" & Items & "</ITEM>")
    End Function

    ''' <summary>The lines of one entry as "account:amount", sorted.</summary>
    Private Function Apuntes(Empresa As String, Numero As String, Fecha As String) As String()
        Dim Xml = XElement.Parse(U.Pedir("LEERASIENTO", "<EMPRESA>" & Empresa & "</EMPRESA><ASIENTO>" & Numero & "</ASIENTO><FECHA>" & Fecha & "</FECHA>"))
        Return Xml.Descendants("APUNTE").Select(Function(A) A.Attribute("CUENTA").Value & ":" & A.Attribute("IMPORTE").Value).OrderBy(Function(S) S).ToArray()
    End Function

    Private Function Acumulado(Empresa As String, Cuenta As String) As String
        Dim Meses = XElement.Parse(U.Pedir("LEERPLAN", "<EMPRESA>" & Empresa & "</EMPRESA><CUENTA>" & Cuenta & "</CUENTA>")).Elements("Mes")
        Return Meses.Last().Element("Acumulado").Value
    End Function

    Private Function Subir(Nombre As String, Contenido As String) As String
        File.WriteAllText(Path.Combine(Sitio, "Uploads", Nombre), Contenido)
        Return Nombre
    End Function

    <Fact> Public Sub CierreSaldaLasCuentasYAperturaLasLlevaAlAñoSiguiente()
        Assert.Equal("OK Proceso Finalizado", Menu("17", "Taller", "31/12/25", "(AUTO)", "Cierre 2025"))
        Assert.Equal({"1000000001:500", "5720000001:-60", "5720000002:-500", "6000000001:-40", "7000000001:100"}, Apuntes("Taller", "000003", "31/12/25"))
        Assert.Equal("0,00", Acumulado("Taller", "572"))

        ' The opening makes "Taller 2026"; income and expense (groups 6 and 7) go as one line to 129.
        Assert.Equal("OK Proceso Finalizado", Menu("18", "Taller", "", "01/01", "(AUTO)", "Apertura 2026"))
        Assert.Equal("26", U.Pedir("GETTOTAL", "AÑO<EMPRESA>Taller 2026</EMPRESA>"))
        Assert.Equal({"1000000001:-500", "1290000000:-60", "5720000001:60", "5720000002:500"}, Apuntes("Taller 2026", "000004", "01/01/26"))
        ' Its chart is a copy of last year's with its balances; the recalculation keeps only the opening.
        Assert.Equal("MSG El Recálculo se completó con éxito", U.Pedir("RECALCULOAUDITORIA", "1<EMPRESA>Taller 2026</EMPRESA>"))
        Assert.Equal("560,00", Acumulado("Taller 2026", "572"))
    End Sub

    <Fact> Public Sub AperturaSinCierrePrevioSeRechaza()
        ' Without hidden data (null in the JSON form) the opening first looks for a closing entry.
        Dim Json As String = "{""Funct"":""752"",""HiddenData"":null,""Items"":[{""Value"":""""},{""Value"":""01/01""},{""Value"":""(AUTO)""}]}"
        Assert.Equal("MSG:Debe efectuar el cierre antes de la apertura", U.Pedir("NSMENUJSON", Json & "<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal({"Taller.nst"}, Directory.GetFiles(U.Datos, "*.nst").Select(AddressOf Path.GetFileName))
    End Sub

    <Fact> Public Sub RecalculoRehaceLosSaldosDesdeElDiario()
        ' By analytic account it sums the analytic journal (empty here); then back from the whole journal.
        Assert.Equal("MSG El Recálculo se completó con éxito", Menu("111", "Taller", "", "0001"))
        Assert.Equal("0,00", Acumulado("Taller", "572"))
        Assert.Equal("MSG El Recálculo se completó con éxito", Menu("111", "Taller", "", ""))
        Assert.Equal("560,00", Acumulado("Taller", "572"))
    End Sub

    <Fact> Public Sub AuditoriaCompactaLasTablas()
        Dim Extra As String = Path.Combine(U.Datos, "EXTRA01.NSD")
        Dim Largo As Long = New FileInfo(Extra).Length
        U.Pedir("ANULARASIENTO", "<EMPRESA>Taller</EMPRESA><ASIENTO>000002</ASIENTO><FECHA>16/03/25</FECHA>")
        Dim Informe As String = U.Pedir("AUDITORIAYREINDEXACION", "1<EMPRESA>Taller</EMPRESA>")
        Assert.Contains("<TD align='left'>EXTRA</TD><TD align='left'>Diario</TD><TD ALIGN=RIGHT><FONT COLOR=BLACK>4,00</FONT>", Informe)
        Assert.Equal(Largo * 4 \ 6, New FileInfo(Extra).Length)
        ' Menu 65 audits only the tables marked: the fourth item marks all, then one item per table.
        Assert.DoesNotContain(">EXTRA<", Menu("65", "Taller", "", "", "", "0", "0", "1"))
        Assert.Contains(">PLANC<", Menu("65", "Taller", "", "", "", "0", "0", "1"))
        Assert.Contains("Auditoria", File.ReadAllText(Path.Combine(U.Datos, "Audit01.txt")))
    End Sub

    <Fact> Public Sub ReindexacionReconstruyeUnIndiceRoto()
        Dim Indice As String = Path.Combine(U.Datos, "PLANC01.nsc")
        File.WriteAllBytes(Indice, File.ReadAllBytes(Indice).Take(3).Concat(New Byte(CInt(New FileInfo(Indice).Length) - 4) {}).ToArray())
        ' (With the index zeroed LEERPLAN fails, and leaves the table open for a while.)
        Assert.Contains(">PLANC<", Menu("6065", "Taller", "", "", "", "0", "0", "1"))
        Assert.Equal("560,00", Acumulado("Taller", "572"))
    End Sub

    <Fact> Public Sub ArchivosCerradosAvisaDeUnaTablaEnUso()
        Assert.Equal("MSG Todo correcto", U.Pedir("ARCHIVOSCERRADOS", "<EMPRESA>Taller</EMPRESA>"))
        Using New FileStream(Path.Combine(U.Datos, "EXTRA01.NSD"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Equal("ERROR:Bloqueados:<BR>EXTRA.nsd<BR>", U.Pedir("ARCHIVOSCERRADOS", "<EMPRESA>Taller</EMPRESA>"))
        End Using
    End Sub

    <Fact> Public Sub AsientosVaciosListaLosNumerosQueFaltan()
        Assert.Equal("asiento =000003" & vbLf & "asiento =000004" & vbLf, U.Pedir("COMPROBARASIENTOSVACIOS", "1<EMPRESA>Taller</EMPRESA>"))
    End Sub

    <Fact> Public Sub CopiaDeSeguridadSeRestauraConLosMismosDatos()
        Dim Zip As String = U.Pedir("COPIASEGURIDAD", "MULTIEMPRESA|1~0~0#Taller~")
        Assert.StartsWith("Downloads/copia Selvorio ", Zip)
        File.Copy(Path.Combine(Sitio, Zip), Path.Combine(Sitio, "Uploads", "copia.zip"), True)
        Assert.Equal("Taller~1", U.Pedir("UPLOAD", Sitio & "\Uploads\copia.zip"))
        Assert.Equal(U.Pedir("ULTIMOSAPUNTES", "<EMPRESA>Taller</EMPRESA>"), U.Pedir("ULTIMOSAPUNTES", "<EMPRESA>Taller~1</EMPRESA>"))
        Assert.Equal("560,00", Acumulado("Taller~1", "572"))

        Assert.Equal("ERROR  Nombre de empresa no válido<BR>", U.Pedir("COPIASEGURIDAD", "MULTIEMPRESA|1~0~0#../Taller~"))
        Assert.StartsWith("ERROR:Archivo: ", U.Pedir("UPLOAD", Sitio & "\Uploads\nada.zip"))
    End Sub

    <Fact> Public Sub CopiaConDatosComunesLlevaYRestauraLaTablaGlobal()
        ' Menu 107 files a NIF in the global table; the third flag takes every file of it. A form
        ' that lacks fields is not saved, and says so.
        Assert.StartsWith("ERROR", U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>107</FUNCT><ITEM><DESCRIPCION>CUENTA</DESCRIPCION><VALOR>4300000001</VALOR>" &
                                           "<DESCRIPCION>N.I.F.</DESCRIPCION><VALOR>B12345674</VALOR></ITEM>"))
        IvaTests.Datos(U, "4300000001", "ZETA SL", "B12345674")
        Dim Carpeta As String = Path.Combine(Usuario, "Global")
        Dim Datos As Byte() = File.ReadAllBytes(Path.Combine(Carpeta, "DATGL00.NSD"))
        Dim Zip As String = U.Pedir("COPIASEGURIDAD", "MULTIEMPRESA|1~1~1#Taller~")
        Using Copia = Compression.ZipFile.OpenRead(Path.Combine(Sitio, Zip))
            Assert.Contains("Global/DATGL00.NSD", Copia.Entries.Select(Function(E) E.FullName.Replace("\", "/")))
        End Using
        File.Copy(Path.Combine(Sitio, Zip), Path.Combine(Sitio, "Uploads", "global.zip"), True)
        Directory.Delete(Carpeta, True)
        Assert.Equal("Taller~1", U.Pedir("UPLOAD", Sitio & "\Uploads\global.zip"))
        Assert.Equal(Datos, File.ReadAllBytes(Path.Combine(Carpeta, "DATGL00.NSD")))
    End Sub

    <Fact> Public Sub CopiasDelServidorSeListanDescarganYRestauran()
        ' The server's backup job leaves zips in BACKUP\SELVORIO and files in BACKUP\PERSONAL.
        Assert.Equal("", U.Pedir("SHOWCOPIAS", ""))
        Assert.Equal("", U.Pedir("SHOWARCHIVOS", ""))
        Assert.Equal("Downloads/Taller.zip", Menu("CopiaSeguridadPROGRESS2", "Taller", ""))
        Assert.StartsWith("0,0,FINISH", File.ReadAllText(Path.Combine(Usuario, "Config", "Progress.txt")))
        File.Copy(Path.Combine(Sitio, "Downloads", "Taller.zip"), Path.Combine(Usuario, "BACKUP", "SELVORIO", "lunes.zip"))
        File.WriteAllText(Path.Combine(Usuario, "BACKUP", "PERSONAL", "notas.txt"), "hola")
        Assert.Equal("lunes" & vbTab, U.Pedir("SHOWCOPIAS", ""))
        Assert.Equal("notas.txt" & vbTab, U.Pedir("SHOWARCHIVOS", ""))

        Assert.Equal("Downloads/lunes.zip", Menu("1082", "Taller", "lunes"))
        Assert.Equal("Downloads/notas.txt", Menu("1083", "Taller", "notas.txt"))
        Assert.Equal("hola", File.ReadAllText(Path.Combine(Sitio, "Downloads", "notas.txt")))
        Assert.Equal("ERROR: Nombre de archivo no válido", Menu("1083", "Taller", "../SELVORIO/lunes.zip"))

        Assert.Equal("Taller~1", Menu("1081", "Taller", "lunes"))
        ' RESTAURACOPIA takes the latest copy as the user's setting says: 2 a new company, 3 over it.
        Dim Opcion As String = "<DESCRIPCION>a</DESCRIPCION><VALOR>0</VALOR><TIPO>31</TIPO><DESCRIPCION>b</DESCRIPCION><VALOR>1</VALOR><TIPO>31</TIPO>"
        U.Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>ConfiguracionCopias2</FUNCT><ITEM>" & Opcion & "</ITEM>")
        Assert.Equal("Taller~2", U.Pedir("RESTAURACOPIA", ""))
        Assert.Equal("560,00", Acumulado("Taller~2", "572"))
    End Sub

    <Fact> Public Sub PdfsDeLaEmpresaSeGuardanYSeMuestran()
        Assert.Equal("", U.Pedir("COPIARPDF", Subir("fra1.pdf", "%PDF uno") & "<EMPRESA>Taller</EMPRESA>"))
        Assert.False(File.Exists(Path.Combine(Sitio, "Uploads", "fra1.pdf")))
        ' SHOWPDF2 finds the scan of a journal line by its record: packed date, entry and account.
        Assert.Equal("", U.Pedir("COPIARPDF2", "fra1.pdf,C503150000015720000001.pdf<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("Downloads/C503150000015720000001.pdf", U.Pedir("SHOWPDF2", "1<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("Error:PDF No existe", U.Pedir("SHOWPDF2", "3<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("Downloads/fra1.pdf", U.Pedir("SHOWPDF", "fra1.pdf<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("%PDF uno", File.ReadAllText(Path.Combine(Sitio, "Downloads", "fra1.pdf")))
        Assert.Equal("", U.Pedir("SHOWPDF", "../Taller.nst<EMPRESA>Taller</EMPRESA>"))
        Assert.False(File.Exists(Path.Combine(Sitio, "Taller.nst")))
        ' COPIADEIMAGENES copies a company file to the uploads and to the folder named.
        Dim Destino As String = Path.Combine(Usuario, "Envio") & "\"
        Assert.Equal("", U.Pedir("COPIADEIMAGENES", "fra1.pdf|" & Destino & "<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("%PDF uno", File.ReadAllText(Path.Combine(Usuario, "Envio", "fra1.pdf")))
        Assert.Equal("ERROR: Nombre de archivo no válido", U.Pedir("COPIADEIMAGENES", "..\Taller.nst|" & Destino & "<EMPRESA>Taller</EMPRESA>"))
        ' The folder named must lie inside the user's folder.
        Dim Fuera As String = Path.Combine(Path.GetDirectoryName(Usuario), "Fuera") & "\"
        Assert.Equal("ERROR: Nombre de archivo no válido", U.Pedir("COPIADEIMAGENES", "fra1.pdf|" & Fuera & "<EMPRESA>Taller</EMPRESA>"))
        Assert.False(Directory.Exists(Fuera))

        ' IMGCOMPROBAR2: names shorter than an entry's scan are bad, or padded to its length.
        Assert.Equal("BAD", Menu("IMGCOMPROBAR2", "Taller", "0"))
        Assert.Equal("OK", Menu("IMGCOMPROBAR2", "Taller", "1"))
        Assert.True(File.Exists(Path.Combine(U.Datos, "Taller", "fra1".PadRight(22) & ".pdf")))
    End Sub

    <Fact> Public Sub ImagenesSeGuardanPorFechaYSeListan()
        Assert.Equal("", U.Pedir("COPIARIMAGE", Subir("img1.pdf", "%PDF 1") & "<EMPRESA>Taller</EMPRESA>"))
        Assert.Equal("", U.Pedir("COPIARIMAGE", Subir("img2.pdf", "%PDF 2") & "<EMPRESA>Taller</EMPRESA>"))
        Dim Dia As String = Path.Combine(U.Datos, "Taller", "Images", Format(Now, "yyMMdd"))
        Assert.Equal({"img1.pdf", "img2.pdf"}, Directory.GetFiles(Dia).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N))
        Dim Arbol As String = U.Pedir("LEERIMAGETREE", "T1,Abrir,white,pagina.aspx,VER<EMPRESA>Taller</EMPRESA>")
        Assert.Contains("<li class='nsLL'>" & Format(Now, "yyMMdd"), Arbol)
        Assert.Contains("img2.pdf"")'>img2</a>", Arbol)
    End Sub

    <Fact> Public Sub SetupDownloadComprimeUnaCarpetaDeModelos()
        Assert.Equal("OK", U.Pedir("CREARDIRECTORIOMODELO", "Ventas"))
        Assert.Equal("Downloads/Ventas.zip", U.Pedir("SETUPDOWNLOAD", "Ventas|MODELODIR|1"))
        Assert.True(File.Exists(Path.Combine(Sitio, "Downloads", "Ventas.zip")))
        Assert.Equal("ERROR: Ruta no válida", U.Pedir("SETUPDOWNLOAD", "../Config|MODELODIR|1"))
        Assert.Equal("ERROR:OTRA NO EXISTE", U.Pedir("SETUPDOWNLOAD", "Ventas|OTRA|1"))
    End Sub
End Class

' PROGRESS2 takes a minute (six passes of ten one-second steps): it runs beside the other tests,
' through the site in a process of its own.
Public Class ProgresoTests
    <Fact> Public Sub Progress2InformaDelAvanceHastaTerminar()
        Dim U As New Usuario()
        Dim Progreso As String = Path.Combine(Path.GetDirectoryName(U.Datos), "Config", "Progress.txt")
        Using Site As New Site("001_AlriRia/site"), Web As New WebClient()
            Dim Pedir = Function(Cmd As String, Contenido As String) XElement.Parse(Text.Encoding.UTF8.GetString(
                Web.UploadValues(Site.Url & "Servicio.asmx/CNXML", New Specialized.NameValueCollection From {{"XMLStr", U.Peticion(Cmd, Contenido)}}))).Value
            Assert.Equal("Taller", Pedir("CREAREMPRESA", "Taller<EMPRESA></EMPRESA><VALOR>A=25/P=01/I=0/Z=00</VALOR>"))
            Dim Tarea = Tasks.Task.Run(Function() Pedir("NSMENU", "<EMPRESA>Taller</EMPRESA><FUNCT>PROGRESS2</FUNCT><ITEM><DESCRIPCION>d</DESCRIPCION><VALOR></VALOR></ITEM>"))
            Dim Visto As String = ""
            While Not Tarea.IsCompleted AndAlso Not Visto.Contains("Pass 2")
                Thread.Sleep(500)
                If File.Exists(Progreso) Then Visto = File.ReadAllText(Progreso)
            End While
            Assert.Matches("^\d+,100,Pass 2 - \d+%", Visto)
            Assert.StartsWith("Emmpresa: Taller Configdir: ", Tarea.Result)
            Assert.StartsWith("100,100,FINISH", File.ReadAllText(Progreso))
        End Using
    End Sub
End Class
