Imports System.Xml
Imports NSFileControl4
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Path

Partial Friend Class ObviNor

    'Regresa el contenido de FileName como String.
    Public Function ReadProgress(ByVal FileName As String) As String
        Dim F As Integer = FreeFile()
        FileOpen(F, FileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        Dim X As String = Space(LOF(F))
        FileGet(F, X)
        FileClose(F)
        Return X.Trim
    End Function


    'Reemplaza el Valor de <Name></Name> en XML con NewValue.
    Private Function XMLReplace(ByVal XML As String, ByVal Name As String, ByVal NewValue As String) As String

        Dim Ind1 As Integer = XML.IndexOf("<" & Name & ">")
        Dim Ind2 As Integer = XML.IndexOf("</" & Name & ">")
        If Ind1 < 0 Or Ind2 < 1 Then Return XML
        Return XML.Substring(0, Ind1 + 1) & Name & ">" + NewValue + XML.Substring(Ind2)
    End Function

    'Cambia el titulo de una cuenta
    'Formato: Cuenta,Titulo[,Tabla]

    Private Function ModificarTitulo(ByVal Cuenta As String, ByVal Empresa As String) As String
        Dim ret As String = "OK"
        Dim Tabla As String = "PLANC"
        Dim p() As String = Split(Cuenta, ",")
        Dim Cta As String = p(0).Trim
        Dim NombreCuenta As String = p(1).Trim
        If UBound(p) > 1 Then Tabla = p(2)
        Dim fp As New NSFile("", "", False)
        OpenTable(fp, Empresa, Tabla)
        fp.SeekKey(Cta, NSFile.SeekEnum.adseekfirsteq)
        If fp.BookMark > 0 Then
            fp.Edit()
            fp.KField(2) = NombreCuenta
            fp.Update()
        Else
            ret = "ERROR Cuenta no encontrada"
        End If
        fp.CloseDB()

        Return ret
    End Function

    'Recibe FileName | Carpeta | Zip (1/0)
    Private Function SetupDownload(ByVal Valores As String) As String
        Dim FName, DestFile, SubCarpeta, Path As String
        Path = ""
        Dim p() As String = Split(Valores, "|")
        If UBound(p) < 2 Then
            Return "ERROR: Parametros=FileName|Carpeta|Zip (1/0)"
        End If
        'p(1) es el nombre de la carpeta base
        Select Case p(1)
            Case "MODELODIR"
                Path = ModeloDir()
            Case Else
                Return "ERROR:" & p(1) & " NO EXISTE"
        End Select
        FName = GetSafeChildPath(Path, p(0))
        If FName = "" Then Return "ERROR: Ruta no válida"

        SubCarpeta = IO.Path.GetFileName(FName)
        CleanDownloadDir()
        If IO.File.Exists(FName) Then
            If p(2) = "1" Then
                DestFile = AppPath & "\" & DownLoadDir() & "\" & SubCarpeta & ".zip"
                If IO.File.Exists(DestFile) Then IO.File.Delete(DestFile)
                CreateZipFromSingleFile(FName, DestFile)
                Return (DownLoadDir() & "\" & SubCarpeta & ".zip").Replace("\", "/")
            Else
                DestFile = AppPath & "\" & DownLoadDir() & "\" & SubCarpeta
                IO.File.Copy(FName, DestFile, True)
                Return (DownLoadDir() & "\" & SubCarpeta).Replace("\", "/")
            End If
        ElseIf IO.Directory.Exists(FName) Then
            DestFile = AppPath & "\" & DownLoadDir() & "\" & SubCarpeta & ".zip"
            If IO.File.Exists(DestFile) Then IO.File.Delete(DestFile)
            IO.Compression.ZipFile.CreateFromDirectory(FName, DestFile)
            Return (DownLoadDir() & "\" & SubCarpeta & ".zip").Replace("\", "/")
        Else
            Return "ERROR:" & FName & " NO EXISTE"
        End If

    End Function
    'Crea un XmlTextReader a partir de una cadena de texto
    Private Function CreateSafeXmlTextReader(XmlText As String) As XmlTextReader
        Dim StringRdr As New StringReader(XmlText)
        Dim reader As New XmlTextReader(StringRdr)

        reader.DtdProcessing = DtdProcessing.Prohibit
        reader.XmlResolver = Nothing
        Return reader
    End Function
    'Carga un XmlDocument a partir de Texto
    Private Function LoadSafeXmlDocument(ByVal XmlText As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing

        Using reader As XmlTextReader = CreateSafeXmlTextReader(XmlText)
            doc.Load(reader)
        End Using

        Return doc
    End Function
    ' Devuelve la ruta completa de UN NODO HIJO de un nodo padre.
    ' ChildPath debe ser relativo
    Private Function GetSafeChildPath(RootPath As String, ChildPath As String) As String

        If String.IsNullOrWhiteSpace(RootPath) OrElse IsNothing(ChildPath) Then Return ""

        Try

            ' Normalizar raíz (siempre termina en separador)
            Dim normalizedRoot As String = Path.GetFullPath(RootPath)
            If Not normalizedRoot.EndsWith(Path.DirectorySeparatorChar) Then
                normalizedRoot &= Path.DirectorySeparatorChar
            End If

            ' Convertir separadores tipo web
            Dim safeRelative As String = ChildPath.Replace("/", "\")

            ' Validar caracteres inválidos
            If safeRelative.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
                Return ""
            End If

            ' Combinar y normalizar
            Dim fullPath As String = Path.GetFullPath(Path.Combine(normalizedRoot, safeRelative))

            ' Validar que sigue dentro de la raíz
            If Not fullPath _
            .StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then _
            Return ""

            ' In the "\" form the rest of the program builds and tests for.
            Return fullPath.Replace(Path.DirectorySeparatorChar, "\"c)

        Catch

            Return ""

        End Try

    End Function
    ' Verifica si el nombre de archivo es seguro (sin rutas, sin separadores)
    Private Function IsSafeFileName(FileName As String) As Boolean

        If String.IsNullOrWhiteSpace(FileName) Then Return False

        ' No debe contener rutas
        If FileName.Contains("\") OrElse FileName.Contains("/") Then Return False

        ' No permitir ".."
        If FileName = "." OrElse FileName = ".." Then Return False

        ' No caracteres inválidos
        If FileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False

        ' Debe ser exactamente el nombre del archivo
        Return Path.GetFileName(FileName) = FileName

    End Function
    ' Permite hacer un zip con solo 1 archivo
    Private Sub CreateZipFromSingleFile(SourceFile As String, ZipFileName As String)

        ' Carpeta temporal segura
        Dim tempDir As String = Combine(GetDirectoryName(ZipFileName), Guid.NewGuid().ToString("N"))

        Try
            Directory.CreateDirectory(tempDir)

            ' Copiar archivo manteniendo su nombre original
            File.Copy(SourceFile, Combine(tempDir, GetFileName(SourceFile)), True)

            ' Crear el ZIP con solo ese contenido
            ZipFile.CreateFromDirectory(tempDir, ZipFileName)

        Finally
            If Directory.Exists(tempDir) Then
                Directory.Delete(tempDir, True)
            End If
        End Try

    End Sub
    ' Extrae archivo zip en CARPETA protegido
    Private Function SafeExtractZip(ArchiveFile As String, DestinationDir As String) As String

        Try

            Dim rootPath As String = Path.GetFullPath(DestinationDir)

            If Not rootPath.EndsWith(Path.DirectorySeparatorChar) Then
                rootPath &= Path.DirectorySeparatorChar
            End If

            Directory.CreateDirectory(rootPath)

            Using archive As ZipArchive = ZipFile.OpenRead(ArchiveFile)

                For Each entry As ZipArchiveEntry In archive.Entries

                    If entry.FullName = "" Then Continue For

                    Dim entryPath As String = GetSafeChildPath(rootPath, entry.FullName)
                    If entryPath = "" Then Return "ERROR: Archivo ZIP contiene rutas no válidas"

                    If entry.FullName.EndsWith("/") OrElse entry.FullName.EndsWith("\") Then
                        Directory.CreateDirectory(entryPath)
                    Else
                        Directory.CreateDirectory(GetDirectoryName(entryPath))
                        If File.Exists(entryPath) Then Return "ERROR: Archivo ZIP contiene archivos duplicados o ya existentes"
                        Using entryStream As Stream = entry.Open()
                            Using outStream As FileStream = File.Create(entryPath)
                                entryStream.CopyTo(outStream)
                            End Using
                        End Using
                    End If

                Next
            End Using

            Return ""

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try

    End Function
    'Busca la cuenta de contrapartida, en caso
    'de no existir, regresa "".
    'Formato: Cuenta[,Concepto]
    Private Function GetContrapartida(ByVal Valor As String, ByVal Empresa As String) As String
        Dim p() As String = Split(Valor, ",")
        Dim Cuenta As String = p(0)
        Dim Concepto As String = If(UBound(p) > 0, p(1).ToUpper, "")
        Dim Ret As String = ""
        Dim fp As New NSFile("", "", False)
        Dim Extra As String
        If Concepto = "" Then
            Extra = ""
        Else
            Extra = " and CONCEPTO=" & UCase(Concepto)
        End If
        OpenTable(fp, Empresa, "CPTDA")
        With fp
            .Filter("CUENTA=" & Cuenta & Extra)
            If .RecordCount > 0 Then
                Ret = .KField(2)
            End If
            .CloseDB()
        End With
        Return Ret
    End Function
    'Guarda una Contrapartida
    'Formato Cuenta[,Concepto],Contrapartida
    Private Function SaveContrapartida(ByVal Valores As String, ByVal Empresa As String) As String
        Dim p() As String = Split(Valores, ",")
        Dim Cuenta As String = p(0)
        Dim Concepto As String = If(UBound(p) > 1, p(1).ToUpper, "")
        Dim Contrapartida As String = If(UBound(p) > 1, p(2), p(1))
        Dim fp As New NSFile("", "", False)
        Dim Extra As String
        If Concepto = "" Then
            Extra = ""
        Else
            Extra = " and CONCEPTO=" & UCase(Concepto)
        End If
        Try
            OpenTable(fp, Empresa, "CPTDA")
            With fp
                .Filter("CUENTA=" & Cuenta & Extra)
                If .RecordCount > 0 Then
                    If Contrapartida <> .KField(2) Then
                        .Edit()
                        .KField(2) = Contrapartida
                        .Update()
                    End If
                Else
                    .AddNew()
                    .KField(1) = Cuenta
                    .KField(2) = Contrapartida
                    .KField(3) = Concepto
                    .Update()
                End If
                .CloseDB()
            End With
        Catch ex As Exception
            Return "ERROR: " & ex.ToString
        End Try
        Return ""
    End Function
    'Muestra el PDF guardado en la Base de Datos
    Private Function ShowPDF2(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim Valor As String = RDR.Value
        Dim Tabla As String = GetEmpresa(RDR)
        Dim FileName As String = ""
        If IsNumeric(Valor) Then
            Using fp2 As New NSFile(GetDBPath(Tabla, "Extra"), System.Reflection.Assembly.GetExecutingAssembly, False)
                fp2.BookMark = CInt(Valor)
                FileName = CFECHA(fp2.KField(1)) & fp2.KField(3) & fp2.KField(2) & ".pdf"
            End Using
            Dim Origen As String = GetSafeChildPath(GetSafeChildPath(DatosDir(""), Tabla), FileName)
            Dim ArchivoPDF As String = GetSafeChildPath(SvrMapPath() & "\" & DownLoadDir(), FileName)
            If Origen <> "" AndAlso ArchivoPDF <> "" AndAlso IO.File.Exists(Origen) Then
                FileCopy(Origen, ArchivoPDF)
                ShowPDF2 = DownLoadDir() & "/" & FileName
            Else
                Return "Error:PDF No existe"
            End If
        Else
            Return "Error: Bookmark"
        End If
    End Function

    'Copia un archivo PDF a la carpeta de descarga y regresa su ruta
    Private Function ShowPDF(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim Param As String = RDR.Value
        Dim Empresa As String = ""

        If Param.Contains("&") Then
            Empresa = Param.Substring(Param.IndexOf("=") + 1)
            Param = Param.Substring(0, Param.IndexOf("&"))
        End If


        If Empresa = "" Then
            Do While RDR.Read
                If RDR.NodeType = XmlNodeType.Element Then
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                            Exit Do
                    End Select
                End If
            Loop
        End If

        CleanDownloadDir()
        FreeFile()

        Dim ArchivoPDF As String = GetSafeChildPath(SvrMapPath() & "\" & DownLoadDir(), Param)
        Dim Origen As String = GetSafeChildPath(GetSafeChildPath(DatosDir(""), Empresa), Param)
        If ArchivoPDF = "" OrElse Origen = "" Then Return ""

        If Not IO.File.Exists(Origen) Then Return ""

        FileCopy(Origen, ArchivoPDF)
        ShowPDF = DownLoadDir() & "/" & Param
    End Function
    'Limpia el directorio Download
    Private Sub CleanDownloadDir()

        Dim Carp As String = SvrMapPath() & "\" & DownLoadDir() & "\"
        If Not Directory.Exists(Carp) Then
            Directory.CreateDirectory(Carp)
        End If
        Try
            Dim fsa As String = Dir(Carp & "*.*")
            Dim nw As Date = Now
            Do While Len(fsa) > 0
                If nw.Subtract(FileDateTime(Carp & fsa)).TotalMinutes > 10 Then IO.File.Delete(Carp & fsa)
                fsa = Dir()
            Loop
        Catch
        End Try
    End Sub
    'Regresa Total en pesos de Total en MONEDA
    Private Function GetTotalX(ByVal rdr As XmlTextReader) As String
        Dim Clave As String = ""
        rdr.Read()
        Dim Empresa As String = rdr.Value
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        EmpName = DatosDir("") & getEmp(rdr) & ".nst"
                    Case "CLAVE"
                        rdr.Read()
                        Clave = Trim(rdr.Value)
                End Select
            End If
        Loop
        If Clave = "" Then Clave = Empresa
        Return GetTotal(Clave, "")
    End Function

    'Guarda un Total en MONEDA
    Private Function PutTotalX(ByVal rdr As XmlTextReader) As String

        Dim Clave As String = ""
        Dim Valor As String = ""
        rdr.Read()
        Dim Empresa As String = rdr.Value
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        EmpName = DatosDir("") & getEmp(rdr) & ".nst"
                    Case "CLAVE"
                        rdr.Read()
                        Clave = Trim(rdr.Value)
                    Case "VALOR"
                        rdr.Read()
                        Valor = Trim(rdr.Value)
                End Select
            End If
        Loop
        If Clave = "" Then Clave = Empresa
        Return PutTotal(Clave, Valor)
    End Function
    Private Function VisuCostos(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim PasaTitulo As String = ""
        Dim PasaCuenta As String = ""
        Do While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        Empresa = getEmp(RDR)
                    Case "CUENTA"
                        RDR.Read()
                        PasaCuenta = Trim(RDR.Value)
                    Case "TITULO"
                        RDR.Read()
                        PasaTitulo = Trim(RDR.Value)
                End Select
            End If
        Loop
        Dim fp As New NSFile("", "", False)
        Dim Texto As System.Text.StringBuilder = New System.Text.StringBuilder()
        OpenTable(fp, Empresa, "Costo")
        With fp
            .Sort("Cuenta")
            .MoveFirst()
            Do While Not .Eof
                If PasaTitulo = "SI" And PasaCuenta = "SI" Then Texto.Append(Encode(.KField(2) & ChrW(160) & .KField(1) & vbCr))
                If PasaTitulo = "SI" And PasaCuenta = "NO" Then Texto.Append(Encode(.KField(2)) & vbCr)
                If PasaTitulo = "NO" And PasaCuenta = "SI" Then Texto.Append(.KField(1) & vbCr)
                .MoveNext(True)
            Loop
            .CloseDB()
        End With
        Return Texto.ToString
    End Function
    Private Function VisuPlan2(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim PasaCuenta As String = ""
        Do While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        Empresa = getEmp(RDR)
                    Case "CUENTA"
                        RDR.Read()
                        PasaCuenta = Trim(RDR.Value)
                    Case "PLAN"
                        RDR.Read()
                End Select
            End If
        Loop
        Dim fp As New NSFile("", "", False)
        Dim Texto As System.Text.StringBuilder = New System.Text.StringBuilder()
        OpenTable(fp, Empresa, "Planc")
        With fp
            .Sort("Cuenta")
            .MoveFirst()
            Do While Not .Eof
                Dim Cta As String = .KField(1)
                Dim Ttl As String = .KField(2)
                If Len(Trim(Ttl)) = 0 Then Ttl = ChrW(160)
                If Trim(Left(.KField(1), Len(Trim(PasaCuenta)))) = Trim(PasaCuenta) Then
                    Texto.Append(Encode(Ttl & " " & Cta) & vbCr)
                End If
                .MoveNext(True)
            Loop
            .CloseDB()
        End With
        Return Texto.ToString
    End Function
    Private Function Visu(ByVal Empresa As String, ByVal Tabla As String) As String
        Dim fp As New NSFile("", "", False)
        Dim vv As String = ""
        Dim Texto As System.Text.StringBuilder = New System.Text.StringBuilder()
        OpenTable(fp, Empresa, Tabla)
        Dim ctr As Integer = 0
        With fp
            .MoveFirst()
            Do While Not .Eof
                If Left(vv, 1) <> Left(.KField(1), 1) Then Texto.Append("_" & vbCr)
                vv = .KField(1)
                If CInt(Val(.KField(3))) = 1 Then Texto.Append("*")
                Texto.Append(.KField(1) & vbTab & .KField(2) & vbCr)
                ctr += 1
                .MoveNext(True)
            Loop
            .CloseDB()
        End With
        Dim h1 As String = "20"
        Select Case Tabla
            Case "COSTO"
                h1 = "36"
        End Select
        If ctr = 0 Then
            Return Present2("Plan Contable", Empresa, DateTime.Today.ToShortDateString, "Observación", "Sin datos que presentar", "0", "exclamacion.png", "")
        Else
            Return Present("Plan Contable", Empresa, Now.ToShortDateString, "Cuenta,Titulo", Texto.ToString, h1 & ",0", "1", "00")
        End If

    End Function

    Private Function DatosAdicionales(ByVal m As Menu) As String
        Dim n As Integer = 10
        Dim i As Integer = 0
        Dim fp As New NSFile("", "", False)
        Dim Texto As System.Text.StringBuilder = New System.Text.StringBuilder()
        'Para mostrar número
        Dim Ordenar As Boolean = m.GetValue(2) = "1"
        OpenTable(fp, m.Empresa, "DATOS")
        fp.Filter("Cuenta >= " & m.GetValue(0) & " AND Cuenta <= " & m.GetValue(1) & " AND Cuenta Like " & Lik(m.GetValue(3)))

        If Ordenar Then
            fp.Sort("NOMBRE")
        Else
            fp.Sort("Cuenta")
        End If
        Dim Regs As Integer = 0
        fp.MoveFirst()
        Do While Not fp.Eof
            For i = 1 To n
                Texto.Append(fp.Fields(i).Trim)
                If i = n Then
                    Texto.Append(vbCrLf)
                Else
                    Texto.Append(vbTab)
                End If
            Next

            Regs += 1
            fp.MoveNext(True)
        Loop
        Dim Titles As String = fp.FieldName(1)
        For i = 2 To n
            Titles += "," & fp.FieldName(i)
        Next
        Dim tyus As String = fp.FieldType(1)
        For i = 2 To n
            tyus += "," & fp.FieldType(i)
        Next
        fp.CloseDB()
        If Regs = 0 Then Return "MSG:No hay datos"
        Return Present("Datos Adicionales", m.Empresa, Now.ToShortDateString, Titles, Texto.ToString, tyus, "", "00")
    End Function
    Private Function VisuPlan(ByVal m As Menu) As String
        Dim fp As New NSFile("", "", False)
        Dim vv As String
        Dim Texto As System.Text.StringBuilder = New System.Text.StringBuilder()
        'Para mostrar número
        Dim Ordenar As Boolean = m.GetValue(2) = "1"
        OpenTable(fp, m.Empresa, "Planc")
        Dim Deriv As String = m.GetValue(0)
        If IsNumeric(Deriv) And m.GetValue(1) = "" Then
            fp.Filter("Cuenta like " & Deriv & "* AND nivel = 0")
        Else
            fp.Filter("Cuenta >= " & m.GetValue(0) & " AND Cuenta <= " & m.GetValue(1) & " AND Cuenta Like " & Lik(m.GetValue(3)))
        End If

        If Ordenar Then
            fp.Sort("TITULO")
        Else
            fp.Sort("Cuenta")
        End If
        vv = fp.KField(1)
        Dim ctr As Integer = 0
        fp.MoveFirst()
        Do While Not fp.Eof
            If Ordenar Then 'Mostar Títulos
                If fp.KField(3) = "0" Then Texto.Append(fp.KField(1) & vbTab & fp.KField(2) & vbCr)
            Else
                If Left(vv, 1) <> Left(fp.KField(1), 1) Then Texto.Append("_" & vbCr)
                vv = fp.KField(1)
                If CInt(Val(fp.KField(3))) = 1 Then Texto.Append("*")
                Texto.Append(fp.KField(1) & vbTab & fp.KField(2) & vbCr)
            End If
            ctr += 1
            fp.MoveNext(True)
        Loop
        fp.CloseDB()
        Return Texto.ToString
    End Function
    'Completa la cuenta con "?" hasta 10 caracteres
    Public Function Lik(ByVal Str As String) As String
        If Len(Trim(Str)) < 10 Then
            For i As Integer = Str.Length + 1 To 10
                Str += "?"
            Next
        End If
        Return Str
    End Function
End Class
