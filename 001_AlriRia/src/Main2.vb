' Packages a data set for download as a zip, reporting progress by overwriting a small text file
' in the config directory that another process can poll. DOWNLOAD rebuilds a temp folder, copies
' the .nst file, the data files chosen by that file's first two characters and, optionally, an
' image folder, then zips the folder into the download directory. Helpers copy folders, pick a
' free "~N" file name and reset two fields in every record of an NSFile. A region rebuilds a
' string from a shifted character encoding, and another loads a whole file into a string.
Imports System.IO
Imports System.IO.Compression
Imports NSFileControl4

Module Main2
    ''' <summary>
    ''' Writes "Progress,Max,Message" at byte 1 followed by 100 spaces; the file is not truncated,
    ''' so the spaces blank out text left by a longer earlier write. Any error is swallowed, so
    ''' progress reporting never stops the caller.
    ''' </summary>
    Public Sub WriteProgress(ByVal Progress As Integer, ByVal Max As Integer, ByVal Message As String, ByVal ConfigDir As String)
        Try
            Dim NumFile As Integer = FreeFile()
            Dim Sempty As String = New String(" ", 100)
            FileOpen(NumFile, ConfigDir & "Progress.txt", OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
            FilePut(NumFile, Progress & "," & Max & "," & Message & Sempty, 1)
            FileClose(NumFile)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads all of Filter.nsf into a string sized to the file's length; errors, such as a missing
    ''' file, go to the caller.
    ''' </summary>
    Function LeerFiltro(ByVal DatosDir As String) As String
        Dim NumFile As Integer = FreeFile()
        FileOpen(NumFile, DatosDir & "Filter.nsf", OpenMode.Binary)
        Dim Text As String = Space(LOF(NumFile))
        FileGet(NumFile, Text, 1)
        FileClose(NumFile)
        Return Text
    End Function

    ''' <summary>
    ''' Returns the web-style path DownLoadDir/ZipName on success; any failure is caught and
    ''' returned as text starting with "ERROR  ", followed by the message and the target path.
    ''' </summary>
    Public Function DOWNLOAD(ByVal Emp As String, ByVal DatosDir As String, ByVal DownLoadDir As String, ByVal AppPath As String, ByVal ConImagenes As Boolean, ByVal ConfigDir As String) As String
        Dim SalDir As String = ""
        Dim TempDir As String = ConfigDir & "Temp\"
        Dim ZipName As String
        Try
            Dim Fichero As String
            WriteProgress(0, 100, "Iniciando", ConfigDir)
            ' The temp folder is wiped and recreated, so the zip holds only files from this run.
            If Directory.Exists(TempDir) Then
                Directory.Delete(TempDir, True)
            End If
            Directory.CreateDirectory(TempDir)
            Dim NumFile As Integer = FreeFile()
            ' The first two characters of the .nst file become the suffix in the file pattern
            ' below, e.g. "01" gives "?????01.*".
            Dim Ext As String = Space(2)
            Fichero = DatosDir & Emp & ".nst"
            FileOpen(NumFile, Fichero, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            FileGet(NumFile, Ext, 1)
            FileClose(NumFile)
            WriteProgress(10, 100, "Preparando copia", ConfigDir)
            Dim Count As Integer = 0
            Dim Tot As Integer = 0
            FileCopy(Fichero, TempDir & Emp & ".nst")
            ' Errors while copying data files or images are passed on to the outer handler, so no
            ' zip is built from partial data.
            Try
                Dim Di As New DirectoryInfo(DatosDir)
                ' Tot makes the per-file progress run as Count of Tot instead of the usual 0–100
                ' scale.
                Tot = Di.GetFiles("?????" & Ext & ".*").Length
                For Each F As FileInfo In Di.GetFiles("?????" & Ext & ".*")
                    FileCopy(F.FullName, TempDir & F.Name)
                    Count = 1 + Count
                    WriteProgress(Count, Tot, "Preparando copia", ConfigDir)
                Next
                WriteProgress(30, 100, "Preparando Imagenes", ConfigDir)
                If ConImagenes Then
                    If Directory.Exists(DatosDir & Emp) Then CopyDirectory(DatosDir & Emp, TempDir & Emp)
                End If
                WriteProgress(50, 100, "Comprimiendo en zip", ConfigDir)
            Catch ex As Exception
                Throw
            End Try
            ' Commas and dots in Emp become spaces, e.g. "A.B,C" gives "A B C.zip".
            ZipName = Emp.Replace(",", " ").Replace(".", " ") & ".zip"
            SalDir = AppPath & "\" & DownLoadDir & "\" & ZipName
            If File.Exists(SalDir) Then
                File.Delete(SalDir)
            End If
            ' CreateFromDirectory fails if the zip already exists, hence the delete above; the
            ' archive holds the temp folder's contents without the folder itself.
            ZipFile.CreateFromDirectory(TempDir, SalDir)
            ' Progress (0,0,"FINISH") marks completion for whoever reads Progress.txt.
            WriteProgress(0, 0, "FINISH", ConfigDir)
            Return DownLoadDir & "/" & ZipName
        Catch ex As Exception
            WriteProgress(50, 100, ex.Message, ConfigDir)
            Return "ERROR  " & ex.Message & "<BR>" & SalDir
        End Try

    End Function

    ''' <summary>
    ''' Copies recursively, merging into an existing destination and overwriting files of the same
    ''' name.
    ''' </summary>
    Sub CopyDirectory(ByVal sourceDir As String, ByVal destDir As String, Optional ByVal copySubDirs As Boolean = True)
        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDir)
        ' Check Source Directory Exists
        If Not dir.Exists Then
            Throw New DirectoryNotFoundException("Source directory does not exist: " & sourceDir)
        End If
        ' Create Destination Directory
        If Not Directory.Exists(destDir) Then
            Directory.CreateDirectory(destDir)
        End If
        ' Copy Files
        For Each file As FileInfo In dir.GetFiles()
            Dim targetFilePath As String = Path.Combine(destDir, file.Name)
            file.CopyTo(targetFilePath, True)
        Next
        'Process Sub Directories
        If copySubDirs Then
            For Each subDir As DirectoryInfo In dir.GetDirectories
                Dim newDestDir As String = Path.Combine(destDir, subDir.Name)
                CopyDirectory(subDir.FullName, newDestDir, copySubDirs)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns FName unchanged if it is free in Ddir, else the first free "~1", "~2"… variant.
    ''' </summary>
    Public Function GetNextName(ByVal Ddir As String, ByVal FName As String) As String
        Dim RES As String = FName
        Dim I As Integer
        Do While IO.File.Exists(Ddir & RES)
            I = I + 1
            ' The suffix is always built from FName, so "A.nst" tries "A~1.nst", "A~2.nst" and so
            ' on. FName must contain ".NST" in any case.
            RES = Left(FName, InStr(UCase(FName), ".NST") - 1) & "~" & I & ".nst"
        Loop
        Return RES
    End Function

    ''' <summary>
    ''' Returns False only when the source is missing; subfolders are copied before files. Each
    ''' subfolder's destination is built by cutting the SourceDir prefix off its full path, e.g.
    ''' "C:\A\B" under "C:\A" becomes DestDir &amp; "\B".
    ''' </summary>
    Public Function CopyDir(ByVal SourceDir As String, ByVal DestDir As String) As Boolean
        'Copiar Directorio
        Dim DIS As String()
        Dim DI As String
        Dim DD As String
        Dim FI As IO.FileInfo()
        Dim F As IO.FileInfo

        If IO.Directory.Exists(SourceDir) = False Then Return False
        DIS = IO.Directory.GetDirectories(SourceDir)

        If IO.Directory.Exists(DestDir) = False Then
            IO.Directory.CreateDirectory(DestDir)
        End If

        For Each DI In DIS
            DD = DestDir & Mid(DI, Len(SourceDir) + 1)
            CopyDir(DI, DD)
        Next

        'copy file
        FI = (New IO.DirectoryInfo(SourceDir)).GetFiles
        If FI.Length > 0 Then
            For Each F In FI
                FileCopy(SourceDir & "\" & F.Name, DestDir & "\" & F.Name)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Walks every record from the first, setting field rows 12 and 13, subscripts 0 through 14, to
    ''' "0" inside an Edit/Update pair; returns "".
    ''' </summary>
    Function ZeroPlan(ByVal plan As NSFile) As String
        Dim j As Integer
        With plan
            .MoveFirst()
            Do While Not plan.Eof
                .Edit()
                For j = 0 To 14
                    plan.KField(12, j) = "0"
                    plan.KField(13, j) = "0"
                Next
                .Update()
                .MoveNext(True)
            Loop
        End With
        Return ""
    End Function

#Region "Keys"
    ''' <summary>
    ''' Inverse of GetAscVal: 1–10 give "0"–"9", 11–36 give "A"–"Z" and 37–62 give "a"–"z", e.g. 11
    ''' gives Chr(65) "A"; any other value gives Chr(0).
    ''' </summary>
    Private Function GetLetter(ByRef AscVal As Integer) As String
        Select Case AscVal
            Case 1 To 10 : Return Chr(AscVal + 47)
            Case 11 To 36 : Return Chr(AscVal + 54)
            Case 37 To 62 : Return Chr(AscVal + 60)
        End Select
        Return Chr(0)

    End Function
    ''' <summary>
    ''' Asc looks only at the first character; characters outside 0-9, A-Z and a-z raise error
    ''' 50000.
    ''' </summary>
    Private Function GetAscVal(ByRef Letra As String) As Integer
        Select Case Letra.Length
            Case 0 : Return 0
        End Select
        Dim Val As Integer = Asc(Letra)
        Select Case Val
            Case 48 To 57   ' 0-9
                Return Val - 47
            Case 65 To 90   ' A-Z
                Return Val - 54
            Case 97 To 122  'a - z
                Return Val - 60
        End Select
        Err.Raise(50000, , Letra & "  not valid")
        Return 0

    End Function
    ''' <summary>
    ''' Splits the text into a first half, one middle key character and the rest, e.g. length 7
    ''' gives halves of chars 1–3 and 5–7 with char 4 as key. Each output character comes from one
    ''' character of each half.
    ''' </summary>
    Public Function UnKripto(ByVal Texto As String) As String
        Dim iShift As Integer
        Dim PasINIC As Boolean = True  ' Antes con True deben de ir los datos del paciente
        Dim Loc As String = ""
        ' Si el texto está vacío, fuera
        If Len(Trim(Texto)) = 0 Then
            Return ""
        End If
        ' Text starting with Chr(0), as in blank binary-padded fields, counts as empty.
        If Asc(Texto) = 0 Then
            Return ""
        End If

        ' Obtiene los datos clave
        Dim Longitud As Integer = Len(Texto) \ 2
        Dim Vector1 As String = ""
        Dim Vector2 As String = ""
        Dim Key As String = Mid(Texto, Longitud + 1, 1)
        Vector1 = Left(Texto, Longitud)
        Vector2 = Mid(Texto, Longitud + 2)
        ' Datos Clave
        Dim Dato1 As Boolean = False
        ' The key's parity sets the starting phase of the alternation below.
        If GetAscVal(Key) Mod 2 = 0 Then Dato1 = True

        ' Obtiene en un matriz todos los Desplazamientos
        Dim Dzp(Longitud, 1) As Integer
        For iShift = 1 To Longitud
            ' Dato1 flips at every position, so the two halves swap roles as minuend and
            ' subtrahend from one position to the next. Vector1 is read backwards, because Asc
            ' takes only the first character of the tail Mid returns.
            Dato1 = Not Dato1
            If Dato1 Then
                If Dato1 = PasINIC Then
                    Dzp(iShift, 0) = GetAscVal(Mid(Vector2, iShift, 1))
                    Dzp(iShift, 1) = GetAscVal(Mid(Vector1, Longitud - (iShift - 1)))
                End If
            Else
                Dzp(iShift, 1) = GetAscVal(Mid(Vector2, iShift, 1))
                Dzp(iShift, 0) = GetAscVal(Mid(Vector1, Longitud - (iShift - 1)))
            End If
        Next
        Dim CalZero As Integer
        ' recalcula el resultado
        For iShift = 1 To Longitud
            ' The position is also subtracted, and 62 is added once if the value drops below 1;
            ' e.g. 20 − 5 − 1 = 14, which GetLetter maps to "D".
            CalZero = (Dzp(iShift, 0) - Dzp(iShift, 1)) - iShift
            If CalZero < 1 Then CalZero = CalZero + 62
            Loc = Loc & GetLetter(CalZero)
        Next
        Return Loc
    End Function
#End Region

#Region "Carga de Mem"

    Public Function LoadFileToMem(ByVal FiName As String) As String
        Dim MenuTxt As String
        Try
            MenuTxt = System.IO.File.ReadAllText(FiName)
        Catch ex As Exception
            ' A read failure is re-raised as error 50555 carrying the original message.
            Err.Raise(50555, , ex.Message)
            MenuTxt = ""
        End Try

        Return MenuTxt
    End Function
#End Region
End Module
