' Stand-in for the outside server that LEERMODELOTREE2 downloads model entries from (the service
' reaches it through its CN_MODELO_URL setting). It serves a folder of model entry files on
' 127.0.0.1: /modelo/apmodelo.txt lists every file under the folder as "relative\path<TAB>size",
' and /modelo/<relative path> gives the file itself. Usage: ModeloServer.exe <folder> <port>.
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    Private Carpeta As String

    Sub Main(ByVal args() As String)
        Carpeta = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/modelo/")
        listener.Start()
        Console.WriteLine("Serving " & Carpeta & " on http://127.0.0.1:" & args(1) & "/modelo/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim nombre As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).Substring("/modelo/".Length)
            Dim datos() As Byte = {}
            If nombre = "apmodelo.txt" Then
                datos = Encoding.UTF8.GetBytes(Lista())
            Else
                Dim ruta As String = Path.GetFullPath(Path.Combine(Carpeta, nombre))
                If ruta.StartsWith(Carpeta & Path.DirectorySeparatorChar) AndAlso File.Exists(ruta) Then
                    datos = File.ReadAllBytes(ruta)
                Else
                    context.Response.StatusCode = 404
                End If
            End If
            context.Response.ContentLength64 = datos.Length
            context.Response.OutputStream.Write(datos, 0, datos.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>One line per file under the folder: its path from the folder with "\", a tab and its size.</summary>
    Private Function Lista() As String
        Dim sb As New StringBuilder()
        For Each fichero As String In Directory.GetFiles(Carpeta, "*", SearchOption.AllDirectories)
            sb.Append(fichero.Substring(Carpeta.Length + 1).Replace(Path.DirectorySeparatorChar, "\"c) & vbTab & New FileInfo(fichero).Length & vbCrLf)
        Next
        Return sb.ToString()
    End Function
End Module
