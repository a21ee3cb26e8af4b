Imports System.IO
Imports System.Text
Imports NSFileControl4
Imports System.Web.Script.Serialization

Public Class WSRatios
#Region " Variables "
    ''' <summary>
    ''' Cache entry for a workbook generated during Show: NombreCorto is the template name from the
    ''' ratio, Nombre the generated file name and Ruta its full path in TempDir.
    ''' </summary>
    Public Class ExcelF
        Public NombreCorto As String
        Public Nombre As String
        Public Ruta As String
    End Class
    Public User As String = "", AppPath As String = "", Menu As Menu

    ''' <summary>
    ''' comun is two spaces so that FileGet reads two characters of the company code.
    ''' </summary>
    Private Empresa As String = "", ConfigDir As String = "", TempDir As String = "", VBADir As String = "", RatiosDir As String = "", DatosDir As String = "", comun As String = Space(2)
    Private Emp As String = "", ExcelOpen As New List(Of ExcelF)
#End Region
    Public ID As String = ""
    Public UserName As String = ""
    ''' <summary>
    ''' Empresa1 may be a full path (contains a backslash) or a bare name resolved to DatosDir +
    ''' name + .nst; that file must exist or error 50500 is raised.
    ''' </summary>
    Public Sub New(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal VBADir1 As String, ByVal Empresa1 As String)
        ConfigDir = ConfigDir1
        ' TempDir is ConfigDir lowercased with "config" replaced by "temp"; ProcessRatio derives
        ' the same path for ExcelVBA.
        TempDir = ConfigDir.ToLower.Replace("config", "temp")
        RatiosDir = ConfigDir & "Ratios\"
        VBADir = VBADir1
        DatosDir = DatosDir1
        Empresa = Empresa1
        If Empresa1.Contains("\") Then
            Emp = Empresa
        Else
            Emp = DatosDir & Empresa & ".nst"
        End If

        If Not File.Exists(Emp) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        Dim iFileNo = FreeFile() : FileOpen(iFileNo, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared) : FileGet(iFileNo, comun, 1) : FileClose(iFileNo)
        ' The chart-of-accounts path uses the company code, e.g. PLANC01.NSD for code 01; it is
        ' opened only during Show.
        Planc = DatosDir & "PLANC" & comun & ".NSD"
        If Not Directory.Exists(RatiosDir) Then
            Directory.CreateDirectory(RatiosDir)
        End If
    End Sub
    ''' <summary>
    ''' Returns the .xlsx names in VBADir joined by commas with a trailing comma, creating the
    ''' folder when it is missing.
    ''' </summary>
    Public Function ExcelFiles() As String
        Dim info = New DirectoryInfo(VBADir)
        If Not info.Exists Then
            info.Create()
        End If
        Dim files As FileInfo() = info.GetFiles("*.xlsx")
        Dim info1 As New StringBuilder
        For Each File As FileInfo In files
            info1.Append(File.Name & ",")
        Next
        Return info1.ToString
    End Function
    ''' <summary>
    ''' One tab-separated row per saved ratio: EDIT, the name without its 5-character .json suffix,
    ''' and the delete icon path.
    ''' </summary>
    Public Function LeerRatios() As String
        Dim info = New DirectoryInfo(RatiosDir)
        Dim files As FileInfo() = info.GetFiles("*.json")
        Dim info1 As New StringBuilder
        For Each file As FileInfo In files
            info1.Append("EDIT" & vbTab & file.Name.Substring(0, file.Name.Length - 5) & vbTab & "/images/borrar.png" & vbCrLf)
        Next
        Return info1.ToString
    End Function
    Public Function List() As String
        Dim info = New DirectoryInfo(RatiosDir)
        Dim files As FileInfo() = info.GetFiles("*.json")
        Dim info1 As New StringBuilder
        For Each file As FileInfo In files
            info1.Append(file.Name.Substring(0, file.Name.Length - 5) & ",")
        Next
        Return info1.ToString
    End Function
    ''' <summary>
    ''' Options are tested in order: READ|name returns the JSON, WRITE|name|json stores it,
    ''' BORRAR|name deletes it, and any other text lists the ratios.
    ''' </summary>
    Public Function Consultar(ByVal Opcion As String) As String
        Select Case True
            Case Opcion = "EXCELFILES"
                Return ExcelFiles()
            Case Opcion = "LIST"
                Return List()
            Case Opcion.StartsWith("READ")
                ' Substring(5) skips READ and one separator character; BORRAR skips seven
                ' characters the same way.
                Return System.IO.File.ReadAllText(RatioPath(Opcion.Substring(5), ".json"))
            Case Opcion.StartsWith("WRITE")
                ' Split into at most three parts so the JSON body may itself contain |.
                Dim data() = Opcion.Split(New Char() {"|"c}, 3)
                IO.File.WriteAllText(RatioPath(data(1), ".json"), data(2))
                Return LeerRatios()
            Case Opcion.StartsWith("BORRAR")
                System.IO.File.Delete(RatioPath(Opcion.Substring(7), ".json"))
                Return LeerRatios()
            Case Else
                Return LeerRatios()
        End Select
    End Function

    ''' <summary>
    ''' Resolves RatiosDir + name + extension and rejects any result outside RatiosDir, such as a
    ''' name with ..\; the added trailing separator keeps a sibling folder like Ratios2 from
    ''' matching the prefix.
    ''' </summary>
    Private Function RatioPath(ByVal Nombre As String, ByVal Extension As String) As String
        Dim Base = Path.GetFullPath(RatiosDir)
        If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString) Then Base &= Path.DirectorySeparatorChar
        Dim Ruta = Path.GetFullPath(RatiosDir & Nombre & Extension)
        If Not Ruta.StartsWith(Base, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Nombre de ratio no válido: " & Nombre)
        End If
        Return Ruta
    End Function

    ''' <summary>
    ''' Plan is the chart-of-accounts table read by GetImporteCuentas; DesdeMes and HastaMes bound
    ''' its month loop and are set only in Show.
    ''' </summary>
    Private Plan As New NSFile("", "", False), Planc As String = ""
    Private DesdeMes, HastaMes As String

    ''' <summary>
    ''' Cuentas is a + separated account list, e.g. "57+572"; for each account found (BookMark above
    ''' zero), fields 12 and 13 are summed for every month from DesdeMes to HastaMes, and missing
    ''' accounts add nothing.
    ''' </summary>
    Public Function GetImporteCuentas(ByVal Cuentas As String) As String
        ' recorremos las cuentas, buscamos el total desde y hasta
        Dim Importe As Double = 0
        Dim CtasA = Cuentas.Split("+")
        For I = 0 To CtasA.GetUpperBound(0)
            With Plan
                Plan.SeekKey(CtasA(I))
                If Plan.BookMark > 0 Then
                    For M As Integer = DesdeMes To HastaMes
                        Importe += .KField(12, M) ' importe suplidos
                        Importe += .KField(13, M) ' importe ingresado
                    Next
                End If
            End With
        Next
        Return Importe
    End Function
    ''' <summary>
    ''' Scans every cell of Sheet for the first one containing Concepto and returns column 4 of that
    ''' row, or "0" when no cell matches.
    ''' </summary>
    Public Function GetImporte(ByVal EX As ExcelReader, ByVal Sheet As String, ByVal Concepto As String) As String
        ' abrir el sheet
        EX.SetActiveSheet(Sheet)
        For I = 1 To EX.Rows
            For II = 1 To EX.Cols
                Dim VA = EX.GetCellValue(I, II)
                If VA.Contains(Concepto) Then
                    ' intentamos coger por la izquierda
                    '  enticndo asi que el concepo está en la 3 columna
                    Return EX.GetCellValue(I, 4)
                End If
            Next
        Next
        Return "0"

    End Function
    ''' <summary>
    ''' Menu values 0 and 1 are the month range; entries from index 3 are ratio checkboxes whose
    ''' description is the ratio file name, selected when the value is "1". Returns one
    ''' tab-separated line per ratio: name, amount, minimum, maximum, formula and evaluated
    ''' expression.
    ''' </summary>
    Public Function Show() As String
        Plan.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly())
        Dim SR As New StringBuilder
        Try
            DesdeMes = Menu.GetValue(0)
            HastaMes = Menu.GetValue(1)
            ' recorremos los ratios seleccionados
            For I = 3 To Menu.Count - 1
                If Menu.GetValue(I) = "1" Then
                    Dim Archivo = RatioPath(Menu.GetDescripcion(I), ".json")
                    Dim RiN = ProcessRatio(Archivo)
                    SR.Append(RiN.Nombre & vbTab & RiN.Importe & vbTab & RiN.Minimo & vbTab & RiN.Maximo & vbTab & RiN.Ratio & vbTab & RiN.Calculo & vbCrLf)
                End If
            Next
        Finally
            ' Plan is closed even if a ratio fails; the generated workbooks are deleted only after
            ' a normal run, and the cache is cleared so each call regenerates them.
            Plan.CloseDB()
        End Try
        For Each Ex In ExcelOpen
            File.Delete(Ex.Ruta)
        Next
        ExcelOpen.Clear()
        Return SR.ToString
    End Function
    Private Class RatioInfo
        Public Nombre As String
        Public Importe As String
        Public Minimo As String
        Public Maximo As String
        Public Ratio As String
        Public Calculo As String
    End Class
    Private Class Calc
        Public Var As String
        Public Valor As String
        Public Importe As String
        Public Ratio As String
    End Class

    ''' <summary>
    ''' The ratio JSON holds a Menu: value 0 is the name, 1 the Excel template, 2 newline-separated
    ''' var = expression lines, 3 the minimum and 4 the maximum.
    ''' </summary>
    Private Function ProcessRatio(ByVal Ratio As String) As RatioInfo
        Dim RiO As New RatioInfo
        Dim jss As New JavaScriptSerializer
        Dim M As Menu
        M = jss.Deserialize(Of Menu)(File.ReadAllText(Ratio))

        Dim Arch = M.GetValue(1)
        Dim EX As New ExcelF
        ' Reuses a workbook already generated in this Show call for the same template; otherwise
        ' EX stays new with Nombre Nothing.
        For Each E In ExcelOpen
            If E.NombreCorto = Arch Then
                ' ya estpa creado nos vale
                EX = E
                Exit For
            End If
        Next
        If EX.Nombre Is Nothing Then
            Dim EV As New ExcelVBA With {.DatosDir = DatosDir, .Empresa = Empresa, .VBADir = VBADir, .AppPath = AppPath, .Tempdir = ConfigDir.ToLower.Replace("config", "temp")}
            If Not Directory.Exists(EV.Tempdir) Then
                Directory.CreateDirectory(EV.Tempdir)
            End If
            EX.NombreCorto = M.GetValue(1)
            ' Generates the workbook from the template with the current request Menu and records
            ' it for reuse and later deletion.
            EX.Nombre = EV.ProcesarExcelVBA(M.GetValue(1), 2, Menu)
            EX.Ruta = TempDir & EX.Nombre
            ExcelOpen.Add(EX)
        End If
        Dim Excel As New ExcelReader(TempDir)
        Excel.OpenBook(EX.Ruta)
        Dim Conceptos() = M.GetValue(2).Split(Chr(10))
        Dim Calcs As New List(Of Calc)
        For I = 0 To Conceptos.GetUpperBound(0)
            ' Lines without = are ignored; only the text before the first = and the text between
            ' the first and second = are kept.
            If Conceptos(I).Contains("=") Then
                Dim Values() = Conceptos(I).Split("=")
                Dim C As New Calc
                C.Var = Values(0).Trim
                C.Valor = Values(1).Trim
                Calcs.Add(C)
            End If
        Next
        For Each Cal As Calc In Calcs
            ' A value with : is a source. After stripping outer parentheses, e.g. "(B:57+572)"
            ' becomes "B:57+572"; a part after the colon that starts with a digit is an account
            ' list, otherwise it is a concept searched in sheet B.
            If Cal.Valor.Contains(":") Then
                Cal.Valor = RemoveParens(Cal.Valor)
                Dim VAl() = Cal.Valor.Split(":")
                If IsNumeric(VAl(1).Trim.Substring(0, 1)) Then
                    Cal.Importe = GetImporteCuentas(VAl(1))
                Else
                    Cal.Importe = GetImporte(Excel, VAl(0), VAl(1))
                End If
            Else
                ' Otherwise the value is a formula: Ratio keeps the original text, and names of
                ' variables already computed are replaced by their amounts, e.g. ACT=1200 and
                ' PAS=800 turn "ACT/PAS" into "1200/800", so a variable must be defined above the
                ' line that uses it.
                Cal.Ratio = Cal.Valor
                For Each CAL2 In Calcs
                    If Cal.Valor.Contains(CAL2.Var) Then
                        Cal.Valor = Cal.Valor.Replace(CAL2.Var, CAL2.Importe)
                    End If
                Next
                Cal.Importe = Evaluate(Cal.Valor, 2)
                ' The first formula named RATIO (in any case) fills the result and ends
                ' processing; without one, an empty RatioInfo is returned.
                If Cal.Var.ToUpper = "RATIO" Then
                    RiO.Nombre = M.GetValue(0)
                    RiO.Importe = Cal.Importe ' el importe DEL PERIODO
                    RiO.Minimo = M.GetValue(3)
                    RiO.Maximo = M.GetValue(4)
                    RiO.Calculo = Cal.Valor
                    RiO.Ratio = Cal.Ratio
                    Return RiO
                End If
            End If
        Next
        Return RiO
    End Function
    ''' <summary>
    ''' Removes at most one leading ( and one trailing ), not nested ones.
    ''' </summary>
    Public Function RemoveParens(ByVal value As String) As String
        If value.StartsWith("(") Then
            value = value.Substring(1)
        End If
        If value.EndsWith(")") Then
            value = value.Substring(0, value.Length - 1)
        End If
        Return value
    End Function
    ''' <summary>
    ''' Commas become decimal points before DataTable.Compute, e.g. "1500,5/3" is computed as
    ''' "1500.5/3", then rounded by RoundD; on any failure H_varios.Evaluate is used on the original
    ''' text.
    ''' </summary>
    Private Function Evaluate(ByVal Value As String, ByVal Decimales As Integer) As String
        Try
            Return RoundD(New DataTable().Compute(Value.Replace(",", "."), Nothing).ToString, Decimales).ToString
        Catch ex As Exception
            Dim HVAR As New H_varios
            Return HVAR.Evaluate(Value, Decimales, , True)
        End Try
    End Function
End Class
