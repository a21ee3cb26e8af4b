' Builds a downloadable zip backup of the data files of the companies chosen by the caller.
' EjecutaFunction splits a "name|argument" request and passes the MULTIEMPRESA argument to
' CopiaSegMultiempresa. That function empties a staging folder under ConfigDir, copies each
' selected company's files into it, and optionally adds shared configuration files and per-company
' folders. It then zips the folder into AppPath\DownLoadDir and returns the relative download
' path. On failure it returns an error text instead.
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.IO
Imports Newtonsoft.Json

Public Class WsCopiaSeguridad
    Private M As Menu
    Private ConfigDir As String = ""
    Private Opcion() As String
    Private DatosDir As String = ""
    Private AppPath As String = ""
    Private DownLoadDir As String = ""

    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal DownLoadDir1 As String, ByVal AppPath1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, DownLoadDir1, AppPath1)
    End Sub

    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal DownLoadDir1 As String, ByVal AppPath1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        AppPath = AppPath1
        Opcion = Opcion1.Split("|"c)
        DownLoadDir = DownLoadDir1
    End Sub

    ''' <summary>
    ''' The command name is matched case-insensitively. Any unknown command returns an empty string.
    ''' </summary>
    Function EjecutaFunction(ByVal lafunction As String) As String
        Dim wrec() As String = lafunction.Split("|"c)
        Select Case wrec(0).ToUpper
            Case "MULTIEMPRESA"
                Return CopiaSegMultiempresa(wrec(1).ToString)
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Emp is "flags#companies", both parts split on "~". For example, "1~0~1~1#A~B" selects only
    ''' A, because flag 0 is "1" and flag 1 is "0". The last two flags, wconfig(2) and wconfig(3),
    ''' switch on tables and shared data.
    ''' </summary>
    Function CopiaSegMultiempresa(ByVal Emp As String) As String
        Dim Err As String = ""
        Dim w() As String = Split(Emp, "#")
        Dim txconta As String = ConfigDir & "Temp\"
        Dim configTablas, configDatos As Boolean
        Dim wconfig() As String = Split(w(0), "~")
        Dim wempresas() As String = Split(w(1), "~")
        Dim wemp(99) As String, wc As Integer = 0, nempr As String = ""
        Dim filecount As Integer = 0
        For i As Integer = 0 To wempresas.Length - 1
            If Trim(wempresas(i)) <> "" Then
                If wconfig(i) = "1" Then
                    wemp(wc) = wempresas(i)
                    wc = wc + 1
                End If
            End If
        Next
        ' Shared-data and table switches always come from the last two flags, whatever the number
        ' of companies.
        If wconfig(wconfig.Length - 2) = "1" Then configTablas = True Else configTablas = False
        If wconfig(wconfig.Length - 1) = "1" Then configDatos = True Else configDatos = False
        Try
            ' The staging folder is wiped so the zip holds only this run's files.
            If Directory.Exists(txconta) Then Directory.Delete(txconta, True)
            Directory.CreateDirectory(txconta)
            If configDatos Then
                Directory.CreateDirectory(txconta & "Conceptos\")
                Directory.CreateDirectory(txconta & "Global")
            End If
            For i As Integer = 0 To wc - 1
                Emp = wemp(i)
                ' Each name is checked before it is joined to DatosDir to form file and folder
                ' paths.
                If Not EsNombreEmpresa(Emp) Then Throw New ArgumentException("Nombre de empresa no válido")
                Dim NomFiche As String = DatosDir & Emp & ".nst"
                nempr = Main1.GetComun(NomFiche, "")
                FileCopy(NomFiche, txconta & Emp & ".nst")
                Try
                    Dim dirInfo As New DirectoryInfo(DatosDir)
                    Dim ncount As Integer = dirInfo.GetFiles("?????" & nempr & ".*").Length
                    ' Copies every file named with any five characters followed by the company
                    ' code returned by GetComun.
                    For Each file As FileInfo In dirInfo.GetFiles("?????" & nempr & ".*")
                        FileCopy(file.FullName, txconta & file.Name)
                        filecount += 1
                    Next
                    If configDatos Then
                        dirInfo = New DirectoryInfo(ConfigDir)
                        Dim ncount1 As Integer = dirInfo.GetFiles("?????.*").Length
                        For Each file As FileInfo In dirInfo.GetFiles("?????.*")
                            FileCopy(file.FullName, txconta & "Conceptos\" & file.Name)
                            filecount += 1
                        Next
                        ' Only the last "Config" in the path is replaced, the folder name itself.
                        Dim posConfig As Integer = ConfigDir.LastIndexOf("Config", StringComparison.Ordinal)
                        ' For example, "C:\App\Config\" becomes "C:\App\Global\".
                        Dim ConfigGlobal As String = If(posConfig >= 0, ConfigDir.Remove(posConfig, 6).Insert(posConfig, "Global"), ConfigDir)
                        dirInfo = New DirectoryInfo(ConfigGlobal)
                        ' The names are matched regardless of case: NSFile writes DATGL00.NSD in capitals.
                        Dim Globales As FileInfo() = Array.FindAll(dirInfo.GetFiles(), Function(F) LCase(F.Name) Like "?????00.ns*")
                        ncount = Globales.Length
                        For Each file As FileInfo In Globales
                            FileCopy(file.FullName, txconta & "Global\" & file.Name)
                            filecount += 1
                        Next
                        ' Clearing the flag means the shared Conceptos and Global files are copied
                        ' once, with the first selected company only.
                        configDatos = False
                    End If

                    ' Copies the company's own subfolder of DatosDir when tables were requested
                    ' and the folder exists.
                    If configTablas Then
                        If Directory.Exists(DatosDir & Emp) Then
                            Main2.CopyDirectory(DatosDir & Emp, txconta & Emp, True)
                        End If
                    End If
                Catch ex As Exception
                    Return ex.Message
                End Try
            Next
            ' The timestamp to the second gives each backup its own name. A file from the same
            ' second is deleted first, because CreateFromDirectory will not overwrite an existing
            ' file.
            Dim fecha As String = "copia Selvorio " & Date.Now.ToString("yyyyMMddHHmmss") & ".zip"
            Err = AppPath & "\" & DownLoadDir & "\" & fecha
            If File.Exists(Err) Then File.Delete(Err)
            System.IO.Compression.ZipFile.CreateFromDirectory(txconta, Err)

            ' Returns a forward-slash path relative to AppPath, for use as a download link.
            Return DownLoadDir & "/" & fecha
        Catch ex As Exception
            ' Err contains the zip path only if the failure happened after that path was built;
            ' otherwise it is empty.
            Return "ERROR  " & ex.Message & "<BR>" & Err
        End Try
    End Function

    ''' <summary>
    ''' Rejects a null name, a name with any character invalid in file names (which includes path
    ''' separators), and a name made only of dots and spaces, such as "..".
    ''' </summary>
    Private Function EsNombreEmpresa(ByVal Emp As String) As Boolean
        If Emp Is Nothing Then Return False
        If Emp.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        If Emp.Trim("."c, " "c) = "" Then Return False
        Return True
    End Function

End Class
