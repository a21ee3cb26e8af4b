''' <summary>
''' Loads and saves per-user help text files named "Helpme_&lt;name&gt;.TXT" in the configuration
''' directory. EjecutaFunction takes a "|"-separated command, where LEER reads a file and GRABAR
''' writes one. Both commands resolve the file through RutaAyuda, which returns Nothing for any name
''' that would leave that directory. With the Menu constructor, ConfigDir is empty, so paths resolve
''' against the process's current directory. A missing or rejected file gives "" rather than an
''' error.
''' </summary>
Public Class WsHelpMe
    Private M As Menu
    Private Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Private DatosDir As String = ""
    Private DirConfigOR As String = ""
    Public Sub New(ByVal M1 As Menu, ByVal DatosDir1 As String, ByVal Empresa1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1)
    End Sub

    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub

    Private Sub Setup(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        Dim Comun1 As String = GetComun(Empresa1, DatosDir)
    End Sub

    Public Function EjecutaFunction(ByVal lafunction As String) As String


        ' A command without a "|" part has no index 1, so LEER or GRABAR would throw here.
        Dim LaFunctionAndParam() As String = lafunction.Split("|")
        Select Case LaFunctionAndParam(0).ToUpper
            Case "LEER"
                Return LeerDatosUsuario(LaFunctionAndParam(1).ToString)
            Case "GRABAR"
                Return GrabarDatosUsuario(LaFunctionAndParam(1).ToString)
            Case Else
                Return ""
        End Select


    End Function

Public Function LeerDatosUsuario(ByVal Losdatos As String) As String

        Dim NombreArchivo As String = RutaAyuda(Losdatos.Trim)

        If NombreArchivo IsNot Nothing AndAlso System.IO.File.Exists(NombreArchivo) Then
            Return System.IO.File.ReadAllText(NombreArchivo)
        Else
            Return ""
        End If

    End Function

    Public Function GrabarDatosUsuario(ByVal Losdatos As String) As String


        ' Only the text before the first "~" names the file. The whole input, name included, is
        ' what gets written.
        Dim Extras() As String = Split(Losdatos, "~")

        ' This replaces only line feeds with "-", so a CRLF keeps its CR. Example: "Ayuda~a" +
        ' vbLf + "b" is saved as "Ayuda~a-b" in Helpme_Ayuda.TXT.
        Losdatos = Losdatos.Replace(vbLf, "-")

        Dim NombreArchivo As String = RutaAyuda(Extras(0).Trim)
        If NombreArchivo Is Nothing Then Return ""

        System.IO.File.WriteAllText(NombreArchivo, Losdatos)

        Return ""
    End Function

    Private Function RutaAyuda(ByVal Nombre As String) As String
        Dim Prefijo As String = ConfigDir & "Helpme_"
        Try
            Dim Base As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Prefijo))
            Dim Ruta As String = System.IO.Path.GetFullPath(Prefijo & Nombre & ".TXT")
            ' Example: with ConfigDir "C:\cfg\", "Menu" gives "C:\cfg\Helpme_Menu.TXT". "a\b"
            ' resolves into "C:\cfg\Helpme_a", so it is rejected. Invalid path characters throw,
            ' and the Catch turns that into Nothing.
            If String.Equals(System.IO.Path.GetDirectoryName(Ruta), Base, StringComparison.OrdinalIgnoreCase) AndAlso
               System.IO.Path.GetFileName(Ruta).StartsWith("Helpme_", StringComparison.OrdinalIgnoreCase) Then
                Return Ruta
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Class
