Imports System.IO
Imports NPOI.XSSF.UserModel
Imports Xunit

' Bank reconciliation: each test on a fresh user whose company "Banco" has four
' entries on the bank account 5720000001 in March 2025 (+1210, -363, -12,50, +500) and a March
' statement of the same bank written by hand: opening balance 1000, +1210, -363, -12,50, -40.
<Collection("Servicio")>
Public Class ConciliacionTests
    Private ReadOnly U As New Usuario()
    Private Const E As String = "<EMPRESA>Banco</EMPRESA>"
    Private Shared ReadOnly Subidas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Uploads")

    Public Sub New()
        U.CrearEmpresa("Banco")
        Asiento("05/03/25", "5720000001", "4300000001", "Cobro fra 1", "1210")
        Asiento("12/03/25", "4000000001", "5720000001", "Pago prov", "363")
        Asiento("20/03/25", "6260000001", "5720000001", "Comision", "12,50")
        Asiento("28/03/25", "5720000001", "4300000001", "Cobro fra 2", "500")
        Directory.CreateDirectory(Subidas)
        File.WriteAllText(Path.Combine(Subidas, "marzo.q43"), Norma43("250301", "250331", 1000,
            {"250305", "2", "1210", "TRANSF", "COBRO FACTURA 1"}, {"250312", "1", "363", "RECIBO", "PAGO PROVEEDOR"},
            {"250320", "1", "12,50", "COMISION", "COMISION MARZO"}, {"250325", "1", "40", "TARJETA", "COMPRA TARJETA"}))
        Assert.Equal("OK", Menu("351", "x", "marzo.q43"))
    End Sub

    Private Sub Asiento(Fecha As String, Debe As String, Haber As String, Texto As String, Importe As String)
        U.Asiento("Banco", Fecha, Debe, Haber, Importe, Texto)
    End Sub

    ''' <summary>A Norma 43 statement: record 11 (account, period, opening balance, holder), a 22
    ''' and a 23 per movement {yyMMdd, 1 charge / 2 credit, amount, reference, concept}, 33, 88.</summary>
    Private Shared Function Norma43(Desde As String, Hasta As String, Saldo As Double, ParamArray Movs As String()()) As String
        Dim Cuenta As String = "2100" & "0001" & "0000000001"
        Dim Imp = Function(V As Double) Format(Math.Round(V * 100), "00000000000000")
        Dim L As New List(Of String) From {"11" & Cuenta & Desde & Hasta & "2" & Imp(Saldo) & "978" & "3" & "TALLER BANCO SL".PadRight(26) & "   "}
        For Each M In Movs
            L.Add("22" & "    " & "0001" & M(0) & M(0) & "02" & "000" & M(1) & Imp(CDbl(M(2))) & "0000000000" & M(3).PadRight(12) & "".PadRight(16))
            L.Add("23" & "01" & M(4).PadRight(38) & "".PadRight(38))
        Next
        L.Add("33" & Cuenta & "".PadRight(60))
        L.Add("88" & New String("9"c, 18) & "".PadRight(60))
        Return String.Join(vbCrLf, L) & vbCrLf
    End Function

    Private Function Conciliacion(Texto As String) As String
        Return U.Pedir("LCONCILIACIONBANCARIA", Texto & E)
    End Function

    ''' <summary>An NSMENU request; its items are V0, V1, ... with these values.</summary>
    Private Function Menu(Funct As String, ParamArray Valores As String()) As String
        Dim Items As String = String.Concat(Valores.Select(Function(V, I) "<DESCRIPCION>V" & I & "</DESCRIPCION><VALOR>" & V & "</VALOR><TIPO>" & If(I > 4, "31", "0") & "</TIPO>"))
        Return U.Pedir("NSMENU", E & "<FUNCT>" & Funct & "</FUNCT><ITEM>" & Items & "</ITEM>")
    End Function

    Private Shared Function Filas(Texto As String) As String()
        Return Texto.Split({vbCr}, StringSplitOptions.None)
    End Function

    <Fact> Public Sub ConciliaElExtractoNorma43()
        Assert.Equal("marzo.q43", U.Pedir("GETQ43", ""))
        Assert.Equal("TALLER BANCO SL" & vbTab & "210000010000000001" & vbTab & "01/03/25" & vbTab & "31/03/25", Conciliacion("LEERCABECERAQ43|marzo.q43"))
        ' Movements and their matches: the bank's credit matches the ledger's debit and so on; the
        ' card payment is only in the bank and the second collection only in the ledger.
        Dim R = Filas(Conciliacion("CONCILIA|x~marzo.q43~5720000001~01/03/2025~31/03/2025~1"))
        Assert.StartsWith("*" & vbTab & "CC: 210000010000000001", R(0))
        Assert.Contains("Saldo Inicial Banco..." & vbTab & vbTab & "1000" & vbTab, R(1))
        Assert.StartsWith("05/03/2025" & vbTab & "TRANSF COBRO FACTURA 1 " & vbTab & "0" & vbTab & "1210" & vbTab & "1" & vbTab & "05/03/25" & vbTab & "000001", R(3))
        Assert.EndsWith(vbTab & "-363", R(4))
        Assert.Equal("25/03/2025" & vbTab & "TARJETA COMPRA TARJETA " & vbTab & "-40" & vbTab & "0" & vbTab, R(6))
        Assert.Contains("000004", R(7))
        Assert.Contains("Diferencias Banco..." & vbTab & "-40" & vbTab & "0", R(9))
        Assert.EndsWith("Diferencias Cuenta Contable..." & vbTab & "500" & vbTab & "0", R(9))
        Assert.Equal(vbTab & "Saldo Final Banco..." & vbTab & vbTab & "1794,5" & vbTab & vbTab & vbTab & vbTab & "Saldo Final Contabilidad..." & vbTab & "1334,5" & vbTab, R(12))
        ' The same through menu 352 (the older Conciliacion).
        Assert.Equal(String.Join(vbCr, R), Menu("352", "x", "marzo.q43", "5720000001", "01/03/2025", "31/03/2025", "1", "0", "0", "0"))
        ' From a start date inside the year its own entries are in the period, not in the opening balance.
        Dim Desde5 = Conciliacion("CONCILIA|x~marzo.q43~5720000001~05/03/2025~31/03/2025~1")
        Assert.EndsWith("Saldo Inicial Contabilidad..." & vbTab & "0" & vbTab, Filas(Desde5)(1))
        Assert.Equal(Desde5, Menu("352", "x", "marzo.q43", "5720000001", "05/03/2025", "31/03/2025", "1", "0", "0", "0"))
        ' Only the differences, then the plain listing with its running balance (HTML).
        Dim D = Filas(Conciliacion("CONCILIA|x~marzo.q43~5720000001~01/03/2025~31/03/2025~2"))
        Assert.StartsWith("25/03/2025", D(2))
        Assert.Contains("Cuadre Banco..." & vbTab & vbTab & "2294,5", D.Last(Function(F) F <> ""))
        Dim Html = Conciliacion("CONCILIA|x~marzo.q43~5720000001~01/03/2025~31/03/2025~4")
        Assert.Contains("<title>Datos del Archivo Q43</title>", Html)
        Assert.Contains("1.794,50</FONT></TD></TR></TABLE>", Html)
        ' Over the whole year the ledger's balance comes from the chart of accounts.
        Assert.Contains("Saldo Final Contabilidad..." & vbTab & "1334,5", Conciliacion("CONCILIA|x~marzo.q43~5720000001~01/01/25~31/12/25~1"))
        ' Menu 353 deletes the statement.
        Assert.Equal("OK", Menu("353", "x", "marzo.q43"))
        Assert.Equal("", U.Pedir("GETQ43", ""))
        Assert.StartsWith("ERROR:", Menu("353", "x", "marzo.q43"))
    End Sub

    <Fact> Public Sub ImportesRepetidosYErroresDelExtracto()
        ' Reconciliation by amount (3): the bank charges 12,50 twice and the ledger once.
        File.WriteAllText(Path.Combine(Subidas, "dos.q43"), Norma43("250301", "250331", 0,
            {"250320", "1", "12,50", "COMISION", "UNO"}, {"250321", "1", "12,50", "COMISION", "DOS"}))
        Menu("351", "x", "dos.q43")
        Dim R = Filas(Conciliacion("CONCILIA|x~dos.q43~5720000001~01/03/2025~31/03/2025~3"))
        Assert.Equal({"20/03/2025", "21/03/2025", " "}, R.Skip(2).Take(3).Select(Function(F) F.Split(CChar(vbTab))(0)))
        Assert.Contains(vbTab & "000003" & vbTab & "Comision", R(4))
        Assert.EndsWith(vbTab & " " & vbTab & "-12,5", R(4))
        ' An overdrawn account (key 1 at position 33 of record 11) opens below zero.
        File.WriteAllText(Path.Combine(Subidas, "deudor.q43"), Norma43("250301", "250331", 1000, {"250305", "2", "1210", "TRANSF", "COBRO"}).Remove(32, 1).Insert(32, "1"))
        Menu("351", "x", "deudor.q43")
        Dim Deudor = Conciliacion("CONCILIA|x~deudor.q43~5720000001~01/03/2025~31/03/2025~1")
        Assert.StartsWith(vbTab & "Saldo Inicial Banco..." & vbTab & "-1000" & vbTab, Filas(Deudor)(1))
        Assert.Equal(Deudor, Menu("352", "x", "deudor.q43", "5720000001", "01/03/2025", "31/03/2025", "1", "0", "0", "0"))

        Assert.Equal("ERROR Por favor seleccione correctamnete las Fechas", Conciliacion("CONCILIA|x~marzo.q43~5720000001~31/03/2025~01/03/2025~1"))
        Assert.Equal("ERROR Cuenta Contable Sin Movimientos...", Conciliacion("CONCILIA|x~marzo.q43~5720000009~01/03/2025~31/03/2025~1"))
        Assert.StartsWith("ERROR Debe elegir un archivo q43", Conciliacion("CONCILIA|x~~5720000001~01/03/2025~31/03/2025~1"))
        Assert.StartsWith("ERROR:El archvivo Q43:", Conciliacion("CONCILIA|x~nada.q43~5720000001~01/03/2025~31/03/2025~1"))
        File.WriteAllText(Path.Combine(Subidas, "malo.q43"), "99 no es un extracto" & vbCrLf)
        Menu("351", "x", "malo.q43")
        Assert.Equal("ERROR Formato de Archivo Q43 Incorrecto", Conciliacion("CONCILIA|x~malo.q43~5720000001~01/03/2025~31/03/2025~1"))
        Assert.Equal("ERROR:El archivo seleccionado no contiene una cabecera Q43 válida", Conciliacion("LEERCABECERAQ43|malo.q43"))
        Assert.Equal("ERROR:Nombre de archivo Q43 no válido", Conciliacion("LEERCABECERAQ43|../marzo.q43"))
        Assert.Equal("ERROR:No se encuentra el archivo Q43 seleccionado", Conciliacion("LEERCABECERAQ43|nada.q43"))
    End Sub

    <Fact> Public Sub ConciliaElExtractoExcel()
        Dim Libro As New XSSFWorkbook()
        Dim Hoja = Libro.CreateSheet("Extracto")
        Dim Filas = {New Object() {"Titular: TALLER BANCO SL"}, New Object() {"Cuenta: ES7621000001000000000001"},
                     New Object() {"Periodo: 01/03/2025 - 31/03/2025"}, New Object() {"Fecha", "Concepto", "Fecha valor", "Importe"},
                     New Object() {#3/5/2025#, "COBRO FACTURA 1", #3/5/2025#, 1210.0}, New Object() {#3/12/2025#, "PAGO PROVEEDOR", #3/12/2025#, -363.0},
                     New Object() {#3/20/2025#, "COMISION", #3/20/2025#, -12.5}, New Object() {#3/25/2025#, "COMPRA TARJETA", #3/25/2025#, -40.0}}
        For I = 0 To Filas.Length - 1
            Dim Fila = Hoja.CreateRow(I)
            For C = 0 To Filas(I).Length - 1
                Dim V = Filas(I)(C)
                If TypeOf V Is String Then Fila.CreateCell(C).SetCellValue(CStr(V)) Else Fila.CreateCell(C).SetCellValue(If(TypeOf V Is Date, CDate(V).ToOADate(), CDbl(V)))
            Next
        Next
        Using F = File.Create(Path.Combine(Subidas, "marzo.xlsx"))
            Libro.Write(F)
        End Using
        Assert.Equal("OK", Menu("351", "x", "marzo.xlsx"))
        Assert.Equal("marzo.xlsx", U.Pedir("GETQ43EXCEL", ""))
        Assert.Equal("TALLER BANCO SL" & vbTab & "ES7621000001000000000001" & vbTab & "01/03/25" & vbTab & "31/03/25", Conciliacion("LEERCABECERAEXCEL|marzo.xlsx"))
        Assert.StartsWith("Titular: TALLER BANCO SL" & vbCrLf, Conciliacion("LEEREXCEL|marzo.xlsx"))
        ' Dates in A and C, one signed amount column D, data from row 1: charges lower the bank's
        ' balance (794,50 from an opening of 0).
        Dim R = Conciliacion("CONCILIAEXCEL|x~marzo.xlsx~5720000001~01/03/2025~31/03/2025~1~A~B~C~D~D~1").Split(CChar(vbCr))
        Assert.StartsWith("12/03/2025" & vbTab & "PAGO PROVEEDOR" & vbTab & "-363" & vbTab & "0" & vbTab & "1" & vbTab & "12/03/25", R(4))
        Assert.StartsWith(vbTab & "Diferencias Banco..." & vbTab & "-40" & vbTab & "0", R(9))
        Assert.Contains("Saldo Final Banco..." & vbTab & vbTab & "794,5" & vbTab, R(12))
        Assert.Equal("ERROR:Nombre de archivo Excel no válido", Conciliacion("LEERCABECERAEXCEL|marzo.q43"))
        ' A workbook of numbers alone has no shared strings; its sheet is read by number.
        Dim Numeros As New XSSFWorkbook()
        Numeros.CreateSheet("Saldos").CreateRow(0).CreateCell(0).SetCellValue(42.0)
        Dim Ruta As String = Path.Combine(Subidas, "numeros.xlsx")
        Using F = File.Create(Ruta)
            Numeros.Write(F)
        End Using
        Using Z = Compression.ZipFile.Open(Ruta, Compression.ZipArchiveMode.Update)
            Z.GetEntry("xl/sharedStrings.xml")?.Delete()
        End Using
        Dim Lector As New AlriRia.ExcelReader(Path.Combine(Subidas, "lector"))
        Lector.OpenBook(Ruta)
        Assert.Equal("42" & vbCrLf, Lector.ReadSheet(1))
        ' A formula reads as the value stored with it, a SUM stored without one is added up, an IF
        ' without one and with no third argument reads "" when false, rich text reads as all its
        ' runs, and a column past Z keeps its place after blank cells.
        Dim Formulas As New XSSFWorkbook()
        Dim Medias = Formulas.CreateSheet("Medias").CreateRow(0)
        Medias.CreateCell(0).SetCellValue(2.0)
        Medias.CreateCell(1).SetCellValue(4.0)
        Medias.CreateCell(2).SetCellFormula("AVERAGE(A1:B1)")
        Dim Rico As New XSSFRichTextString("Saldo final")
        Dim Negrita = Formulas.CreateFont()
        Negrita.IsBold = True
        Rico.ApplyFont(0, 5, Negrita)
        Rico.ApplyFont(5, 11, Formulas.CreateFont())
        Medias.CreateCell(3).SetCellValue(Rico)
        XSSFFormulaEvaluator.EvaluateAllFormulaCells(Formulas)
        Medias.CreateCell(4).SetCellFormula("SUM($A$1:$B$1)")
        Medias.CreateCell(5).SetCellFormula("IF(1>2,7)")
        Medias.CreateCell(27).SetCellValue(9.0)
        Using F = File.Create(Path.Combine(Subidas, "medias.xlsx"))
            Formulas.Write(F)
        End Using
        Lector = New AlriRia.ExcelReader(Path.Combine(Subidas, "medias"))
        Lector.OpenBook(Path.Combine(Subidas, "medias.xlsx"))
        Assert.Equal("2" & vbTab & "4" & vbTab & "3" & vbTab & "Saldo final" & vbTab & " 6" & New String(CChar(vbTab), 23) & "9" & vbCrLf, Lector.ReadSheet(1))
    End Sub

    <Fact> Public Sub ImportaLosMovimientosComoAsientos()
        ' Bank accounts are the company's accounts of the groups set as banks (nature 10).
        U.Pedir("NSMENU", E & "<HIDDEN>10</HIDDEN><FUNCT>LNaturalezaCuentasConfigGrabaNaturaleza</FUNCT><ITEM><DESCRIPCION>a</DESCRIPCION><VALOR>572</VALOR><DESCRIPCION>b</DESCRIPCION><VALOR>572</VALOR></ITEM>")
        Assert.Equal(",5720000001", Conciliacion("LEERCTASBANCOS|"))
        ' Each row (date, concept, charge, credit) becomes an entry between the bank and 6290000001.
        Dim Datos = "x~5720000001~a~b~c~d~000~e~f~g~6290000001" & vbCr & "25/03/2025" & vbTab & "COMPRA TARJETA" & vbTab & "-40" & vbTab & "0" & vbCr & "26/03/2025" & vbTab & "INGRESO" & vbTab & "0" & vbTab & "75,5"
        Assert.Equal("000005 25/03/2025 " & vbTab & "000006 26/03/2025 ", Conciliacion("IMPORTARTODO|" & Datos))
        Dim Saldo = Function(Cta As String) U.Pedir("LEERCUENTA", E & "<CUENTA>" & Cta & "</CUENTA><DHS>S</DHS><DESDE>3</DESDE><HASTA>3</HASTA>")
        Assert.Equal("1370", Saldo("5720000001"))
        Assert.Equal("-35,5", Saldo("6290000001"))
    End Sub

    <Fact> Public Sub PlantillasExcelSeGrabanSubenYBorran()
        Assert.Equal("OK", Conciliacion("GRABAPLANTILLA|banco1.txt~A~B~C~D~D~5"))
        Assert.Equal("A" & vbCrLf & "B" & vbCrLf & "C" & vbCrLf & "D" & vbCrLf & "D" & vbCrLf & "5" & vbCrLf, Conciliacion("LEERPLANTILLA|banco1.txt"))
        File.WriteAllText(Path.Combine(Subidas, "caixa.txt"), "A" & vbCrLf)
        Assert.Equal("OK", Conciliacion("SUBIRPLANTILLA|caixa.txt"))
        Assert.Equal({"banco1.txt", "caixa.txt"}, U.Pedir("GETQ43PLANTILLASEXCEL", "").Split(CChar(vbTab)).OrderBy(Function(N) N))
        Assert.Equal("OK", Conciliacion("BORRARPLANTILLA|banco1.txt"))
        Assert.Equal("caixa.txt", U.Pedir("GETQ43PLANTILLASEXCEL", ""))
        Assert.Equal("", Conciliacion("LEERPLANTILLA|banco1.txt"))
        Assert.StartsWith("ERROR:", Conciliacion("BORRARPLANTILLA|banco1.txt"))
    End Sub
End Class
