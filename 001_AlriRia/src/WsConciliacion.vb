Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports NSFileControl4

''' <summary>
''' Holds the state of one bank reconciliation. It keeps the account and date range of the request,
''' the accounting entries and bank movements loaded into parallel 1-based arrays, and running
''' totals. Coincidentes, Saldo_Contabilidad and the report builders read these after Concilia or
''' ConciliaExcel has filled them. All of this lives in instance fields, so a second reconciliation
''' on the same object overwrites the arrays and totals of the first.
''' </summary>
Public Class WsConciliacion
    ''' <summary>
    ''' One slot of the merge buffer that Unir_Q43 fills. Linea1 and Fecha1 hold a line and its
    ''' movement date from the first file. Linea2 and Fecha2 hold the line at the same position in
    ''' the second file. Linea3 and Fecha3 hold the type 22 movement chosen for output and its sort
    ''' date. Linea33 holds the type 23 line written right after it, and Pasa tells whether the
    ''' second file's line is still kept.
    ''' </summary>
    Structure Arreglo_Q43
        Dim Linea1, Linea2, Linea3, Linea33 As String
        Dim Fecha1, Fecha2, Fecha3 As Date
        Dim Arr1, Arr2 As Integer
        Dim Pasa As Boolean
    End Structure
    Public ConfigDir As String
    Public DatosDir As String
    Public User As String
    ''' <summary>
    ''' Folder of uploaded bank files, both Q43 text and .xlsx. Most methods join it to a file name
    ''' by plain concatenation, so it is expected to end with a path separator; only LeerCabeceraQ43
    ''' and LeerCabeceraExcel use Path.Combine.
    ''' </summary>
    Public Q43Dir As String
    ''' <summary>
    ''' Folder of saved column templates, used by GrabaPlantilla, LeePlantilla, BorrarPlantilla and
    ''' SubirPlantillasQ43. It is also joined by concatenation, so it needs a trailing separator.
    ''' </summary>
    Public Q43Exceldir As String
    ''' <summary>
    ''' Staging folder that SubirPlantillasQ43 polls. SubirQ43, Concilia and ConciliaExcel take
    ''' their own parameter with the same name, which hides this field inside those methods.
    ''' </summary>
    Public UpLoadDir As String
    ''' <summary>
    ''' Range strings exactly as the request sent them. Saldo_Contabilidad compares them as text
    ''' with GetFInicio and GetFFin, and puts them into filter expressions, so their written form
    ''' decides which balance path is taken.
    ''' </summary>
    Private Dfecha As String
    Private Hfecha As String
    ''' <summary>
    ''' Short-date text of the movement being read. It is rebuilt for every movement row and copied
    ''' into Fecha_Operacion_Q43 for rows inside the range.
    ''' </summary>
    Private Fecha_Operacion_Bancos As String
    Private Descripcion_Bancos As String
    Private _Bancos As String
    ''' <summary>
    ''' Opening balance from the type 11 header. Concilia makes it negative when the sign character
    ''' is "1". ConciliaExcel does not assign it, so there it keeps its current value, which is zero
    ''' on a new instance.
    ''' </summary>
    Private Saldo_Inicial_Bancos As Double
    ''' <summary>
    ''' Opening balance minus every charge plus every credit dated up to Hfecha. Report mode 2 adds
    ''' the unmatched accounting net to it in place, so after that report the field no longer holds
    ''' the pure bank figure.
    ''' </summary>
    Private Saldo_Final_Bancos As Double
    ''' <summary>
    ''' Reset to zero before each load, then increased by each in-range charge and credit
    ''' respectively while movements are stored.
    ''' </summary>
    Private Total_Debe_Bancos As Double
    Private Total_Haber_Bancos As Double
    ''' <summary>
    ''' Scratch values for the movement being stored, copied into the Q43 arrays for each row inside
    ''' the range.
    ''' </summary>
    Private Importe As Double
    Private Importe_Haber_Bancos As Double
    Private Importe_Debe_Bancos As Double
    Private Fecha_Inicial_Bancos As String
    Private Fecha_Final_Bancos As String
    Private Itm As String
    ''' <summary>
    ''' Counts of stored bank movements and loaded accounting entries. Every array below is used at
    ''' indices 1 to its count; index 0 stays unused.
    ''' </summary>
    Private Contador_Q43 As Integer
    Private Contador_Contab As Integer
    ''' <summary>
    ''' Parallel arrays with one slot per in-range bank movement, grown with ReDim Preserve as each
    ''' one arrives. A charge is stored as a negative number in Importe_Debe_Q43 and a credit as a
    ''' positive one in Importe_Haber_Q43, with the other of the pair left at zero.
    ''' </summary>
    Private Fecha_Operacion_Q43() As String
    Private Descripcion_Q43() As String
    Private Importe_Debe_Q43() As Double
    Private Importe_Haber_Q43() As Double
    ''' <summary>
    ''' Accounting amounts split by sign: a negative entry goes to the Haber array still negative,
    ''' any other to the Debe array. Matching pairs a bank charge with a Haber entry and a bank
    ''' credit with a Debe entry, so both sides of a pair carry the same sign, for example -50
    ''' against -50.
    ''' </summary>
    Private Importe_Debe_Contabilidad() As Double
    Private Importe_Haber_Contabilidad() As Double
    ''' <summary>
    ''' Match_Q43 marks a bank movement that was paired with an accounting entry in report modes 1
    ''' and 2. Procesado_Q43 lets report mode 3 count each amount group only once.
    ''' </summary>
    Private Match_Q43() As Boolean
    Private Procesado_Q43() As Boolean
    Private Empresa As String
    Private Cuenta As String
    ''' <summary>
    ''' Charges and credits dated before Dfecha, kept as positive charge totals. They roll the
    ''' header balance forward to the start of the range: the opening shown is Saldo_Inicial_Bancos
    ''' - Tot_Db_Bancos + Tot_Hb_Bancos.
    ''' </summary>
    Private Tot_Db_Bancos As Double
    Private Tot_Hb_Bancos As Double
    Private M As Menu
    ''' <summary>
    ''' Full data file paths that Setup builds. LeerCuentasBancos opens Planc1; the other tables are
    ''' opened through MainMenu.SharedSubs.OpenTable.
    ''' </summary>
    Private Liqui As String = ""
    Private Extra1 As String = ""
    Private Planc1 As String = ""
    Private Cartera As String = ""
    Private Opcion() As String '0=Fichero 1=Fecha 2=Ibancta
    ''' <summary>
    ''' Merge buffer shared by successive calls to Unir_Q43. That method grows it, sorts it, and
    ''' empties it again before returning.
    ''' </summary>
    Public Arreglo() As Arreglo_Q43
    ''' <summary>
    ''' Constructor for menu-driven use. It keeps the menu and calls Setup with an empty config
    ''' folder, so ConfigDir is "" and Opcion becomes a single empty element after the split.
    ''' </summary>
    Sub New(M1 As Menu, DatosDir1 As String, Empresa1 As String, Q43dir1 As String, Q43Exceldir1 As String, UpLoadDir1 As String)
        M = M1
        Call Setup("", DatosDir1, "", Empresa1, Q43dir1, Q43Exceldir1, UpLoadDir1)
    End Sub
    ''' <summary>
    ''' Constructor for service calls. Opcion1 is split on "|" into the element list that the Opcion
    ''' field comment describes.
    ''' </summary>
    Sub New(Configdir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, Q43dir1 As String, Q43Exceldir1 As String, UpLoadDir1 As String)
        Call Setup(Configdir1, DatosDir1, Opcion1, Empresa1, Q43dir1, Q43Exceldir1, UpLoadDir1)
    End Sub

    ''' <summary>
    ''' Stores the folders and builds the table paths. It places the value GetComun returns for this
    ''' company and data folder between each fixed prefix and ".NSD". Every method that opens a
    ''' table or a file relies on these values, so this must run first, which both constructors do.
    ''' </summary>
    Private Sub Setup(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, Q43dir1 As String, Q43Exceldir1 As String, UpLoadDir1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|"c) '0=Fichero 1=Fecha 2=Ibancta
        Empresa = Empresa1
        Dim Cm = GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir & "EXTRA" & Cm & ".NSD"
        Liqui = DatosDir & "LIQUI" & Cm & ".NSD"
        Cartera = DatosDir & "EFECT" & Cm & ".NSD"
        Planc1 = DatosDir & "PLANC" & Cm & ".NSD"
        Q43Dir = Q43dir1
        Q43Exceldir = Q43Exceldir1
        UpLoadDir = UpLoadDir1
    End Sub
    ''' <summary>
    ''' Dispatches a command text of the form "NAME|argument". The name is upper-cased, so case does
    ''' not matter, and only the text between the first and second "|" reaches the handler; handlers
    ''' therefore split their argument on "~" or tabs. For example, "concilia|x~f.q43~c~d~h~1" calls
    ''' Concilia with "x~f.q43~c~d~h~1" and an empty upload folder. An unknown name returns "", and
    ''' every command except LEERCTASBANCOS needs the "|" part because PARS(1) must exist.
    ''' </summary>
    Public Function EjecutaFunction(lafunction As String) As String
        Dim PARS() As String = lafunction.Split("|"c)
        Select Case PARS(0).ToUpper
            Case "CONCILIA"
                Return Concilia(PARS(1).ToString, "")
            Case "CONCILIAEXCEL"
                Return ConciliaExcel(PARS(1).ToString, "")
            Case "IMPORTARTODO"
                Return ImportarDatos(PARS(1).ToString)
            Case "LEERCTASBANCOS"
                Return LeerCuentasBancos()
            Case "LEERCABECERAQ43"
                Return LeerCabeceraQ43(PARS(1).ToString)
            Case "LEERCABECERAEXCEL"
                Return LeerCabeceraExcel(PARS(1).ToString)
            Case "LEEREXCEL"
                Return LeeExcel(PARS(1).ToString)
            Case "LEERPLANTILLA"
                Return LeePlantilla(PARS(1).ToString)
            Case "GRABAPLANTILLA"
                Return GrabaPlantilla(PARS(1).ToString)
            Case "SUBIRPLANTILLA"
                Return SubirPlantillasQ43(PARS(1).ToString)
            Case "BORRARPLANTILLA"
                Return BorrarPlantilla(PARS(1).ToString)
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Reads only the first line of a Q43 file in Q43Dir. It returns
    ''' "holder&lt;TAB&gt;account&lt;TAB&gt;from&lt;TAB&gt;to", or a text starting with "ERROR:".
    ''' The argument must be a bare file name: anything with a directory part makes GetFileName
    ''' differ from the input and is refused, so only files directly in Q43Dir are read.
    ''' </summary>
    Public Function LeerCabeceraQ43(NombreArchivo As String) As String
        Try
            Dim Nombre As String = Path.GetFileName(NombreArchivo)
            If String.IsNullOrWhiteSpace(Nombre) OrElse Not String.Equals(Nombre, NombreArchivo, StringComparison.Ordinal) Then
                Return "ERROR:Nombre de archivo Q43 no válido"
            End If

            Dim Rutaq43 As String = Path.Combine(Q43Dir, Nombre)
            If Not File.Exists(Rutaq43) Then
                Return "ERROR:No se encuentra el archivo Q43 seleccionado"
            End If

            Dim PrimeraLinea As String
            ' The third argument lets the reader detect a byte order mark; without one,
            ' Encoding.Default decodes the line.
            Using Reader As StreamReader = New StreamReader(Rutaq43, System.Text.Encoding.Default, True)
                PrimeraLinea = Reader.ReadLine
            End Using
            ' The header must start with record type "11" and be at least 77 characters long. The
            ' holder name read below spans characters 52 through 77, counting from 1 as Mid does.
            If String.IsNullOrEmpty(PrimeraLinea) OrElse PrimeraLinea.Length < 77 OrElse Not PrimeraLinea.StartsWith("11", StringComparison.Ordinal) Then
                Return "ERROR:El archivo seleccionado no contiene una cabecera Q43 válida"
            End If

            ' Fields by 1-based position: account in 3-20, start date in 21-26, end date in 27-32,
            ' holder in 52-77. Only the digits of the account are kept, so spaces or letters in
            ' that field disappear from the result.
            Dim Titular As String = SanitizaTitularQ43(Mid(PrimeraLinea, 52, 26))
            Dim CC As String = SanitizaCuentaQ43(Mid(PrimeraLinea, 3, 18))
            Dim FechaDesde As String = ""
            Dim FechaHasta As String = ""
            ' Both dates must parse. If either fails, the whole header is refused rather than
            ' returning a partial result.
            If Not FormateaFechaQ43(Mid(PrimeraLinea, 21, 6), FechaDesde) OrElse Not FormateaFechaQ43(Mid(PrimeraLinea, 27, 6), FechaHasta) Then
                Return "ERROR:La cabecera Q43 contiene fechas no válidas"
            End If
            Return Titular & vbTab & CC & vbTab & FechaDesde & vbTab & FechaHasta
        Catch ex As Exception
            Return "ERROR:No se pudo leer la cabecera Q43: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a display-ready holder name. Each "&amp;" first becomes " Y ", then only letters,
    ''' digits, space, hyphen, period, comma and parentheses survive, and the result is trimmed. For
    ''' example, "A&amp;B/S.L." becomes "A Y BS.L.". The spreadsheet header reader uses the same
    ''' rule.
    ''' </summary>
    Private Function SanitizaTitularQ43(Valor As String) As String
        Dim Resultado As New StringBuilder
        For Each Caracter As Char In Valor.Replace("&", " Y ")
            If Char.IsLetterOrDigit(Caracter) OrElse Caracter = " "c OrElse Caracter = "-"c OrElse Caracter = "."c _
            OrElse Caracter = ","c OrElse Caracter = "("c OrElse Caracter = ")"c Then
                Resultado.Append(Caracter)
            End If
        Next
        Return Resultado.ToString.Trim
    End Function
    ''' <summary>
    ''' Keeps only characters that Char.IsDigit accepts. That test also accepts decimal digits from
    ''' other Unicode scripts, not just 0-9.
    ''' </summary>
    Private Function SanitizaCuentaQ43(Valor As String) As String
        Dim Resultado As New StringBuilder
        For Each Caracter As Char In Valor
            If Char.IsDigit(Caracter) Then
                Resultado.Append(Caracter)
            End If
        Next
        Return Resultado.ToString
    End Function
    ''' <summary>
    ''' Parses a six-character yyMMdd field with the invariant culture and writes it back as
    ''' dd/MM/yy. On short, non-numeric or impossible input it returns False and leaves
    ''' FechaFormateada unchanged. Two-digit years fall into a century according to the invariant
    ''' calendar's two-digit-year window.
    ''' </summary>
    Private Function FormateaFechaQ43(Valor As String, ByRef FechaFormateada As String) As Boolean
        Dim Fecha As Date
        If Not Date.TryParseExact(Valor, "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Fecha) Then
            Return False
        End If
        FechaFormateada = Fecha.ToString("dd/MM/yy", CultureInfo.InvariantCulture)
        Return True
    End Function
    ''' <summary>
    ''' Finds the same four header values as LeerCabeceraQ43, but in the first sheet of an .xlsx in
    ''' Q43Dir. Spreadsheet exports have no fixed layout, so it scans for label cells instead of
    ''' reading positions. The name rules match the Q43 reader, plus a case-insensitive .xlsx
    ''' extension. Any exception yields a generic error with no message.
    ''' </summary>
    Public Function LeerCabeceraExcel(NombreArchivo As String) As String
        Try
            Dim Nombre As String = Path.GetFileName(NombreArchivo)
            If String.IsNullOrWhiteSpace(Nombre) OrElse Not String.Equals(Nombre, NombreArchivo, StringComparison.Ordinal) OrElse
               Not String.Equals(Path.GetExtension(Nombre), ".xlsx", StringComparison.OrdinalIgnoreCase) Then
                Return "ERROR:Nombre de archivo Excel no válido"
            End If

            Dim RutaExcel As String = Path.Combine(Q43Dir, Nombre)
            If Not File.Exists(RutaExcel) Then
                Return "ERROR:No se encuentra el archivo Excel seleccionado"
            End If

            ' Every call gets its own work folder under the temp path, named with a new GUID
            ' without hyphens, so two calls never share extracted files.
            Dim DirectorioWork As String = Path.Combine(Path.GetTempPath(), "SelvoRioQ43_" & Guid.NewGuid.ToString("N"))
            Dim ELibro As New ExcelReader(DirectorioWork)
            ELibro.OpenBook(RutaExcel)
            Dim Celdas(,) As String = ELibro.ReadSheetToArray(1)
            Dim Titular As String = ""
            Dim Cc As String = ""
            Dim FechaDesde As String = ""
            Dim FechaHasta As String = ""

            ' Scans from the first row up to row index 25 at most, across every column. The first
            ' value found for each item wins, because each check requires its target to still be
            ' empty.
            For Fila As Integer = Celdas.GetLowerBound(0) To Math.Min(Celdas.GetUpperBound(0), 25)
                For Columna As Integer = Celdas.GetLowerBound(1) To Celdas.GetUpperBound(1)
                    Dim ValorCelda As String = If(Celdas(Fila, Columna), "").Trim
                    If ValorCelda = "" Then Continue For
                    Dim Etiqueta As String = NormalizaEtiquetaExcel(ValorCelda)

                    ' Labels are compared after NormalizaEtiquetaExcel, so "Titular:" or "empresa"
                    ' match as TITULAR or EMPRESA. The value then comes from
                    ' ValorRelacionadoExcel, not from the label text.
                    If Titular = "" AndAlso (Etiqueta = "TITULAR" OrElse Etiqueta.StartsWith("TITULAR ") OrElse Etiqueta = "EMPRESA" OrElse Etiqueta.StartsWith("EMPRESA ")) Then
                        Titular = SanitizaTitularQ43(ValorRelacionadoExcel(Celdas, Fila, Columna, ValorCelda))
                    End If

                    ' Account labels are CUENTA, IBAN, or anything starting with NUMERO DE CUENTA.
                    ' ExtraeCuentaExcel keeps only a run of characters long enough to be an
                    ' account number.
                    If Cc = "" AndAlso (Etiqueta = "CUENTA" OrElse Etiqueta.StartsWith("CUENTA ") OrElse Etiqueta = "IBAN" OrElse Etiqueta.StartsWith("IBAN ") OrElse Etiqueta.StartsWith("NUMERO DE CUENTA")) Then
                        Cc = ExtraeCuentaExcel(Celdas, Fila, Columna, ValorCelda)
                    End If

                    ' Dates are read from this cell's own text only, never from neighbouring
                    ' cells.
                    Dim Fechas As List(Of String) = ExtraeFechasExcel(ValorCelda)
                    If FechaDesde = "" OrElse FechaHasta = "" Then
                        ' A cell labelled as a filter or period that holds two or more dates fills
                        ' both ends at once, from its first two dates. Continue For then skips the
                        ' single DESDE and HASTA checks for that cell, so its later dates cannot
                        ' overwrite them.
                        If Fechas.Count >= 2 AndAlso (Etiqueta.Contains("FILTRO") OrElse Etiqueta.Contains("PERIODO") OrElse (Etiqueta.Contains("FECHA DESDE") AndAlso Etiqueta.Contains("FECHA HASTA"))) Then
                            FechaDesde = Fechas(0)
                            FechaHasta = Fechas(1)
                            Continue For
                        End If
                    End If

                    ' Otherwise a DESDE label gives its first date and a HASTA label its last. A
                    ' single cell such as "Desde <date> hasta <date>" therefore sets both ends
                    ' from one text.
                    If FechaDesde = "" AndAlso Etiqueta.Contains("DESDE") AndAlso Fechas.Count > 0 Then
                        FechaDesde = Fechas(0)
                    End If
                    If FechaHasta = "" AndAlso Etiqueta.Contains("HASTA") AndAlso Fechas.Count > 0 Then
                        FechaHasta = Fechas(Fechas.Count - 1)
                    End If
                Next
            Next

            ' All four values are required; a sheet missing any of them is refused as a whole.
            If Titular = "" OrElse Cc = "" OrElse FechaDesde = "" OrElse FechaHasta = "" Then
                Return "ERROR:No se encontraron Titular, CC y periodo en el archivo Excel"
            End If

            Return Titular & vbTab & Cc & vbTab & FechaDesde & vbTab & FechaHasta
        Catch
            Return "ERROR:No se pudo leer la cabecera del archivo Excel"
        End Try
    End Function
    ''' <summary>
    ''' Finds the value belonging to a label cell. It takes the text after the first ":" when
    ''' something follows it; otherwise the non-blank cell below; otherwise the non-blank cell to
    ''' the right; otherwise "". For example, "Titular: X" gives "X", while "Titular:" alone falls
    ''' through to the neighbours. The upper-bound checks keep every neighbour read inside the
    ''' array.
    ''' </summary>
    Private Function ValorRelacionadoExcel(Celdas As String(,), Fila As Integer, Columna As Integer, ValorEtiqueta As String) As String
        Dim Separador As Integer = ValorEtiqueta.IndexOf(":"c)
        If Separador >= 0 AndAlso Separador < ValorEtiqueta.Length - 1 Then
            Return ValorEtiqueta.Substring(Separador + 1).Trim
        End If
        If Fila < Celdas.GetUpperBound(0) AndAlso Not String.IsNullOrWhiteSpace(Celdas(Fila + 1, Columna)) Then
            Return Celdas(Fila + 1, Columna).Trim
        End If
        If Columna < Celdas.GetUpperBound(1) AndAlso Not String.IsNullOrWhiteSpace(Celdas(Fila, Columna + 1)) Then
            Return Celdas(Fila, Columna + 1).Trim
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Tries three candidates in order: the related value, the raw cell below, and the raw cell to
    ''' the right; the first one holding an account-like run wins. Each candidate is upper-cased and
    ''' stripped of every character outside A-Z and 0-9, so twenty digits written in groups of four
    ''' become one 20-digit string. The pattern is an optional two letters plus two digits, then 18
    ''' to 30 letters or digits. It is not anchored, so the first such run anywhere in the stripped
    ''' text is returned.
    ''' </summary>
    Private Function ExtraeCuentaExcel(Celdas As String(,), Fila As Integer, Columna As Integer, ValorEtiqueta As String) As String
        Dim Candidatos As New List(Of String)
        Candidatos.Add(ValorRelacionadoExcel(Celdas, Fila, Columna, ValorEtiqueta))
        If Fila < Celdas.GetUpperBound(0) Then
            Candidatos.Add(If(Celdas(Fila + 1, Columna), ""))
        End If
        If Columna < Celdas.GetUpperBound(1) Then
            Candidatos.Add(If(Celdas(Fila, Columna + 1), ""))
        End If
        For Each Candidato As String In Candidatos
            Dim SinSeparadores As String = Regex.Replace(Candidato.ToUpperInvariant, "[^A-Z0-9]", "")
            Dim Coincidencia As Match = Regex.Match(SinSeparadores, "(?:[A-Z]{2}[0-9]{2})?[0-9A-Z]{18,30}")
            If Coincidencia.Success Then
                Return Coincidencia.Value
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Collects every day/month/year date in a text, in order of appearance, as dd/MM/yy. The
    ''' lookarounds stop the pattern from starting or ending inside a longer digit run. Each hit
    ''' must parse with one of the listed formats (slash or hyphen, two- or four-digit year); a hit
    ''' such as one with a three-digit year matches the pattern but fails every format and is
    ''' dropped.
    ''' </summary>
    Private Function ExtraeFechasExcel(Valor As String) As List(Of String)
        Dim Resultado As New List(Of String)
        Dim Formatos() As String = {"d/M/yyyy", "dd/MM/yyyy", "d/M/yy", "dd/MM/yy", "d-M-yyyy", "dd-MM-yyyy", "d-M-yy", "dd-MM-yy"}
        For Each Coincidencia As Match In Regex.Matches(Valor, "(?<![0-9])[0-9]{1,2}[/-][0-9]{1,2}[/-][0-9]{2,4}(?![0-9])")
            Dim Fecha As Date
            If Date.TryParseExact(Coincidencia.Value, Formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, Fecha) Then
                Resultado.Add(Fecha.ToString("dd/MM/yy", CultureInfo.InvariantCulture))
            End If
        Next
        Return Resultado
    End Function
    ''' <summary>
    ''' Upper-cases with the invariant culture and turns accented or diaeresis vowels into plain
    ''' ones. It then collapses every run of other characters into one space and trims. For example,
    ''' "Fecha desde:" becomes "FECHA DESDE". Characters outside A-Z and 0-9, such as Ñ, also become
    ''' spaces.
    ''' </summary>
    Private Function NormalizaEtiquetaExcel(Valor As String) As String
        Dim Resultado As String = Valor.ToUpperInvariant
        Resultado = Resultado.Replace("Á"c, "A"c).Replace("É"c, "E"c).Replace("Í"c, "I"c).Replace("Ó"c, "O"c).Replace("Ú"c, "U"c).Replace("Ü"c, "U"c)
        Return Regex.Replace(Resultado, "[^A-Z0-9]+", " ").Trim
    End Function
    ''' <summary>
    ''' Input is "name~line1~line2~..." and is written to Q43Exceldir, each line followed by CRLF,
    ''' replacing any existing file. Only the file-name part of the first field is used. A write
    ''' failure returns "ERROR" without detail; success returns "OK".
    ''' </summary>
    Public Function GrabaPlantilla(losdatos As String) As String
        Dim datos() As String = Split(losdatos, "~")
        Dim resultado As New StringBuilder
        Dim ElFIchero As String = Q43Exceldir & Path.GetFileName(datos(0))
        For i = 1 To datos.Length - 1
            resultado.Append(datos(i))
            resultado.Append(vbCrLf)
        Next
        Try
            IO.File.WriteAllText(ElFIchero, resultado.ToString)
        Catch ex As Exception
            Return "ERROR"
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Returns the whole text of a saved template, or "" when the file is missing, so a missing
    ''' template and an empty one look the same to the caller.
    ''' </summary>
    Function LeePlantilla(losdatos As String) As String
        Dim ElFichero = Q43Exceldir & Path.GetFileName(losdatos)
        If File.Exists(ElFichero) Then
            Return IO.File.ReadAllText(ElFichero)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reads the first sheet of a workbook in Q43Dir as text through ExcelReader.ReadSheet.
    ''' ConciliaExcel splits that text on CRLF into rows and on tabs into cells. When more "~"
    ''' fields follow the name, the letters in fields 1 and 3 are turned into zero-based column
    ''' indices (A to 0, C to 2) and passed, with the integer of field 6, to RevisaExcel, whose
    ''' result replaces the text.
    ''' </summary>
    Function LeeExcel(losdatos As String) As String
        Dim datos() As String = Split(losdatos, "~")
        Dim NombreLibro As String = Path.GetFileName(datos(0))
        Dim ELibro As New ExcelReader(Q43Dir & NombreLibro)
        ELibro.OpenBook(Q43Dir & NombreLibro)
        Dim objSheet(,) As String = ELibro.ReadSheetToArray(1)
        Dim resultado As String = ELibro.ReadSheet
        If datos.Length - 1 > 0 Then
            resultado = RevisaExcel(resultado, Asc(datos(1)) - Asc("A"), Asc(datos(3)) - Asc("A"), CInt(datos(6)))
        End If
        Return resultado
    End Function
    Public Function RevisaExcel(Losdatos As String, fecha1 As Integer, Fecha2 As Integer, Lalinea As Integer) As String
        Stop
        Dim L As New StringBuilder
        Dim Lineas() As String = Split(Losdatos, vbCrLf)
        Return ""
    End Function

    ''' <summary>
    ''' Deletes a template by its bare name. Any error, a missing file included, comes back as
    ''' "ERROR:" followed by the exception message.
    ''' </summary>
    Public Function BorrarPlantilla(NombrePlantilla As String) As String
        Try
            Dim Nombre As String = Path.GetFileName(NombrePlantilla)
            Kill(Q43Exceldir & Nombre)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Deletes a bank file in Q43Dir, using the bare file name taken from the value at index 1 of
    ''' the given menu.
    ''' </summary>
    Public Function EliminarQ43(m As Menu) As String
        Try
            Dim Nombre As String = Path.GetFileName(m.GetValue(1))
            Kill(Q43Dir & Nombre)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Waits for the uploaded file, checking every 100 ms, and gives up after the 101st
    ''' unsuccessful wait, about ten seconds. It then copies the file into Q43Dir, overwriting any
    ''' earlier one, and deletes the upload. If that delete fails, the copy stays in Q43Dir but an
    ''' error is still returned.
    ''' </summary>
    Public Function SubirQ43(m As Menu, UpLoadDir As String) As String
        Dim Nombre As String = Path.GetFileName(m.GetValue(1))
        Dim Contador As Integer = 0
        Do Until File.Exists(UpLoadDir & Nombre)
            Threading.Thread.Sleep(100)
            Contador += 1
            If Contador > 100 Then
                Return "ERROR:No se encuentra el archivo " & UpLoadDir & Nombre
            End If
        Loop
        Try
            File.Copy(UpLoadDir & Nombre, Q43Dir & Nombre, True)
            Kill(UpLoadDir & Nombre)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Same waiting and moving as SubirQ43, but from the UpLoadDir field into Q43Exceldir, for
    ''' templates.
    ''' </summary>
    Public Function SubirPlantillasQ43(NombrePlantilla As String) As String
        Dim Nombre As String = Path.GetFileName(NombrePlantilla)
        Dim Contador As Integer = 0
        Do Until File.Exists(UpLoadDir & Nombre)
            Threading.Thread.Sleep(100)
            Contador += 1
            If Contador > 100 Then
                Return "ERROR:No se encuentra el archivo " & UpLoadDir & Nombre
            End If
        Loop
        Try
            File.Copy(UpLoadDir & Nombre, Q43Exceldir & Nombre, True)
            Kill(UpLoadDir & Nombre)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Returns the level-0 PLANC accounts for each prefix listed in the CtasBancos setting. Each
    ''' account is preceded by a comma, so the result starts with "," unless it is empty, e.g.
    ''' ",5720001,5730001". Blank list entries are skipped, any exception in the loop returns
    ''' "ERROR:" plus its message, and the table is closed in Finally on both paths.
    ''' </summary>
    Public Function LeerCuentasBancos() As String
        Dim CtasBcos() As String = Split(GetTotal("CtasBancos", DatosDir, Empresa), ",")
        Dim Resultado As New StringBuilder
        Dim NewExtra As New NSFile("", "", False)
        NewExtra.OpenFile(Planc1, Assembly.GetExecutingAssembly)
        Call NewExtra.MoveFirst()
        Try
            For I = 0 To CtasBcos.Length - 1
                If Trim(CtasBcos(I)) <> "" Then
                    With NewExtra
                        ' The filter is replaced for each prefix, built from the prefix followed
                        ' by "*" and limited to level 0, and the cursor is moved back to the first
                        ' matching record.
                        .Filter("CUENTA =" & CtasBcos(I) & "* and nivel =0")
                        Call .MoveFirst()
                        Do Until .Eof
                            Resultado.Append("," & .KField(1))
                            Call .MoveNext(True)
                        Loop
                    End With
                End If
            Next
            Return Resultado.ToString
        Catch ex2 As Exception
            Return "ERROR:" & ex2.Message
        Finally
            NewExtra.CloseDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Turns pasted bank rows into pairs of accounting lines and hands them to GrabaContaSec in one
    ''' batch. The first line carries "~" options: field 1 is the first column of every first row,
    ''' field 10 of every second row, and field 6 is the last column of both. Input lines are split
    ''' on CR, and each one is tab-separated as date, concept and two amount columns.
    ''' </summary>
    Public Function ImportarDatos(LOSDATOS As String) As String
        Dim Lineas() As String = Split(LOSDATOS, vbCr)
        Dim i As Integer
        Dim lineaimp() As String
        Dim resultado As New StringBuilder
        Dim Fecha, Concepto, Opc As String, Importe As Double
        Dim ImpxD As String = ""
        Dim fechas() As String = Split(Lineas(0), "~")
        Try
            Dim Fec As String = fechas(1)
            Dim HastaFecha As String = fechas(10)
            ImpxD = fechas(6)
            For i = 1 To Lineas.Length - 1
                lineaimp = Split(Lineas(i), vbTab)
                ' Rows whose first cell is not a date, such as headings or totals, are skipped.
                If IsDate(lineaimp(0)) = True Then
                    Fecha = lineaimp(0)
                    ' The concept is cut to 35 characters. When written, every "/" is removed and
                    ' the text is quoted, so commas inside it do not split the field.
                    Concepto = Left(lineaimp(1).Trim, 35)
                    ' A nonzero third column gives Opc 2 with that amount; otherwise Opc 1 with
                    ' the fourth column. CDbl throws on empty text, so both amount columns must
                    ' hold numbers. For example, 0 and 100 give Opc 1 and 100.
                    If CDbl(lineaimp(2)) <> 0 Then
                        Opc = "2"
                        Importe = CDbl(lineaimp(2))
                    Else
                        Opc = "1"
                        Importe = CDbl(lineaimp(3))
                    End If
                    ' Row layout: first field, date, empty, quoted concept, Opc, amount, empty,
                    ' ImpxD. Str writes the amount with a period as decimal mark and a leading
                    ' space when it is not negative, e.g. " 100".
                    resultado.Append(Fec) : resultado.Append(",") : resultado.Append(Fecha) : resultado.Append(",") : resultado.Append("") : resultado.Append(",") : resultado.Append("""" & Replace(Concepto.Trim, "/", "", 1, -1, CompareMethod.Binary) & """") : resultado.Append(",") : resultado.Append(Opc) : resultado.Append(",")
                    If Opc = "1" Then
                        resultado.Append(Str(Importe))
                        ' After the first row, Opc is flipped and the amount negated, so the
                        ' second row balances the first. In the example, "1, 100" for the first
                        ' account is followed by "2,-100" for the counter account.
                        Opc = "2" : Importe = Importe * (-1)
                    Else
                        resultado.Append(Str(Importe))
                        Opc = "1"
                        Importe = Importe * (-1)
                    End If
                    resultado.Append(",") : resultado.Append("") : resultado.Append(",") : resultado.Append(ImpxD) : resultado.Append(vbCrLf)
                    resultado.Append(HastaFecha) : resultado.Append(",") : resultado.Append(Fecha) : resultado.Append(",") : resultado.Append("") : resultado.Append(",") : resultado.Append("""" & Replace(Concepto.Trim, "/", "", 1, -1, CompareMethod.Binary) & """") : resultado.Append(",") : resultado.Append(Opc) : resultado.Append(",")
                    If Opc = "1" Then
                        resultado.Append(Str(Importe))
                    Else
                        resultado.Append(Str(Importe))
                    End If
                    resultado.Append(",") : resultado.Append("") : resultado.Append(",") : resultado.Append(ImpxD) : resultado.Append(vbCrLf)
                End If
            Next
            ' Any conversion failure in a row stops before anything is handed over and is reported
            ' as "ERROR: " with its message. Otherwise the return of GrabaContaSec is returned
            ' unchanged.
            Dim WSC = New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
            Return WSC.GrabaContaSec(resultado.ToString, True, False, "", "")
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reconciles one ledger account against the movements of a Q43 file over a date range and
    ''' returns report text: cells separated by tabs, rows by CR. Mode 4 is instead rendered through
    ''' NSMenus.Present. LOSDATOS fields split on "~": 1 file name, 2 account, 3 from date, 4 to
    ''' date, 5 report mode 1 to 4; field 0 is not read. The steps are: validate, load accounting
    ''' entries, check the file's first line, load the movements, then build the chosen report.
    ''' </summary>
    Public Function Concilia(LOSDATOS As String, UpLoadDir As String) As String
        Dim Dato_Linea As Boolean
        Dim Opcion = Split(LOSDATOS, "~")
        Dim objReader As StreamReader
        Dim archivo As FileStream
        Dim Datos1 As New StringBuilder
        Dim Qfich As String = Path.GetFileName(Opcion(1))
        Dim Fich1 As String = ""
        Dim CC As String = Opcion(2)
        Dim Bal1 As Double = 0
        Dim Bal5 As Double = 0
        Dim Bal3 As Double = 0
        Dim C1 As String
        Dim OpcTitulo As Integer
        Dim Cta As String
        Dim Imp2qcpnbcos As String
        Dim ptquplo1 As String
        Dim ptquplo2 As String

        ' An empty name is refused before any date is parsed.
        If Qfich.Trim = "" Then
            Return "ERROR Debe elegir un archivo q43<br>Vea la opción de menu:Módulos/Conciliación/Subir archivo Q43"
        End If

        Dim OpcImp As String = "0"
        'Arranco el Módulo de Conciliación...
        'Nota: Recibir los parámetros de búsqueda --> FECHAS, CUENTA, BCOSBCOSP 1,2 y 3
        Cuenta = CC
        Dfecha = Opcion(3)
        Hfecha = Opcion(4)

        ' Dates are parsed by CDate under the current culture. A reversed range deletes the
        ' uploaded copy, if present, and returns an error. Dates that cannot be parsed throw out
        ' of the method, since no Try surrounds this part.
        If CDate(Dfecha) > CDate(Hfecha) Then
            If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
            Return "ERROR Por favor seleccione correctamnete las Fechas"
        End If

        OpcTitulo = CInt(Opcion(5)) 'Determinación del título del Informe en Pantalla
        Cta = CC 'cuenta contable
        Dim i As Integer = 0
        Dim Impbanco As Double = 0
        Dim Impcuenta As Double = 0
        Dim Bal2 As Double = 0
        Dim Bal4 As Double = 0

        'INICIO PROCESO EN PANTALLA----------------------------------------------O
        C1 = "Desde " & Dfecha & " a " & Hfecha & " al " 'Texto para Ventana Destino

        Fich1 = Q43Dir & Qfich '- Fich1: Fichero extracto bancario en formato ASCII para recibir datos -
        ' A missing bank file is reported before any table is opened.
        If File.Exists(Fich1) = False Then
            Return $"ERROR:El archvivo Q43: {Fich1} No existe"
        End If

        'Introduzco valores en el 1º Array: Solo con los datos contables
        Dim NewExtra As New NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(NewExtra, Empresa, "EXTRA", DatosDir)
        ' Selects the account's entries dated from Dfecha to Hfecha inclusive, leaving out diaries
        ' A, B and C. The entries arrive in table order, and that order decides which entry an
        ' equal bank amount pairs with first.
        Call NewExtra.Filter("Cuenta = " & Cta & " and Fecha => " & Dfecha & " And Fecha <= " & Hfecha & " And Diario <> A and Diario <> B and Diario <> C")

        ' The text arrays get RecordCount+1 slots, so the 1-based loop below fits.
        Contador_Contab = NewExtra.RecordCount
        Dim Procesado_Contab(Contador_Contab) As Boolean
        Dim Concepto_Contabilidad(Contador_Contab) As String
        Dim Documento_Contabilidad(Contador_Contab) As String
        Dim Factura_Contabilidad(Contador_Contab) As String

        i = 1
        Call NewExtra.MoveFirst()
        ' Mode 4 lists only bank movements, so it may run with no accounting entries; every other
        ' mode stops here after closing the table.
        If NewExtra.RecordCount = 0 And OpcTitulo <> 4 Then 'Hay registros en ARCHIVO CONTABILIDAD en esta fecha y cuenta??

            If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)

            Call NewExtra.CloseDB()

            Return "ERROR Cuenta Contable Sin Movimientos..."
        End If
        Do Until NewExtra.Eof
            ' The amount arrays are instance fields grown one slot at a time. Slots beyond this
            ' call's count may still hold values from an earlier call, but every loop stops at
            ' Contador_Contab.
            ReDim Preserve Importe_Debe_Contabilidad(i)
            ReDim Preserve Importe_Haber_Contabilidad(i)
            ' KField(6) is the signed amount. For example, -50 gives Haber -50 and Debe 0, while
            ' 80 gives Debe 80 and Haber 0.
            If CDbl(NewExtra.KField(6)) < 0 Then
                Importe_Haber_Contabilidad(i) = CDbl(NewExtra.KField(6))
                Importe_Debe_Contabilidad(i) = 0
            Else
                Importe_Haber_Contabilidad(i) = 0
                Importe_Debe_Contabilidad(i) = CDbl(NewExtra.KField(6))
            End If
            Concepto_Contabilidad(i) = NewExtra.KField(1) '.Concepto
            Documento_Contabilidad(i) = NewExtra.KField(4) '.Documento
            Factura_Contabilidad(i) = NewExtra.KField(3) '.Factura
            i += 1
            Call NewExtra.MoveNext(True)
        Loop

        Call NewExtra.CloseDB()

        'Recorren el Fichero Q43 para hallar la estructura y otros datos
        Dim Ctapc As String = Mid(Cta, 1, 3) & Mid(Cta, 9, 2) & GetComun(Empresa, DatosDir) & ".Q43"
        archivo = New FileStream(Fich1, FileMode.Open, FileAccess.Read)
        objReader = New StreamReader(archivo)
        Dim linea2 As String = objReader.ReadLine
        ' The file is opened briefly just to validate its type. The account digits in characters
        ' 3-20 of the first line are kept for the report headers.
        Dim Ccc_bco As String = Mid(linea2, 3, 18)
        Dim Dato2 As String = Left(linea2, 2)
        Dim Dato3 As String = Left(objReader.ReadLine, 2)
        archivo.Close() : objReader.Close()

        ' Only the first line decides the format: it must be a type 11 header or a type 22
        ' movement, otherwise nothing is loaded.
        If Dato2 <> "11" And Dato2 <> "22" Then
            If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
            Return "ERROR Formato de Archivo Q43 Incorrecto"
        End If

        If OpcImp = "1" Then
            If File.Exists(UpLoadDir & Ctapc) Then
                'Dos ficheros en la misma fecha
                ptquplo1 = UpLoadDir & Qfich
                ptquplo2 = UpLoadDir & Ctapc
                If File.Exists(ptquplo2) = False Then
                    Call File.Copy(ptquplo1, ptquplo2)
                    Qfich = Ctapc
                    If File.Exists(UpLoadDir & Qfich) Then Call Kill(UpLoadDir & Qfich)
                Else
                    archivo = New FileStream(UpLoadDir & Ctapc, FileMode.Open) : objReader = New StreamReader(archivo)
                    Imp2qcpnbcos = Mid(objReader.ReadLine, 3, 18) : archivo.Close() : objReader.Close()

                    If Ccc_bco <> Imp2qcpnbcos Then
                        If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
                        Return "ERROR Archivo Incorrecto. " & vbCr & "Cuenta Bancaria: " & Ccc_bco & "." & vbCr & "Contra Cuenta Bancaria: " & Imp2qcpnbcos
                    End If
                    Unir_Q43(UpLoadDir & Ctapc, UpLoadDir & Qfich)
                    Call Kill(UpLoadDir & Qfich)

                    Qfich = Ctapc
                End If
            Else
                File.Copy(UpLoadDir & Qfich, UpLoadDir & Ctapc)
                'ponemos Q 43 generico
                Kill(UpLoadDir & Qfich)
                Qfich = Ctapc

            End If
        End If
        ' Totals and counters are reset here, so a repeated call on the same object starts from
        ' zero.
        Total_Debe_Bancos = 0
        Total_Haber_Bancos = 0

        'START READ TEXT FILE
        i = 1
        Dim j As Integer = 1
        Dim dato As Boolean = False
        Contador_Q43 = 0

        Dim Tot1 As Double = 0
        Dim Tot2 As Double = 0

        Tot_Db_Bancos = 0 : Tot_Hb_Bancos = 0

        'Cargamos el 2º Array con datos del fichero: Q43 Bancario
        archivo = New FileStream(Fich1, FileMode.Open)
        objReader = New StreamReader(archivo)
        Try
        ' Single pass over the file. i counts lines, so only the very first line can set the
        ' header values. Finally closes the file even when CDate or CDbl throws on a malformed
        ' line.
        Itm = objReader.ReadLine
        While Itm <> Nothing
            'Cabecera Cuenta de Banco
            If i = 1 Then
                If Left(Itm, 2) = "11" Then
                    ' The balance is built from characters 34-45 (whole part) and 46-47 (cents),
                    ' joined with a comma and read by CDbl. For example, "000000012345" and "67"
                    ' give 12345.67 under a culture whose decimal mark is the comma. Format rounds
                    ' to two decimals as text, which is converted back to Double on assignment.
                    Saldo_Inicial_Bancos = Format(CDbl(Mid(Itm, 34, 12) & "," & Mid(Itm, 46, 2)), "##,##0.00")
                    If Mid(Itm, 33, 1) = "1" Then Saldo_Inicial_Bancos = -Saldo_Inicial_Bancos
                    ' Header dates are rebuilt from the yyMMdd fields into
                    ' day/month/two-digit-year text.
                    Fecha_Inicial_Bancos = Mid(Itm, 25, 2) & "/" & Mid(Itm, 23, 2) & "/" & Mid(Itm, 21, 2) 'Fecha Inicio
                    Fecha_Final_Bancos = Mid(Itm, 31, 2) & "/" & Mid(Itm, 29, 2) & "/" & Mid(Itm, 27, 2) 'Fecha Fin
                End If
            End If

            'Movimientos Cuenta de Banco
            If Left(Itm, 2) = "22" Then
                ' Characters 11-16 hold the operation date as yyMMdd and are reordered to
                ' day/month/year. Format "d" then rewrites it as the current culture's short date,
                ' so it compares consistently with CDate(Dfecha).
                Fecha_Operacion_Bancos = Format(CDate(Mid(Itm, 15, 2) & "/" & Mid(Itm, 13, 2) & "/" & Mid(Itm, 11, 2)), "d")

                ' Movements before the range only feed the roll-forward totals. A "1" in character
                ' 28 marks a charge; anything else is counted as a credit.
                If CDate(Fecha_Operacion_Bancos) < CDate(Dfecha) Then
                    If Mid(Itm, 28, 1) = "1" Then 'Tipo de Importe Pagado
                        Tot_Db_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                    Else 'Tipo de Importe Abonado
                        Tot_Hb_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                    End If
                End If

                ' Every movement up to Hfecha counts, including those before Dfecha. For example,
                ' an opening of 1000, a charge of 200 before the range, a credit of 50 inside it
                ' and a charge of 30 after Hfecha give a shown opening of 800 and a final of 850.
                If CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                    If Mid(Itm, 28, 1) = "1" Then 'Tipo de Importe Pagado
                        Tot1 += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                    Else 'Tipo de Importe Abonado
                        Tot2 += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                    End If
                    Saldo_Final_Bancos = Saldo_Inicial_Bancos - Tot1 + Tot2
                End If

                ' Only movements inside the range are stored for matching and listing.
                If CDate(Fecha_Operacion_Bancos) >= CDate(Dfecha) And CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                    Dato_Linea = True
                    Contador_Q43 += 1
                    ReDim Preserve Importe_Debe_Q43(Contador_Q43)
                    ReDim Preserve Importe_Haber_Q43(Contador_Q43)
                    ReDim Preserve Fecha_Operacion_Q43(Contador_Q43)
                    ReDim Preserve Descripcion_Q43(Contador_Q43)
                    ReDim Preserve Match_Q43(Contador_Q43)
                    ReDim Preserve Procesado_Q43(Contador_Q43)

                    If Mid(Itm, 28, 1) = "1" Then 'Tipo de Importe Pagado
                        ' A charge is stored negative: "-" is placed before the formatted amount
                        ' and the text is converted on assignment, so 12,50 becomes -12.5. Credits
                        ' stay positive.
                        Importe_Debe_Bancos = "-" & Format(CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)), "##,##0.00") 'Importe Bancos
                        Importe_Haber_Bancos = 0
                        Total_Debe_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                    Else 'Tipo de Importe Abonado
                        Importe_Haber_Bancos = Format(CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)), "##,##0.00") 'Importe Bancos
                        Total_Haber_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)) 'Importe Bancos
                        Importe_Debe_Bancos = 0
                    End If

                    Fecha_Operacion_Q43(Contador_Q43) = Fecha_Operacion_Bancos
                    Importe_Debe_Q43(Contador_Q43) = Importe_Debe_Bancos
                    Importe_Haber_Q43(Contador_Q43) = Importe_Haber_Bancos
                    Procesado_Q43(Contador_Q43) = False

                    'Concepto 1ª Parte
                    Descripcion_Q43(Contador_Q43) = CleanUp(Trim(Mid(Itm, 53, 12)) & " " & Trim(Mid(Itm, 65, 16)))
                Else
                    ' With the flag cleared, the type 23 lines that follow belong to an
                    ' out-of-range movement and are ignored.
                    Dato_Linea = False
                End If
            End If

            'Concepto 2ª Parte (Movimientos)
            If Left(Itm, 2) = "23" And Dato_Linea = True Then
                Descripcion_Q43(Contador_Q43) = Descripcion_Q43(Contador_Q43) & CleanUp(Trim(Mid(Itm, 5, 38)) & " " & Trim(Mid(Itm, 43, 38)))
            End If

            Itm = objReader.ReadLine
            i += 1
        End While
        Finally
        archivo.Close() : objReader.Close()
        End Try

        ' After loading, the staging copy is removed; the copy in Q43Dir is kept for later runs.
        If OpcImp = "0" And File.Exists(UpLoadDir & Qfich) Then
            Kill(UpLoadDir & Qfich)
        End If

        'INICIO LO VOLCAMOS EN PANTALLA
        Select Case OpcTitulo
            ' Mode 1 lists every bank movement with the first still-free accounting entry of the
            ' same amount beside it. It then lists the unmatched accounting entries, the
            ' difference totals, and the opening and final balances of both sides.
            Case 1 'Solo Movimientos Bancos
                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)

                Datos1.Append(vbTab)
                Datos1.Append("Saldo Inicial Banco..." & vbTab)
                ' The sign picks the column. A positive bank value gets an extra leading tab and
                ' lands in the second amount column, followed by 3 tabs; otherwise it goes in the
                ' first column followed by 4. Both cases fill five cells, so the next label stays
                ' aligned. On the accounting side a negative value takes the extra tab.
                If Saldo_Inicial_Bancos > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbTab)
                    For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                End If
                Datos1.Append(" Saldo Inicial Contabilidad..." & vbTab)
                ' Reads Cuenta and Dfecha, which were set at the start of this call.
                Bal1 = Saldo_Contabilidad("INICIAL", DatosDir)
                If Bal1 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal1))
                Else
                    Datos1.Append(Bal1 & vbTab)
                End If
                Datos1.Append(vbCr)
                Datos1.Append("_" & vbCr) '"_" = Añade distinto coloración a la fila

                'Da contenido a las Líneas de Tabla de Movimientos del FICHERO EXTRACTO BANCARIO
                For i = 1 To Contador_Q43
                    Datos1.Append(Fecha_Operacion_Q43(i) & vbTab) 'Fecha Operación Bancaria
                    Datos1.Append(Descripcion_Q43(i) & vbTab) 'Cód+Descripcion Operación Bancaria
                    Datos1.Append(Importe_Debe_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Datos1.Append(Importe_Haber_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Match_Q43(i) = False

                    ' Greedy first fit: the accounting entries are scanned in load order and the
                    ' first unused one with exactly the same signed amount is taken.
                    ' Procesado_Contab keeps each entry to one pair. For example, two bank charges
                    ' of -50 against one accounting -50 leave the second charge unmatched.
                    For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                        'Cuando casa encuentra, sale del bucle
                        If Importe_Debe_Q43(i) = Importe_Haber_Contabilidad(j) And Importe_Debe_Q43(i) <> 0 And Procesado_Contab(j) = False Then

                            ' The Coincidentes count shown is the larger of how many bank
                            ' movements and how many accounting entries share this amount. A value
                            ' of 2 or more tells the reader the pair was chosen among equal
                            ' amounts.
                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Q43(i)) & vbTab)
                            Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                            Datos1.Append(Factura_Contabilidad(j) & vbTab)
                            Datos1.Append(Documento_Contabilidad(j) & vbTab)

                            'Importe cuenta contable
                            Datos1.Append(" " & vbTab)
                            Datos1.Append(Importe_Haber_Contabilidad(j))

                            'Linka las tablas: BANCOS con CONTABILIDAD
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                        'Añadido el Haber en el fichero  Q43
                        If Importe_Haber_Q43(i) = Importe_Debe_Contabilidad(j) And Importe_Haber_Q43(i) <> 0 And Procesado_Contab(j) = False Then

                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Q43(i)) & vbTab)
                            Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                            Datos1.Append(Factura_Contabilidad(j) & vbTab)
                            Datos1.Append(Documento_Contabilidad(j) & vbTab)
                            Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                            'Importe cuenta contable
                            Datos1.Append(" ")

                            'Linka las tablas: BANCOS con CONTABILIDAD
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If

                    Next j
                    Datos1.Append(vbCr)
                Next i

                '-----------------------------------------------------------------------
                'Vuelvo a recorrer el ARCHIVO CONTABILIDAD para listar los Asientos de Origen
                'que no se han periodificado, pero seleccionados en las mismas Fechas
                For j = 1 To Contador_Contab
                    If Procesado_Contab(j) = False Then

                        'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                        For i = 1 To 5
                            Datos1.Append(" " & vbTab)
                        Next i
                        Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                        Datos1.Append(Factura_Contabilidad(j) & vbTab)
                        Datos1.Append(Documento_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Haber_Contabilidad(j))
                        Datos1.Append(vbCr)
                        Impbanco += Importe_Debe_Contabilidad(j)
                        Impcuenta += Importe_Haber_Contabilidad(j)
                    End If

                Next j

                '-----------------------------------------------------------------------
                'Saldo de Cuenta de Banco
                If Impbanco <> 0 Or Impcuenta <> 0 Or dato = True Then
                    Datos1.Append(vbCr)
                    Datos1.Append(vbTab)
                    If dato = True Then
                        Datos1.Append("Diferencias Banco...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If

                    ' Bal2 (negative) and Bal4 sum the unpaired bank charges and credits.
                    For De = 1 To Contador_Q43
                        If Match_Q43(De) = False Then 'los que estan en el Q43 y no en la contabilidad
                            Bal2 += Importe_Debe_Q43(De)
                            Bal4 += Importe_Haber_Q43(De)
                        End If
                    Next De

                    Datos1.Append(Bal2 & vbTab)
                    Datos1.Append(Bal4 & vbTab)
                    'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                    Datos1.Append(vbTab)
                    Datos1.Append(vbTab)
                    Datos1.Append(vbTab)

                    If Impbanco <> 0 Or Impcuenta <> 0 Then
                        Datos1.Append("Diferencias Cuenta Contable...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Impbanco & vbTab)
                    Datos1.Append(Impcuenta)
                    Datos1.Append(vbCr)
                End If

                'Saldo Total de Cuenta de Banco
                Datos1.Append(vbTab)
                Datos1.Append("Saldo Diferencias Banco..." & vbTab)

                ' Net unpaired bank amount, placed by sign like the balances above. For example,
                ' -30 + 20 = -10 goes to the first column.
                If Bal2 + Bal4 > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Bal2 + Bal4 & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Bal2 + Bal4 & vbTab)
                    For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                End If

                Datos1.Append("Saldo Diferencias Cuenta Contable..." & vbTab)

                ' Net of the unpaired accounting entries, Debe plus the negative Haber.
                Bal5 = Impbanco + Impcuenta
                If Bal5 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal5))

                Else
                    Datos1.Append(Bal5 & vbTab)
                End If

                Datos1.Append(vbCr)
                Datos1.Append("_" & vbCr) '"_" = Añade distinto coloración a la fila

                Datos1.Append(vbTab)
                Datos1.Append("Saldo Final Banco..." & vbTab)
                If Saldo_Final_Bancos > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Saldo_Final_Bancos & vbTab)
                    For j = 1 To 3
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Saldo_Final_Bancos & vbTab)
                    For j = 1 To 4
                        Datos1.Append(vbTab)
                    Next j
                End If

                Datos1.Append("Saldo Final Contabilidad..." & vbTab)

                ' The final accounting balance comes from PLANC when Hfecha matches the fiscal
                ' year end text, and otherwise from summing the entries up to Hfecha.
                Bal5 = Saldo_Contabilidad("FINAL", DatosDir)
                If Bal5 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal5))
                Else
                    Datos1.Append(Bal5 & vbTab)
                End If


                Datos1.Append(vbCr)
            ' Mode 2 runs the same pairing without printing it. It then lists only what is
            ' unpaired on each side, followed by the difference totals, both final balances and
            ' the cross-check rows.
            Case 2 'Solo Diferencias de Saldos

                Impbanco = 0
                Impcuenta = 0
                Bal2 = 0
                Bal4 = 0

                'COMPARAR: 1. Contabilidad 2. Movimientos Bancarios
                For i = 1 To Contador_Q43
                    Match_Q43(i) = False
                    For j = 1 To Contador_Contab
                        If Importe_Debe_Q43(i) = Importe_Haber_Contabilidad(j) And Importe_Debe_Q43(i) <> 0 And Procesado_Contab(j) = False Then
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                        If Importe_Haber_Q43(i) = Importe_Debe_Contabilidad(j) And Importe_Haber_Q43(i) <> 0 And Procesado_Contab(j) = False Then
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                    Next j
                Next i

                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)
                Datos1.Append("_" & vbCr)

                ' An unpaired bank movement shows its Coincidentes count for the side its amount
                ' is on: the charge side when Debe is nonzero, otherwise the credit side.
                For i = 1 To Contador_Q43
                    If Match_Q43(i) = False Then
                        Datos1.Append(Fecha_Operacion_Q43(i) & vbTab)
                        Datos1.Append(Descripcion_Q43(i) & vbTab)
                        Datos1.Append(Importe_Debe_Q43(i) & vbTab)
                        Datos1.Append(Importe_Haber_Q43(i) & vbTab)

                        If Importe_Debe_Q43(i) <> 0 Then
                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Q43(i)) & vbTab)
                        Else
                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Q43(i)) & vbTab)
                        End If
                        Datos1.Append(vbCr)
                        Bal2 += Importe_Debe_Q43(i)
                        Bal4 += Importe_Haber_Q43(i)
                    End If

                Next
                ' Unpaired accounting entries start after four empty cells, then their own
                ' Coincidentes count, so they line up under the bank rows.
                For j = 1 To Contador_Contab
                    If Procesado_Contab(j) = False Then
                        'Vacio las Columnas
                        For i = 1 To 4
                            Datos1.Append(vbTab)
                        Next i
                        If Importe_Debe_Contabilidad(j) <> 0 Then
                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Contabilidad(j)) & vbTab)
                        Else
                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Contabilidad(j)) & vbTab)
                        End If
                        Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                        Datos1.Append(Factura_Contabilidad(j) & vbTab)
                        Datos1.Append(Documento_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Haber_Contabilidad(j))
                        Impbanco += Importe_Debe_Contabilidad(j)
                        Impcuenta += Importe_Haber_Contabilidad(j)
                        Datos1.Append(vbCr)

                    End If
                Next j

                If Impbanco <> 0 Or Impcuenta <> 0 Or dato = True Then

                    'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                    For i = 1 To 9
                        Datos1.Append(vbTab)
                    Next i
                    Datos1.Append(vbCr)
                    Datos1.Append(vbTab)

                    If dato = True Then
                        Datos1.Append("Diferencias Banco...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Bal2 & vbTab)
                    Datos1.Append(Bal4 & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j

                    If Impbanco <> 0 Or Impcuenta <> 0 Then
                        Datos1.Append("Diferencias Cuenta Contable...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Impbanco & vbTab)
                    Datos1.Append(Impcuenta)
                    Datos1.Append(vbCr)

                    'Saldo Total de Cuenta de Banco
                    Datos1.Append(vbTab)
                    Datos1.Append("Saldo Diferencias Banco..." & vbTab)

                    If Bal2 + Bal4 > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Bal2 + Bal4 & vbTab)
                        For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Bal2 + Bal4 & vbTab)
                        For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                            Datos1.Append(vbTab)
                        Next j
                    End If

                    Datos1.Append("Saldo Diferencias Cuenta Contable..." & vbTab)

                    Bal5 = Impbanco + Impcuenta
                    If Bal5 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal5))
                    Else
                        Datos1.Append(Bal5 & vbTab)
                    End If

                    Datos1.Append(vbCr)
                    Datos1.Append("_" & vbCr)

                    Datos1.Append(vbTab)
                    Datos1.Append("Saldo Final Banco..." & vbTab)
                    If Saldo_Final_Bancos > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 3
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 4
                            Datos1.Append(vbTab)
                        Next j
                    End If
                    Datos1.Append("Saldo Final Contabilidad..." & vbTab)

                    Bal3 = Saldo_Contabilidad("FINAL", DatosDir)
                    If Bal3 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal3))
                    Else
                        Datos1.Append(Bal3 & vbTab)
                    End If

                    Datos1.Append(vbCr)
                    Datos1.Append("_" & vbCr)

                    Datos1.Append(vbTab)
                    Datos1.Append("Cuadre Banco..." & vbTab)
                    ' Cuadre Banco is the bank final plus the unpaired accounting net. Cuadre
                    ' Contabilidad is the accounting final plus the unpaired bank net. The two
                    ' agree when the differences explain the gap: with a bank final of 850, an
                    ' accounting final of 900 and one accounting entry of 50 absent from the bank,
                    ' both are 900. The field is overwritten here.
                    Saldo_Final_Bancos = Saldo_Final_Bancos + Bal5
                    If Saldo_Final_Bancos > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 3
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 4
                            Datos1.Append(vbTab)
                        Next j
                    End If
                    Datos1.Append("Cuadre Contabilidad..." & vbTab)

                    Bal5 = Bal3 + (Bal2 + Bal4)
                    If Bal5 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal5))
                    Else
                        Datos1.Append(Bal5 & vbTab)
                    End If
                    Datos1.Append(vbCr)

                End If

            ' Mode 3 groups equal amounts within each side and lists the amounts whose number of
            ' occurrences differs between the bank file and the accounting entries.
            Case 3 'Reconciliación Contable

                Dim Import1(Contador_Contab) As Double
                Dim Import2(Contador_Contab) As Double
                Dim Impnt1(Contador_Contab) As Integer
                Dim Impnt2(Contador_Contab) As Integer
                Dim Imp1(Contador_Q43) As Double
                Dim Imp2(Contador_Q43) As Double
                Dim Imp3(Contador_Q43) As Integer
                Dim Imp4(Contador_Q43) As Integer

                'Coincidencias del Fichero Q43
                For i = 1 To Contador_Q43
                    Imp3(i) = 0 : Imp4(i) = 0
                    For j = 1 To Contador_Q43
                        If Importe_Debe_Q43(i) <> 0 And Procesado_Q43(j) = False Then
                            If Importe_Debe_Q43(i) = Importe_Debe_Q43(j) Then
                                Imp3(i) += 1
                                Imp1(i) = Importe_Debe_Q43(i)
                                Procesado_Q43(j) = True
                            End If
                        End If
                        If Importe_Haber_Q43(i) <> 0 And Procesado_Q43(j) = False Then
                            If Importe_Haber_Q43(i) = Importe_Haber_Q43(j) Then
                                Imp4(i) += 1
                                Imp2(i) = Importe_Haber_Q43(i)
                                Procesado_Q43(j) = True
                            End If
                        End If

                    Next j
                    Procesado_Q43(i) = True
                Next i

                'Coincidencias de Contabilidad
                For i = 1 To Contador_Contab
                    Impnt1(i) = 0 : Impnt2(i) = 0
                    For j = 1 To Contador_Contab
                        If Importe_Debe_Contabilidad(i) <> 0 And Procesado_Contab(j) = False Then
                            If Importe_Debe_Contabilidad(i) = Importe_Debe_Contabilidad(j) Then
                                Impnt1(i) += 1
                                Import1(i) = Importe_Debe_Contabilidad(i)
                                Procesado_Contab(j) = True
                            End If
                        End If
                        If Importe_Haber_Contabilidad(i) <> 0 And Procesado_Contab(j) = False Then
                            If Importe_Haber_Contabilidad(i) = Importe_Haber_Contabilidad(j) Then
                                Impnt2(i) += 1
                                Import2(i) = Importe_Haber_Contabilidad(i)
                                Procesado_Contab(j) = True
                            End If
                        End If
                    Next j
                    Procesado_Contab(i) = True
                Next i

                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)
                Datos1.Append("_" & vbCr)

                ' A bank charge group meets the accounting Haber group with the same amount. When
                ' their counts differ, every bank movement and every Haber entry with that amount
                ' is listed. For example, -50 twice in the bank and once in the accounts prints
                ' three rows. Amounts found on only one side, or with equal counts, print nothing.
                For i = 1 To Contador_Q43
                    If Imp3(i) > 0 Then

                        For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                            If Imp1(i) = Import2(j) Then
                                If Imp3(i) <> Impnt2(j) Then
                                    For k = 1 To Contador_Q43 'Recorre el FICHERO EXTRACTO BANCARIO
                                        If Imp1(i) = Importe_Debe_Q43(k) Then

                                            Datos1.Append(Fecha_Operacion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Descripcion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Debe_Q43(k) & vbTab)
                                            For l As Integer = 1 To 6
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next l

                                            Datos1.Append(vbCr)
                                        End If
                                    Next k

                                    For l = 1 To Contador_Contab
                                        If Imp1(i) = Importe_Haber_Contabilidad(l) Then

                                            For k1 As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next k1

                                            Datos1.Append(Concepto_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(Factura_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(Documento_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Haber_Contabilidad(l))

                                            Datos1.Append(vbCr)
                                        End If
                                    Next l
                                End If

                            End If
                        Next j
                    End If
                Next i

                ' Same comparison for bank credits against accounting Debe groups. These bank rows
                ' put the amount in the second amount column.
                For i = 1 To Contador_Q43
                    If Imp4(i) > 0 Then
                        For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                            If Imp2(i) = Import1(j) Then
                                If Imp4(i) <> Impnt1(j) Then
                                    For k = 1 To Contador_Q43 'Recorre el FICHERO EXTRACTO BANCARIO
                                        If Imp2(i) = Importe_Haber_Q43(k) Then

                                            Datos1.Append(Fecha_Operacion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Descripcion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Haber_Q43(k) & vbTab)
                                            For l As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next l

                                            Datos1.Append(vbCr)
                                        End If
                                    Next k

                                    For l = 1 To Contador_Contab
                                        If Imp2(i) = Importe_Debe_Contabilidad(l) Then

                                            For k1 As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next k1

                                            Datos1.Append(Concepto_Contabilidad(l)) : Datos1.Append(vbTab) '1Conc
                                            Datos1.Append(Factura_Contabilidad(l)) : Datos1.Append(vbTab) '2Cta
                                            Datos1.Append(Documento_Contabilidad(l)) : Datos1.Append(vbTab) '3Doc
                                            Datos1.Append(Importe_Debe_Contabilidad(l) & vbTab)  '4DeCc

                                            Datos1.Append(vbCr)
                                        End If
                                    Next l
                                End If
                            End If
                        Next j
                    End If
                Next i

            ' Mode 4 is a plain statement: the opening balance rolled forward to Dfecha, then
            ' every in-range movement with a running balance.
            Case 4 'Listado Modo FACILITA
                Datos1.Append("_CC: " & Ccc_bco & "  Archivo: " & Qfich & vbCr)
                Datos1.Append(Dfecha & vbTab) 'Fecha Operación Bancaria
                Datos1.Append("Saldo Apertura..." & vbTab) 'Cód.+Concepto Operación Bancaria
                Datos1.Append(vbTab)


                Datos1.Append(vbTab)

                Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbCr) 'Impte.C. Bancaria

                Dim BBBB As Double = Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos

                For i = 1 To Contador_Q43

                    Datos1.Append(Fecha_Operacion_Q43(i) & vbTab) 'Fecha Operación Bancaria
                    Datos1.Append(Descripcion_Q43(i) & vbTab) 'Cód+Descripcion Operación Bancaria
                    Datos1.Append(Importe_Debe_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Datos1.Append(Importe_Haber_Q43(i) & vbTab) 'Importe Cuenta
                    ' Both columns are added because charges are stored negative. For example,
                    ' 800, then a charge of -30 gives 770, then a credit of 50 gives 820.
                    BBBB = BBBB + Importe_Debe_Q43(i) + Importe_Haber_Q43(i)
                    Datos1.Append(BBBB & vbCr)
                Next i

        End Select

        ' Mode 4 is rendered by NSMenus.Present with a title, the company, the range text with
        ' today's date, five column headings and the format string "0,0,3,3,3". The other modes
        ' return the raw text to the caller.
        If OpcTitulo = 4 Then
            Return NSMenus.Present("Datos del Archivo Q43", Empresa, C1 & Date.Today.ToShortDateString, "Fecha,Descripción,Cargos,Abonos,Saldo", Datos1.ToString, "0,0,3,3,3", ConfigDir, User, "", "00")
        Else
            Return Datos1.ToString
        End If
    End Function
    ''' <summary>
    ''' Same reconciliation and report modes as Concilia, but the bank movements come from
    ''' spreadsheet rows read by LeeExcel. LOSDATOS fields 1 to 5 mean the same as in Concilia.
    ''' Fields 6 to 10 are column letters read into Nfecha1, NConcepto1, Nfecha2, NConcepto2 and
    ''' NImporte, and field 11 is the 1-based first data row.
    ''' </summary>
    Public Function ConciliaExcel(LOSDATOS As String, UpLoadDir As String) As String
        Dim Opcion As String() = Split(LOSDATOS, "~")
        Dim archivo As FileStream
        Dim Datos1 As New StringBuilder
        Dim Qfich As String = Path.GetFileName(Opcion(1))
        Dim Fich1 As String = ""
        Dim Cta As String = Opcion(2)
        Dim Bal1 As Double = 0.0
        Dim Bal5 As Double = 0.0
        Dim Bal3 As Double = 0.0
        Dim C1 As String
        Dim OpcTitulo As Integer

        If Qfich.Trim = "" Then
            Return "ERROR Debe elegir un archivo q43<br>Vea la opción de menu:Módulos/Conciliación/Subir archivo Q43"
        End If

        Dim OpcImp As String = "0"
        Dim ptquplo1, ptquplo2 As String
        'Arranco el Módulo de Conciliación...
        'Nota: Recibir los parámetros de búsqueda --> FECHAS, CUENTA, BCOSBCOSP 1,2 y 3
        Cuenta = Cta
        Dfecha = Opcion(3)
        Hfecha = Opcion(4)

        ' The same date-range and file checks as the Q43 path run before any table is opened.
        If CDate(Dfecha) > CDate(Hfecha) Then
            If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
            Return "ERROR Por favor seleccione correctamnete las Fechas"
        End If

        OpcTitulo = CInt(Opcion(5)) 'Determinación del título del Informe en Pantalla
        Dim i As Integer = 0
        Dim Impbanco As Double = 0
        Dim Impcuenta As Double = 0
        Dim Bal2 As Double = 0.0
        Dim Bal4 As Double = 0.0

        'INICIO PROCESO EN PANTALLA----------------------------------------------O
        C1 = "Desde " & Dfecha & " a " & Hfecha & " al " 'Texto para Ventana Destino

        Fich1 = Q43Dir & Qfich '- Fich1: Fichero extracto bancario para recibir datos -
        If File.Exists(Fich1) = False Then
            Return $"ERROR:El archvivo Q43: {Fich1} No existe"
        End If

        'Introduzco valores en el 1º Array: Solo con los datos contables
        Dim NewExtra As New NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(NewExtra, Empresa, "EXTRA", DatosDir)
        Call NewExtra.Filter("Cuenta = " & Cta & " and Fecha => " & Dfecha & " And Fecha <= " & Hfecha & " And Diario <> A and Diario <> B and Diario <> C")

        ' Accounting entries load exactly as in Concilia, so both paths pair amounts by the same
        ' sign rules.
        Contador_Contab = NewExtra.RecordCount
        Dim Procesado_Contab(Contador_Contab) As Boolean
        Dim Concepto_Contabilidad(Contador_Contab) As String
        Dim Documento_Contabilidad(Contador_Contab) As String
        Dim Factura_Contabilidad(Contador_Contab) As String

        i = 1
        Call NewExtra.MoveFirst()
        If NewExtra.RecordCount = 0 And OpcTitulo <> 4 Then 'Hay registros en ARCHIVO CONTABILIDAD en esta fecha y cuenta??
            If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
            Call NewExtra.CloseDB()
            Return "ERROR Cuenta Contable Sin Movimientos..."
        End If
        Do Until NewExtra.Eof
            ReDim Preserve Importe_Debe_Contabilidad(i)
            ReDim Preserve Importe_Haber_Contabilidad(i)
            If CDbl(NewExtra.KField(6)) < 0 Then
                Importe_Haber_Contabilidad(i) = CDbl(NewExtra.KField(6))
                Importe_Debe_Contabilidad(i) = 0
            Else
                Importe_Haber_Contabilidad(i) = 0
                Importe_Debe_Contabilidad(i) = CDbl(NewExtra.KField(6))
            End If
            Concepto_Contabilidad(i) = NewExtra.KField(1) '.Concepto
            Documento_Contabilidad(i) = NewExtra.KField(4) '.Documento
            Factura_Contabilidad(i) = NewExtra.KField(3) '.Factura
            i += 1
            Call NewExtra.MoveNext(True)
        Loop

        Call NewExtra.CloseDB()

        Dim Ccc_bco1 As String = Mid(Cta, 1, 3) & Mid(Cta, 9, 2) & GetComun(Empresa, DatosDir) & ".Q43"
        Dim Ccc_bco As String = ""
        Dim Imp2qcpnbcos As String = ""

        If OpcImp = "1" Then
            If File.Exists(UpLoadDir & Ccc_bco1) Then

                'Dos ficheros en la misma fecha
                ptquplo1 = UpLoadDir & Qfich
                ptquplo2 = UpLoadDir & Ccc_bco1

                If File.Exists(ptquplo2) = False Then
                    Call File.Copy(ptquplo1, ptquplo2)
                    Qfich = Ccc_bco1
                    If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
                Else
                    archivo = New FileStream(UpLoadDir & Ccc_bco1, FileMode.Open)
                    Dim objReader As New StreamReader(archivo)
                    Imp2qcpnbcos = Mid(objReader.ReadLine, 3, 18)
                    archivo.Close() : objReader.Close()

                    If Ccc_bco <> Imp2qcpnbcos Then
                        If File.Exists(UpLoadDir & Qfich) Then Kill(UpLoadDir & Qfich)
                        Return "ERROR Archivo Incorrecto. " & vbCr & "Cuenta Bancaria: " & Ccc_bco & "." & vbCr & "Contra Cuenta Bancaria: " & Imp2qcpnbcos
                    End If

                    Unir_Q43(UpLoadDir & Ccc_bco1, UpLoadDir & Qfich)
                    Call Kill(UpLoadDir & Qfich)
                    Qfich = Ccc_bco1
                End If
            Else
                File.Copy(UpLoadDir & Qfich, UpLoadDir & Ccc_bco1)
                'ponemos Q 43 generico
                Kill(UpLoadDir & Qfich)
                Qfich = Ccc_bco1
            End If
        End If

        Total_Debe_Bancos = 0
        Total_Haber_Bancos = 0

        i = 1
        Dim j As Integer = 1
        Dim dato As Boolean = False
        Contador_Q43 = 0
        Dim Tot1 As Double = 0.0
        Dim Tot2 As Double = 0.0
        Tot_Db_Bancos = 0 : Tot_Hb_Bancos = 0
        ' A column letter becomes an index through Asc(letter) - Asc("A"), so A is 0 and D is 3.
        ' Only the first character of each field counts, which limits the reachable columns to A
        ' through Z.
        Dim ElLibro As String = LeeExcel(Opcion(1))
        Dim Nfecha1 As Integer = Asc(Opcion(6)) - Asc("A")
        Dim Nfecha2 As Integer = Asc(Opcion(8)) - Asc("A")
        Dim NConcepto1 As Integer = Asc(Opcion(7)) - Asc("A")
        Dim NConcepto2 As Integer = Asc(Opcion(9)) - Asc("A")
        Dim NImporte As Integer = Asc(Opcion(10)) - Asc("A")
        Dim Lineainicio As Integer = CInt(Opcion(11))
        Dim Filas() As String = Split(ElLibro, vbCrLf)
        Dim C() As String
        Dim Impor As Double
        Dim Fecha As Date
        Dim Cpto1 As String
        Dim Cpto2 As String
        Dim Concepto As String
        Dim Importe As Double
        Dim Importe2 As Double
        Dim Opc As Integer
        Dim NFila As Integer
        ' The split rows are 0-based, so a first data row of 2 starts at the second line of the
        ' sheet and skips one heading row. Blank rows are skipped.
        For NFila = Lineainicio - 1 To Filas.Length - 1
            If Filas(NFila) <> "" Then
                C = Split(Filas(NFila), vbTab)
                Dim Fecha3Inicial As String = C(Nfecha1)
                ' A text date is used as it is. A numeric cell is read as an OLE Automation serial
                ' date, the form spreadsheets store dates in, and formatted as dd/MM/yy. Anything
                ' else falls back to the first column's text, and rows that still hold no date are
                ' ignored.
                If Not IsDate(Fecha3Inicial) Then
                    If IsNumeric(Fecha3Inicial) Then
                        Fecha = Date.FromOADate(CDbl(C(Nfecha1)))
                        Fecha3Inicial = Fecha.ToString("dd/MM/yy")
                    Else
                        Fecha3Inicial = C(0)
                    End If
                Else
                    Fecha3Inicial = C(Nfecha1)
                End If
                If IsDate(Fecha3Inicial) Then
                    If Not IsDate(C(Nfecha1)) Then
                        Fecha = Date.FromOADate(CDbl(C(Nfecha1)))
                        Cpto1 = Fecha.ToString("dd/MM/yy")
                    Else
                        Cpto1 = C(Nfecha1)
                    End If
                    If Not IsDate(C(Nfecha2)) Then
                        Fecha = Date.FromOADate(CDbl(C(Nfecha2)))
                        Cpto2 = Fecha.ToString("dd/MM/yy")
                    Else
                        Cpto2 = C(Nfecha2)
                    End If
                    Concepto = C(NConcepto1)
                    ' When NConcepto2 and NImporte name the same column, that column holds one
                    ' signed amount: a negative value goes to Importe2, any other to Importe.
                    ' Otherwise the two columns are read separately. Val reads a period as decimal
                    ' mark and stops at the first character it cannot use, while CDbl in the sign
                    ' test follows the current culture.
                    If NConcepto2 = NImporte Then
                        If CDbl(C(NConcepto2)) < 0 Then
                            Importe = 0
                            Importe2 = Val(C(NImporte))
                        Else
                            Importe = Val(C(NConcepto2))
                            Importe2 = 0
                        End If
                    Else
                        Importe = Val(C(NConcepto2))
                        Importe2 = Val(C(NImporte))
                    End If
                    ' A zero Importe makes the row a charge (Opc 1) carrying Importe2. For
                    ' example, a single column holding "-25.5" yields Importe2 -25.5, stored in
                    ' Importe_Debe_Q43 as -25.5, which pairs with an accounting Haber of -25.5
                    ' just as a Q43 charge would.
                    If Importe = 0 Then
                        Opc = 1
                        Impor = Importe2
                    Else
                        Opc = 2
                        Impor = Importe
                    End If

                    Fecha_Operacion_Bancos = Format(CDate(Cpto1), "d")
                    If CDate(Fecha_Operacion_Bancos) < CDate(Dfecha) Then
                        If Opc = 1 Then 'Tipo de Importe Pagado
                            ' Charges arrive negative on this path, so subtracting them keeps
                            ' Tot_Db_Bancos positive as in the Q43 path: -25.5 adds 25.5.
                            Tot_Db_Bancos = Tot_Db_Bancos - Impor  'Importe Bancos
                        Else 'Tipo de Importe Abonado
                            Tot_Hb_Bancos = Tot_Hb_Bancos + Impor 'Importe Bancos
                        End If
                    End If

                    If CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                        If Opc = 1 Then 'Tipo de Importe Pagado
                            ' Tot1 also grows positive for charges, so Saldo_Final_Bancos follows
                            ' the same formula as the Q43 path, starting from the current
                            ' Saldo_Inicial_Bancos.
                            Tot1 = Tot1 - Impor  'Importe Bancos
                        Else 'Tipo de Importe Abonado
                            Tot2 = Tot2 + Impor 'Importe Bancos
                        End If
                        Saldo_Final_Bancos = Saldo_Inicial_Bancos - Tot1 + Tot2
                    End If

                    If CDate(Fecha_Operacion_Bancos) >= CDate(Dfecha) And CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                        Contador_Q43 += 1
                        ReDim Preserve Importe_Debe_Q43(Contador_Q43)
                        ReDim Preserve Importe_Haber_Q43(Contador_Q43)
                        ReDim Preserve Fecha_Operacion_Q43(Contador_Q43)
                        ReDim Preserve Descripcion_Q43(Contador_Q43)
                        ReDim Preserve Match_Q43(Contador_Q43)
                        ReDim Preserve Procesado_Q43(Contador_Q43)

                        If Opc = 1 Then 'Tipo de Importe Pagado
                            ' Impor is already negative for a charge and is stored as it is, with
                            ' no extra sign.
                            Importe_Debe_Bancos = Impor  'Importe Bancos
                            Importe_Haber_Bancos = 0
                            Total_Debe_Bancos += Impor 'Importe Bancos
                        Else 'Tipo de Importe Abonado
                            Importe_Haber_Bancos = Impor
                            Total_Haber_Bancos += Impor 'Importe Bancos
                            Importe_Debe_Bancos = 0
                        End If

                        Fecha_Operacion_Q43(Contador_Q43) = Fecha_Operacion_Bancos
                        Importe_Debe_Q43(Contador_Q43) = Importe_Debe_Bancos
                        Importe_Haber_Q43(Contador_Q43) = Importe_Haber_Bancos
                        Procesado_Q43(Contador_Q43) = False

                        'Concepto 1ª Parte
                        Descripcion_Q43(Contador_Q43) = CleanUp(Concepto)
                    End If
                End If
            End If

        Next

        ' The staging copy is removed after loading, as in Concilia.
        If OpcImp = "0" And File.Exists(UpLoadDir & Qfich) Then
            Kill(UpLoadDir & Qfich)
        End If

        'INICIO LO VOLCAMOS EN PANTALLA
        Select Case OpcTitulo
            ' Report modes below mirror those of Concilia, so a change to the layout of one
            ' usually belongs in both.
            Case 1
                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)

                Datos1.Append(vbTab)
                Datos1.Append("Saldo Inicial Banco..." & vbTab)
                If Saldo_Inicial_Bancos > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbTab)
                    For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                End If
                Datos1.Append(" Saldo Inicial Contabilidad..." & vbTab)
                Bal1 = Saldo_Contabilidad("INICIAL", DatosDir)
                If Bal1 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal1))
                Else
                    Datos1.Append(Bal1 & vbTab)
                End If
                Datos1.Append(vbCr)
                Datos1.Append("_" & vbCr) '"_" = Añade distinto coloración a la fila
                'Da contenido a las Líneas de Tabla de Movimientos del FICHERO EXTRACTO BANCARIO
                For i = 1 To Contador_Q43
                    Datos1.Append(Fecha_Operacion_Q43(i) & vbTab) 'Fecha Operación Bancaria
                    Datos1.Append(Descripcion_Q43(i) & vbTab) 'Cód+Descripcion Operación Bancaria
                    Datos1.Append(Importe_Debe_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Datos1.Append(Importe_Haber_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Match_Q43(i) = False

                    For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                        'Cuando casa encuentra, sale del bucle
                        If Importe_Debe_Q43(i) = Importe_Haber_Contabilidad(j) And Importe_Debe_Q43(i) <> 0 And Procesado_Contab(j) = False Then

                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Q43(i)) & vbTab)
                            Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                            Datos1.Append(Factura_Contabilidad(j) & vbTab)
                            Datos1.Append(Documento_Contabilidad(j) & vbTab)

                            'Importe cuenta contable
                            Datos1.Append(" " & vbTab)
                            Datos1.Append(Importe_Haber_Contabilidad(j))

                            'Linka las tablas: BANCOS con CONTABILIDAD
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                        'Añadido el Haber en el fichero  Q43
                        If Importe_Haber_Q43(i) = Importe_Debe_Contabilidad(j) And Importe_Haber_Q43(i) <> 0 And Procesado_Contab(j) = False Then

                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Q43(i)) & vbTab)
                            Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                            Datos1.Append(Factura_Contabilidad(j) & vbTab)
                            Datos1.Append(Documento_Contabilidad(j) & vbTab)
                            Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                            'Importe cuenta contable
                            Datos1.Append(" ")

                            'Linka las tablas: BANCOS con CONTABILIDAD
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If

                    Next j
                    Datos1.Append(vbCr)
                Next i

                '-----------------------------------------------------------------------
                'Vuelvo a recorrer el ARCHIVO CONTABILIDAD para listar los Asientos de Origen
                'que no se han periodificado, pero seleccionados en las mismas Fechas
                For j = 1 To Contador_Contab
                    If Procesado_Contab(j) = False Then

                        'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                        For i = 1 To 5
                            Datos1.Append(" " & vbTab)
                        Next i
                        Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                        Datos1.Append(Factura_Contabilidad(j) & vbTab)
                        Datos1.Append(Documento_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Haber_Contabilidad(j))
                        Datos1.Append(vbCr)
                        Impbanco += Importe_Debe_Contabilidad(j)
                        Impcuenta += Importe_Haber_Contabilidad(j)
                    End If

                Next j

                '-----------------------------------------------------------------------
                'Saldo de Cuenta de Banco
                If Impbanco <> 0 Or Impcuenta <> 0 Or dato = True Then
                    Datos1.Append(vbCr)
                    Datos1.Append(vbTab)
                    If dato = True Then
                        Datos1.Append("Diferencias Banco...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If

                    For De = 1 To Contador_Q43
                        If Match_Q43(De) = False Then 'los que estan en el Q43 y no en la contabilidad
                            Bal2 += Importe_Debe_Q43(De)
                            Bal4 += Importe_Haber_Q43(De)
                        End If
                    Next De

                    Datos1.Append(Bal2 & vbTab)
                    Datos1.Append(Bal4 & vbTab)
                    'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                    Datos1.Append(vbTab)
                    Datos1.Append(vbTab)
                    Datos1.Append(vbTab)

                    If Impbanco <> 0 Or Impcuenta <> 0 Then
                        Datos1.Append("Diferencias Cuenta Contable...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Impbanco & vbTab)
                    Datos1.Append(Impcuenta)
                    Datos1.Append(vbCr)
                End If

                'Saldo Total de Cuenta de Banco
                Datos1.Append(vbTab)
                Datos1.Append("Saldo Diferencias Banco..." & vbTab)

                If Bal2 + Bal4 > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Bal2 + Bal4 & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Bal2 + Bal4 & vbTab)
                    For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j
                End If

                Datos1.Append("Saldo Diferencias Cuenta Contable..." & vbTab)

                Bal5 = Impbanco + Impcuenta
                If Bal5 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal5))

                Else
                    Datos1.Append(Bal5 & vbTab)
                End If

                Datos1.Append(vbCr)
                Datos1.Append("_" & vbCr) '"_" = Añade distinto coloración a la fila

                Datos1.Append(vbTab)
                Datos1.Append("Saldo Final Banco..." & vbTab)
                If Saldo_Final_Bancos > 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(Saldo_Final_Bancos & vbTab)
                    For j = 1 To 3
                        Datos1.Append(vbTab)
                    Next j
                Else
                    Datos1.Append(Saldo_Final_Bancos & vbTab)
                    For j = 1 To 4
                        Datos1.Append(vbTab)
                    Next j
                End If

                Datos1.Append("Saldo Final Contabilidad..." & vbTab)

                Bal5 = Saldo_Contabilidad("FINAL", DatosDir)
                If Bal5 < 0 Then
                    Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                    Datos1.Append(CStr(Bal5))
                Else
                    Datos1.Append(Bal5 & vbTab)
                End If


                Datos1.Append(vbCr)
            Case 2

                Impbanco = 0
                Impcuenta = 0
                Bal2 = 0
                Bal4 = 0

                'COMPARAR: 1. Contabilidad 2. Movimientos Bancarios
                For i = 1 To Contador_Q43
                    Match_Q43(i) = False
                    For j = 1 To Contador_Contab
                        ' In mode 2 on this path, the bank amount goes through RoundD(…, 2) before
                        ' each comparison. The other modes compare the raw Double values.
                        If RoundD(Importe_Debe_Q43(i), 2) = Importe_Haber_Contabilidad(j) And Importe_Debe_Q43(i) <> 0 And Procesado_Contab(j) = False Then
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                        If RoundD(Importe_Haber_Q43(i), 2) = Importe_Debe_Contabilidad(j) And Importe_Haber_Q43(i) <> 0 And Procesado_Contab(j) = False Then
                            Procesado_Contab(j) = True
                            Match_Q43(i) = True
                            dato = True
                            Exit For
                        End If
                    Next j
                Next i

                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)
                Datos1.Append("_" & vbCr)

                For i = 1 To Contador_Q43
                    If Match_Q43(i) = False Then
                        Datos1.Append(Fecha_Operacion_Q43(i) & vbTab)
                        Datos1.Append(Descripcion_Q43(i) & vbTab)
                        Datos1.Append(Importe_Debe_Q43(i) & vbTab)
                        Datos1.Append(Importe_Haber_Q43(i) & vbTab)

                        If Importe_Debe_Q43(i) <> 0 Then
                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Q43(i)) & vbTab)
                        Else
                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Q43(i)) & vbTab)
                        End If
                        Datos1.Append(vbCr)
                        Bal2 += Importe_Debe_Q43(i)
                        Bal4 += Importe_Haber_Q43(i)
                    End If

                Next
                For j = 1 To Contador_Contab
                    If Procesado_Contab(j) = False Then
                        'Vacio las Columnas
                        For i = 1 To 4
                            Datos1.Append(vbTab)
                        Next i
                        If Importe_Debe_Contabilidad(j) <> 0 Then
                            Datos1.Append(Coincidentes("DEBE", Importe_Debe_Contabilidad(j)) & vbTab)
                        Else
                            Datos1.Append(Coincidentes("HABER", Importe_Haber_Contabilidad(j)) & vbTab)
                        End If
                        Datos1.Append(Concepto_Contabilidad(j) & vbTab)
                        Datos1.Append(Factura_Contabilidad(j) & vbTab)
                        Datos1.Append(Documento_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Debe_Contabilidad(j) & vbTab)
                        Datos1.Append(Importe_Haber_Contabilidad(j))
                        Impbanco += Importe_Debe_Contabilidad(j)
                        Impcuenta += Importe_Haber_Contabilidad(j)
                        Datos1.Append(vbCr)

                    End If
                Next j

                If Impbanco <> 0 Or Impcuenta <> 0 Or dato = True Then

                    'Vacio las Columnas Fecha, Descripción Op. Bancaria e Imp.Cta.corriente
                    For i = 1 To 9
                        Datos1.Append(vbTab)
                    Next i
                    Datos1.Append(vbCr)
                    Datos1.Append(vbTab)

                    If dato = True Then
                        Datos1.Append("Diferencias Banco...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Bal2 & vbTab)
                    Datos1.Append(Bal4 & vbTab)
                    For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                        Datos1.Append(vbTab)
                    Next j

                    If Impbanco <> 0 Or Impcuenta <> 0 Then
                        Datos1.Append("Diferencias Cuenta Contable...") : Datos1.Append(vbTab)
                    Else
                        Datos1.Append(vbTab)
                    End If
                    Datos1.Append(Impbanco & vbTab)
                    Datos1.Append(Impcuenta)
                    Datos1.Append(vbCr)

                    'Saldo Total de Cuenta de Banco
                    Datos1.Append(vbTab)
                    Datos1.Append("Saldo Diferencias Banco..." & vbTab)

                    If Bal2 + Bal4 > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Bal2 + Bal4 & vbTab)
                        For j = 1 To 3 '4=Nro de Columnas que agrupa en pantalla
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Bal2 + Bal4 & vbTab)
                        For j = 1 To 4 '4=Nro de Columnas que agrupa en pantalla
                            Datos1.Append(vbTab)
                        Next j
                    End If

                    Datos1.Append("Saldo Diferencias Cuenta Contable..." & vbTab)

                    Bal5 = Impbanco + Impcuenta
                    If Bal5 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal5))
                    Else
                        Datos1.Append(Bal5 & vbTab)
                    End If

                    Datos1.Append(vbCr)
                    Datos1.Append("_" & vbCr)

                    Datos1.Append(vbTab)
                    Datos1.Append("Saldo Final Banco..." & vbTab)
                    If Saldo_Final_Bancos > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 3
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 4
                            Datos1.Append(vbTab)
                        Next j
                    End If
                    Datos1.Append("Saldo Final Contabilidad..." & vbTab)

                    Bal3 = Saldo_Contabilidad("FINAL", DatosDir)
                    If Bal3 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal3))
                    Else
                        Datos1.Append(Bal3 & vbTab)
                    End If

                    Datos1.Append(vbCr)
                    Datos1.Append("_" & vbCr)

                    Datos1.Append(vbTab)
                    Datos1.Append("Cuadre Banco..." & vbTab)
                    Saldo_Final_Bancos = Saldo_Final_Bancos + Bal5
                    If Saldo_Final_Bancos > 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 3
                            Datos1.Append(vbTab)
                        Next j
                    Else
                        Datos1.Append(Saldo_Final_Bancos & vbTab)
                        For j = 1 To 4
                            Datos1.Append(vbTab)
                        Next j
                    End If
                    Datos1.Append("Cuadre Contabilidad..." & vbTab)

                    Bal5 = Bal3 + (Bal2 + Bal4)
                    If Bal5 < 0 Then
                        Datos1.Append(vbTab) 'Vacia la columna Importe Cuenta
                        Datos1.Append(CStr(Bal5))
                    Else
                        Datos1.Append(Bal5 & vbTab)
                    End If
                    Datos1.Append(vbCr)

                End If


            ' Mode 3 groups and compares amount counts exactly as in Concilia, using the
            ' spreadsheet movements.
            Case 3

                Dim Import1(Contador_Contab) As Double
                Dim Import2(Contador_Contab) As Double
                Dim Impnt1(Contador_Contab) As Integer
                Dim Impnt2(Contador_Contab) As Integer
                Dim Imp1(Contador_Q43) As Double
                Dim Imp2(Contador_Q43) As Double
                Dim Imp3(Contador_Q43) As Integer
                Dim Imp4(Contador_Q43) As Integer

                'Coincidencias del Fichero Q43
                For i = 1 To Contador_Q43
                    Imp3(i) = 0 : Imp4(i) = 0
                    For j = 1 To Contador_Q43
                        If Importe_Debe_Q43(i) <> 0 And Procesado_Q43(j) = False Then
                            If Importe_Debe_Q43(i) = Importe_Debe_Q43(j) Then
                                Imp3(i) += 1
                                Imp1(i) = Importe_Debe_Q43(i)
                                Procesado_Q43(j) = True
                            End If
                        End If
                        If Importe_Haber_Q43(i) <> 0 And Procesado_Q43(j) = False Then
                            If Importe_Haber_Q43(i) = Importe_Haber_Q43(j) Then
                                Imp4(i) += 1
                                Imp2(i) = Importe_Haber_Q43(i)
                                Procesado_Q43(j) = True
                            End If
                        End If

                    Next j
                    Procesado_Q43(i) = True
                Next i

                'Coincidencias de Contabilidad
                For i = 1 To Contador_Contab
                    Impnt1(i) = 0 : Impnt2(i) = 0
                    For j = 1 To Contador_Contab
                        If Importe_Debe_Contabilidad(i) <> 0 And Procesado_Contab(j) = False Then
                            If Importe_Debe_Contabilidad(i) = Importe_Debe_Contabilidad(j) Then
                                Impnt1(i) += 1
                                Import1(i) = Importe_Debe_Contabilidad(i)
                                Procesado_Contab(j) = True
                            End If
                        End If
                        If Importe_Haber_Contabilidad(i) <> 0 And Procesado_Contab(j) = False Then
                            If Importe_Haber_Contabilidad(i) = Importe_Haber_Contabilidad(j) Then
                                Impnt2(i) += 1
                                Import2(i) = Importe_Haber_Contabilidad(i)
                                Procesado_Contab(j) = True
                            End If
                        End If
                    Next j
                    Procesado_Contab(i) = True
                Next i

                'Texto de Cabecera con Nombre de Cuenta
                Datos1.Append("*" & vbTab & "CC: " & Ccc_bco & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "Cuenta: " & Cta & " " & GetTituloCuenta(Cta) & vbCr)
                Datos1.Append("_" & vbCr)

                For i = 1 To Contador_Q43
                    If Imp3(i) > 0 Then

                        For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                            If Imp1(i) = Import2(j) Then
                                If Imp3(i) <> Impnt2(j) Then
                                    For k = 1 To Contador_Q43 'Recorre el FICHERO EXTRACTO BANCARIO
                                        If Imp1(i) = Importe_Debe_Q43(k) Then

                                            Datos1.Append(Fecha_Operacion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Descripcion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Debe_Q43(k) & vbTab)
                                            For l As Integer = 1 To 6
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next l

                                            Datos1.Append(vbCr)
                                        End If
                                    Next k

                                    For l = 1 To Contador_Contab
                                        If Imp1(i) = Importe_Haber_Contabilidad(l) Then

                                            For k1 As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next k1

                                            Datos1.Append(Concepto_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(Factura_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(Documento_Contabilidad(l)) : Datos1.Append(vbTab)
                                            Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Haber_Contabilidad(l))

                                            Datos1.Append(vbCr)
                                        End If
                                    Next l
                                End If

                            End If
                        Next j
                    End If
                Next i

                For i = 1 To Contador_Q43
                    If Imp4(i) > 0 Then
                        For j = 1 To Contador_Contab 'Recorre el ARCHIVO CONTABILIDAD
                            If Imp2(i) = Import1(j) Then
                                If Imp4(i) <> Impnt1(j) Then
                                    For k = 1 To Contador_Q43 'Recorre el FICHERO EXTRACTO BANCARIO
                                        If Imp2(i) = Importe_Haber_Q43(k) Then

                                            Datos1.Append(Fecha_Operacion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(Descripcion_Q43(k)) : Datos1.Append(vbTab)
                                            Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Datos1.Append(Importe_Haber_Q43(k) & vbTab)
                                            For l As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next l

                                            Datos1.Append(vbCr)
                                        End If
                                    Next k

                                    For l = 1 To Contador_Contab
                                        If Imp2(i) = Importe_Debe_Contabilidad(l) Then

                                            For k1 As Integer = 1 To 5
                                                Datos1.Append(" ") : Datos1.Append(vbTab)
                                            Next k1

                                            Datos1.Append(Concepto_Contabilidad(l)) : Datos1.Append(vbTab) '1Conc
                                            Datos1.Append(Factura_Contabilidad(l)) : Datos1.Append(vbTab) '2Cta
                                            Datos1.Append(Documento_Contabilidad(l)) : Datos1.Append(vbTab) '3Doc
                                            Datos1.Append(Importe_Debe_Contabilidad(l) & vbTab)  '4DeCc

                                            Datos1.Append(vbCr)
                                        End If
                                    Next l
                                End If
                            End If
                        Next j
                    End If
                Next i

            ' Mode 4 prints the running statement with the same roll-forward opening as Concilia.
            Case 4 'Listado Modo FACILITA
                Datos1.Append("_CC: " & Ccc_bco & "  Archivo: " & Qfich & vbCr)
                Datos1.Append(Dfecha & vbTab) 'Fecha Operación Bancaria
                Datos1.Append("Saldo Apertura..." & vbTab) 'Cód.+Concepto Operación Bancaria
                Datos1.Append(vbTab)


                Datos1.Append(vbTab)

                Datos1.Append(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos & vbCr) 'Impte.C. Bancaria

                Dim BBBB As Double
                BBBB = Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos
                For i = 1 To Contador_Q43

                    Datos1.Append(Fecha_Operacion_Q43(i) & vbTab) 'Fecha Operación Bancaria
                    Datos1.Append(Descripcion_Q43(i) & vbTab) 'Cód+Descripcion Operación Bancaria
                    Datos1.Append(Importe_Debe_Q43(i) & vbTab) 'Importe Cuenta Bancaria
                    Datos1.Append(Importe_Haber_Q43(i) & vbTab) 'Importe Cuenta
                    BBBB = BBBB + Importe_Debe_Q43(i) + Importe_Haber_Q43(i)
                    Datos1.Append(BBBB & vbCr)

                Next i

        End Select

        If OpcTitulo = 4 Then
            Return NSMenus.Present("Datos del Archivo Q43", Empresa, C1 & Date.Today.ToShortDateString, "Fecha,Descripción,Cargos,Abonos,Saldo", Datos1.ToString, "0,0,3,3,3", ConfigDir, User, "", "00")
        Else
            Return Datos1.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns the text unchanged unless it holds a character with code below 32. In that case it
    ''' rebuilds the text, replacing every character with code 32 or less by a space, so a tab or
    ''' line break becomes a space.
    ''' </summary>
    Public Function CleanUp(Des As String) As String
        Dim Checkchar As Boolean = False
        For i = 1 To Len(Des)
            If Asc(Mid$(Des, i, 1)) < 32 Then
                Checkchar = True
                Exit For
            End If
        Next i

        If Checkchar Then
            Dim str As New StringBuilder
            For i = 1 To Len(Des)
                If Asc(Mid$(Des, i, 1)) > 32 Then
                    str.Append(Mid$(Des, i, 1))
                Else
                    str.Append(" ")
                End If
            Next
            CleanUp = str.ToString
        Else
            Return Des
        End If
    End Function
    ''' <summary>
    ''' "DEBE" compares bank charges with accounting Haber entries; any other value compares bank
    ''' credits with accounting Debe entries. It counts exact Double matches on each side and
    ''' returns the larger. For example, -50 twice in the bank and three times in the accounts
    ''' returns 3. It reads the arrays filled by the last Concilia or ConciliaExcel call.
    ''' </summary>
    Function Coincidentes(Tipo As String, Monto_Importe As Double) As Integer
        Dim j As Integer = 0
        Dim j1 As Integer = 0
        Dim Num_De As Integer = 0

        If Tipo = "DEBE" Then
            For I As Integer = 1 To Contador_Q43
                If Importe_Debe_Q43(I) = Monto_Importe Then
                    j += 1
                End If
            Next
            For I As Integer = 1 To Contador_Contab
                If Importe_Haber_Contabilidad(I) = Monto_Importe Then
                    j1 += 1
                End If
            Next
            If j1 > j Then
                Coincidentes = j1
                Exit Function
            Else
                Coincidentes = j
                Exit Function
            End If
        Else
            For I As Integer = 1 To Contador_Q43
                If Importe_Haber_Q43(I) = Monto_Importe Then
                    Num_De += 1
                End If
            Next
            For I As Integer = 1 To Contador_Contab
                If Importe_Debe_Contabilidad(I) = Monto_Importe Then
                    j1 += 1
                End If
            Next
            If j1 > Num_De Then
                Coincidentes = j1
                Exit Function
            Else
                Coincidentes = Num_De
                Exit Function
            End If
        End If

    End Function
    ''' <summary>
    ''' Looks the account up by key in PLANC and returns field 2, or "" when BookMark is not
    ''' positive after the seek. The table is opened and closed on every call.
    ''' </summary>
    Function GetTituloCuenta(ByVal Cuenta As String) As String
        Dim Titulo As String = ""
        Dim NewPlanc As New NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(NewPlanc, Empresa, "PLANC", DatosDir)
        With NewPlanc
            Call .SeekKey(Cuenta)
            If .BookMark > 0 Then
                Titulo = .KField(2)
            End If
            Call .CloseDB()
            NewPlanc = Nothing
        End With

        Return Titulo
    End Function
    ''' <summary>
    ''' FINAL: when Hfecha equals the text of GetFFin, sums fields 12 and 13 over indices 0 to 12 of
    ''' the account's PLANC record; otherwise sums EXTRA field 6 over the entries dated up to
    ''' Hfecha. INICIAL works the same way with Dfecha and GetFInicio. The comparisons are plain
    ''' text, so a date written as "1/4/…" instead of "01/04/…" takes the summing path. This uses
    ''' Cuenta, Dfecha and Hfecha, so it must run after Concilia or ConciliaExcel has set them.
    ''' </summary>
    Function Saldo_Contabilidad(ByVal tipo As String, ByVal DatosDir As String) As Double
        Dim SqlQuery As String = ""
        Dim Total As Double
        Dim k As Integer
        If tipo = "FINAL" Then
            If Hfecha = GetFFin(DatosDir) Then
                Dim NewPlanc As New NSFile("", "", False)
                MainMenu.SharedSubs.OpenTable(NewPlanc, Empresa, "PLANC", DatosDir)

                Call NewPlanc.SeekKey(Cuenta)
                If NewPlanc.BookMark > 0 Then
                    For k = 0 To 12
                        Total += cCDbl(NewPlanc.KField(12, k)) + cCDbl(NewPlanc.KField(13, k))
                    Next k
                Else
                    Total = 0
                End If
                Call NewPlanc.CloseDB()
                Return Total
            Else
                SqlQuery = "Cuenta = " & Cuenta & " and   Fecha <= " & Hfecha
            End If
        Else
            If Dfecha = GetFInicio(DatosDir) Then
                Dim NewPlanc As New NSFile("", "", False)
                MainMenu.SharedSubs.OpenTable(NewPlanc, Empresa, "PLANC", DatosDir)
                Call NewPlanc.SeekKey(Cuenta)
                If NewPlanc.BookMark > 0 Then
                    ' At year start the opening uses only index 0 of both fields.
                    Total = cCDbl(NewPlanc.KField(12, 0)) + cCDbl(NewPlanc.KField(13, 0))
                Else
                    Total = 0
                End If
                Call NewPlanc.CloseDB()
                Return Total
            Else
                ' Strictly before Dfecha, so the opening balance leaves out entries dated on the
                ' first day of the range.
                SqlQuery = "Cuenta = " & Cuenta & " and   Fecha < " & Dfecha
            End If
        End If

        Dim newcontab As New NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(newcontab, Empresa, "EXTRA", DatosDir)
        newcontab.Filter(SqlQuery)
        ' The balance is the sum of field 6 over the filtered entries, with no diary excluded,
        ' unlike the entries loaded for matching.
        Total = newcontab.sum(newcontab.GetKeyField(6))
        newcontab.CloseDB()

        Saldo_Contabilidad = Total

    End Function

    ''' <summary>
    ''' Merges two Q43 files into archivo1. It reads both into the shared Arreglo, builds one header
    ''' covering both periods, drops second-file lines already present in the first, sorts the
    ''' movements by date and rewrites archivo1. It always returns "".
    ''' </summary>
    Function Unir_Q43(ByVal archivo1 As String, ByVal archivo2 As String) As String
        'archivo1 -- Añadir al final el archivo 2

        Dim archivo = New FileStream(archivo1, FileMode.Open)

        Dim objReader = New StreamReader(archivo)

        Dim Itm = objReader.ReadLine
        Dim linea11 As String = ""
        Dim Clave As String = ""
        Dim linea22 As String = ""
        Dim linea33 As String = ""
        Dim Ctaextr As String = ""
        Dim Ciclo As Integer = 0
        Dim Ciclo2 As Integer = 0
        Dim fecha11, fecha111, pan111, linea111 As String
        Dim ClaveArr As Integer
        Dim i1, j As Integer
        'Bucle para Agrupar por Fecha
        Do While Itm <> Nothing

            ' The buffer is grown to ten slots beyond each new line, so first-file lines sit at
            ' indices 0 to Ciclo-1. Only the last type 11 line read is kept as that file's header.
            ReDim Preserve Arreglo(Ciclo + 10)
            Arreglo(Ciclo).Linea1 = Itm
            If Left(Itm, 2) = "11" Then
                linea22 = Itm
                Clave = Mid(linea22, 34, 14)
            End If
            If Left(Itm, 2) = "22" Then
                ' The movement date comes from characters 11-16 in yyMMdd order, as in Concilia.
                Arreglo(Ciclo).Fecha1 = CDate(Mid(Itm, 15, 2) & "/" & Mid(Itm, 13, 2) & "/" & Mid(Itm, 11, 2))
            End If
            Itm = objReader.ReadLine
            Ciclo = Ciclo + 1
        Loop
        archivo.Close() : objReader.Close()


        Dim Fecha_Inicio2 As String = Format(CDate(Mid(linea22, 25, 2) & "/" & Mid(linea22, 23, 2) & "/" & Mid(linea22, 21, 2)), "d")

        Dim Fecha_Fin2 As String = Format(CDate(Mid(linea22, 31, 2) & "/" & Mid(linea22, 29, 2) & "/" & Mid(linea22, 27, 2)), "d")

        'Bucle para Agrupar por Fecha
        archivo = New FileStream(archivo2, FileMode.Open)
        objReader = New StreamReader(archivo)

        Itm = objReader.ReadLine
        Do While Itm <> Nothing

            ' Second-file lines go into Linea2 of the same slots, starting again at 0, next to the
            ' first file's lines. Each one starts as kept.
            Arreglo(Ciclo2).Pasa = True
            Arreglo(Ciclo2).Linea2 = Itm
            If Left(Itm, 2) = "11" Then
                linea33 = Itm
                linea11 = Mid(linea33, 34, 14)
            End If
            If Left(Itm, 2) = "22" Then
                Arreglo(Ciclo2).Fecha2 = CDate(Mid(Itm, 15, 2) & "/" & Mid(Itm, 13, 2) & "/" & Mid(Itm, 11, 2))
            End If

            Itm = objReader.ReadLine
            Ciclo2 = Ciclo2 + 1
        Loop
        archivo.Close() : objReader.Close()

        Dim Fecha_Inicio1 As String = Format(CDate(Mid(linea33, 25, 2) & "/" & Mid(linea33, 23, 2) & "/" & Mid(linea33, 21, 2)), "d")
        Dim Fecha_Fin1 As String = Format(CDate(Mid(linea33, 31, 2) & "/" & Mid(linea33, 29, 2) & "/" & Mid(linea33, 27, 2)), "d")

        'Damos Valores a la Cabecera
        If CDate(Fecha_Inicio2) <= CDate(Fecha_Inicio1) Then
            fecha11 = Mid(linea22, 21, 6) : linea111 = Clave : pan111 = Mid(linea22, 33, 1)
        Else
            fecha11 = Mid(linea33, 21, 6) : linea111 = linea11 : pan111 = Mid(linea33, 33, 1)
        End If
        If CDate(Fecha_Fin2) <= CDate(Fecha_Fin1) Then
            fecha111 = Mid(linea33, 27, 6)
        Else
            fecha111 = Mid(linea22, 27, 6)
        End If
        Ctaextr = Mid(linea22, 1, 20) & fecha11 & fecha111 & pan111 & linea111 & Mid(linea22, 48, 30)

        'Cargamos las Fechas en la variable linea3 para ordenarlo por FECHA
        'Doble For por la CUENTA
        ClaveArr = 0
        ' A second-file line equal to a first-file line, ignoring outer spaces, is dropped when
        ' that first-file line is a type 22. A type 23 line is dropped when its Arr2 equals the
        ' ClaveArr taken at the last dropped 22.
        Dim Id1 As Integer = Ciclo
        For i1 = 0 To Id1
            Dim Texto1 As String = Trim(Arreglo(i1).Linea1)
            Dim Id2 As Integer = Ciclo2
            For j = 1 To Id2
                Dim Texto2 As String = Trim(Arreglo(j).Linea2)
                If Texto1 = Texto2 Then
                    If Left(Arreglo(i1).Linea1, 2) = "22" Then
                        Arreglo(j).Pasa = False
                        ClaveArr = Arreglo(j).Arr2
                    End If
                    If Left(Arreglo(j).Linea2, 2) = "23" Then
                        If Arreglo(j).Arr2 = ClaveArr Then
                            Arreglo(j).Pasa = False
                        End If
                    End If
                End If
            Next j
        Next i1

        ' The first file's type 22 lines become output lines with their dates. Each type 23 line
        ' is stored as Linea33 of the slot before it, so a 23 directly after its 22 moves with
        ' that movement during the sort.
        For i1 = 1 To Ciclo
            If Left(Arreglo(i1).Linea1, 2) = "22" Or Left(Arreglo(i1).Linea1, 2) = "23" Then
                If Left(Arreglo(i1).Linea1, 2) = "22" Then
                    Arreglo(i1).Linea3 = Arreglo(i1).Linea1
                    Arreglo(i1).Fecha3 = Arreglo(i1).Fecha1
                    Arreglo(i1).Arr1 = i1
                End If
                If i1 < Ciclo Then
                    If Left(Arreglo(i1).Linea1, 2) = "23" Then
                        Arreglo(i1 - 1).Linea33 = Arreglo(i1).Linea1
                    End If
                End If
            End If
        Next i1
        ' Kept second-file lines are appended after the first file's slots; i1 carries on from
        ' where the previous loop left it.
        For j = 1 To Ciclo2
            If Arreglo(j).Pasa = True Then
                If Left(Arreglo(j).Linea2, 2) = "22" Or Left(Arreglo(j).Linea2, 2) = "23" Then
                    i1 += 1
                    If Left(Arreglo(j).Linea2, 2) = "22" Then
                        Arreglo(i1).Linea3 = Arreglo(j).Linea2
                        Arreglo(i1).Fecha3 = Arreglo(j).Fecha2
                    End If
                End If
                If j < i1 Then
                    If Arreglo(j - 1).Pasa = True Then
                        If Left(Arreglo(j).Linea2, 2) = "23" Then
                            Arreglo(i1 - 1).Linea33 = Arreglo(j).Linea2
                        End If
                    End If
                End If
            End If
        Next j

        ' The rewritten file is UTF-8: the merged header first, then, in date order, each movement
        ' followed by its attached concept line.
        Dim archivoo As FileStream = File.OpenWrite(archivo1)
        Dim escritor As StreamWriter = New StreamWriter(archivoo, System.Text.Encoding.UTF8)
        Dim Ref As Comparar_Fecha_Q43 = New Comparar_Fecha_Q43() ' Instanciar el Objeto de la Clase que implemente IComparer
        ' Unused slots keep the default date and empty lines, so they sort first and write
        ' nothing. Array.Sort does not preserve the order of items with equal dates.
        Array.Sort(Arreglo, Ref) ' Ordenar el Array con propio objeto Comparador
        escritor.WriteLine(Ctaextr)
        For i1 = 1 To UBound(Arreglo)
            If Left(Arreglo(i1).Linea3, 2) = "22" Then
                escritor.WriteLine(Arreglo(i1).Linea3)
            End If
            If Left(Arreglo(i1).Linea33, 2) = "23" Then
                escritor.WriteLine(Arreglo(i1).Linea33)
            End If
        Next
        escritor.Close()
        ' ReDim without Preserve discards every element, so the next merge starts from empty
        ' slots.
        ReDim Arreglo(UBound(Arreglo) + 1)
        Return ""
    End Function
    ''' <summary>
    ''' Orders merge slots by Fecha3 only; equal dates compare as 0.
    ''' </summary>
    Public Class Comparar_Fecha_Q43 : Implements IComparer
        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare
            If (DirectCast(x, Arreglo_Q43)).Fecha3 < (DirectCast(y, Arreglo_Q43)).Fecha3 Then
                Return -1
            ElseIf (DirectCast(x, Arreglo_Q43)).Fecha3 > (DirectCast(y, Arreglo_Q43)).Fecha3 Then
                Return 1
            Else
                Return 0
            End If
        End Function
    End Class
    'Funciones comunes
    Public Function GetFInicio(ByVal DatosDir As String) As String
        ' Builds the fiscal year start as "01/" plus the Apertura month plus "/" plus the Año
        ' setting. The text test mes >= "01" holds for any two-digit month, while an empty or
        ' lower value falls back to January.
        Dim mes As String = GetTotal("Apertura", DatosDir, Empresa)
        If mes >= "01" Then
            GetFInicio = "01/" & mes & "/" & GetTotal("Año", DatosDir, Empresa)
        Else
            GetFInicio = "01/01/" & GetTotal("Año", DatosDir, Empresa)
        End If
    End Function
    Public Function GetFFin(ByVal DatosDir As String) As String
        ' When the opening month is after January, the year ends on the last day of the previous
        ' month of the following year: Apertura "07" with Año Y gives getlastday(6, Y+1) & "/06/"
        ' & (Y+1). Otherwise the end is "31/12/" plus Año. Format "00" keeps every digit of a
        ' four-digit year.
        Dim año As String = GetTotal("Año", DatosDir, Empresa)
        Dim NMes As String = GetTotal("Apertura", DatosDir, Empresa)
        If NMes > "01" Then
            Dim ult As String = Format(CInt(NMes) - 1, "00")
            Dim pri As String = Format(CInt(año) + 1, "00")
            GetFFin = getlastday(CInt(ult), CInt(pri)) & "/" & ult & "/" & pri
        Else
            GetFFin = "31/12/" & año
        End If
    End Function
End Class
