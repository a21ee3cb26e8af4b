''' <summary>
''' Runs one setup or diagnostic action, chosen by the option string given at construction, and
''' returns its result as text. Setup stores the directories and builds two data file paths from the
''' data directory and the value Main1.GetComun returns for the company argument. EXE dispatches on
''' the option: it either builds a test folder tree filled with copies of the company file, or
''' reports the configured directories and lists the files under the wwwroot folder found in the
''' root path.
''' </summary>
Public Class WSTest

    Private RootDir As String = ""
    Private ConfigDir As String = ""
    Private DatosDir As String = ""
    Private Opcion As String
    Private Empresa As String = ""
    Private Extra1 As String = ""
    Private Iva1 As String = ""

    Sub New(DatosRaiz As String, Configdir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        Setup(DatosRaiz, Configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub
    Private Sub Setup(DatosRaiz As String, Configdir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        RootDir = DatosRaiz
        ConfigDir = Configdir1
        DatosDir = DatosDir1
        Opcion = Opcion1
        Empresa = Empresa1

        Dim Global1 As String = Main1.GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir & "EXTRA" & Global1 & ".NSD"
        Iva1 = DatosDir & "IVA01" & Global1 & ".NSD"

    End Sub

    Public Function EXE() As String
        Select Case Opcion
            Case "CREARCARPETAS"
                Return CrearCarpetas()

            Case "LANGUAGE"


                Return ""

            Case "TEST"


                ' For RootDir "C:\site\wwwroot\data\", p finds "\wwwroot" and dr becomes
                ' "C:\site", so "C:\site\wwwroot" is listed; without the marker only the three
                ' directory lines are returned.
                Dim p As Integer = RootDir.IndexOf("\wwwroot")
                Dim dr As String = If(p >= 0, RootDir.Substring(0, p), "")

                EXE = ""
                EXE &= "DatosRaiz " & vbTab & RootDir & vbNewLine
                EXE &= "DatosDir " & vbTab & DatosDir & vbNewLine
                EXE &= "ConfigDir " & vbTab & ConfigDir & vbNewLine
                If p >= 0 Then EXE &= GetAllFolders(dr & "\wwwroot")

                Return EXE

            Case Else
        End Select

        Return ""
    End Function

    Public Function GetAllFolders(Path As String) As String

        ' Walks every nested subdirectory at any depth but skips files lying directly in Path;
        ' each line holds the subfolder's last segment with its leading backslash, a tab, then the
        ' file path.
        Dim directories As String() = System.IO.Directory.GetDirectories(Path, "*", IO.SearchOption.AllDirectories)
        Dim ss As String = ""
        For i As Integer = 0 To directories.Length - 1
            Dim files As String() = System.IO.Directory.GetFiles(directories(i))
            For j As Integer = 0 To files.Length - 1
                ss &= $"{directories(i).Substring(directories(i).LastIndexOf("\"))}" & vbTab & $"{files(j)}" & vbNewLine
            Next
        Next


        GetAllFolders = ss

    End Function

    Public Function CrearCarpetas() As String
        Dim DataNst() As Byte
        Try
            ' Empresa is read as a file path and serves as the template for every file written; it
            ' needs at least two bytes, otherwise the byte copies throw and the exception message
            ' replaces "Completo".
            DataNst = IO.File.ReadAllBytes(Empresa)

            Dim Carpeta As String = ""
            Dim Carpeta2 As String = ""
            For j As Integer = 1 To 10
                ' RootDir is joined without a separator, so it must end with one; the loops yield
                ' 10 folders, 5 subfolders each, 10 files per subfolder, 500 files in all.
                Carpeta = RootDir & "DIRECTORY " & j.ToString
                If (Not System.IO.Directory.Exists(Carpeta)) Then
                    System.IO.Directory.CreateDirectory(Carpeta)
                End If

                For i As Integer = 1 To 5
                    Carpeta2 = Carpeta & "\" & "SUB DIR " & j & " " & i
                    If (Not System.IO.Directory.Exists(Carpeta2)) Then
                        System.IO.Directory.CreateDirectory(Carpeta2)
                    End If
                    For k As Integer = 1 To 10

                        Dim s1 As String
                        s1 = Format(k, "00")

                        ' The buffer is reused and only its first two bytes change: file k=7
                        ' starts with the bytes of "07".
                        Dim DatosNSt2() As Byte = System.Text.Encoding.Default.GetBytes(s1)
                        DataNst(0) = DatosNSt2(0)
                        DataNst(1) = DatosNSt2(1)

                        IO.File.WriteAllBytes(Carpeta2 & "\" & "Empresa N" & k & ".nst", DataNst)

                    Next
                Next
            Next
        Catch ex As Exception


            Return ex.Message
        End Try

        Return "Completo"
    End Function
End Class
