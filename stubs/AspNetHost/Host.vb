' Stand-in for xsp4 (Debian's mono-xsp4 crashes on Mono 6.8): serves an ASP.NET site folder on
' 127.0.0.1 through Mono's own System.Web. Usage: AspNetHost.exe <site folder> <port>.
' Its assembly must also sit in the site's bin\ folder (the site projects reference it for that).
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

Module Program
    Private Site As String
    Private AppHost As Host

    Sub Main(ByVal args() As String)
        Site = Path.GetFullPath(args(0))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Serving " & Site & " on http://127.0.0.1:" & args(1) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            ThreadPool.QueueUserWorkItem(AddressOf Serve, context)
        Loop
    End Sub

    Private Sub Serve(ByVal state As Object)
        Dim context As HttpListenerContext = CType(state, HttpListenerContext)
        Dim req As HttpListenerRequest = context.Request
        Dim body As New MemoryStream()
        req.InputStream.CopyTo(body)
        Dim headers As New List(Of String)
        For Each name As String In req.Headers.AllKeys
            headers.Add(name)
            headers.Add(req.Headers(name))
        Next
        Dim result() As Object
        Try
            result = GetHost().Process(req.HttpMethod, req.Url.AbsolutePath, req.Url.Query.TrimStart("?"c), headers.ToArray(), body.ToArray())
        Catch ex As AppDomainUnloadedException
            ' ASP.NET unloaded the application (a changed bin\ or Web.config): start it again.
            AppHost = Nothing
            result = GetHost().Process(req.HttpMethod, req.Url.AbsolutePath, req.Url.Query.TrimStart("?"c), headers.ToArray(), body.ToArray())
        End Try
        Dim resp As HttpListenerResponse = context.Response
        resp.StatusCode = CInt(result(0))
        resp.StatusDescription = CStr(result(1))
        Dim outHeaders() As String = CType(result(2), String())
        For i As Integer = 0 To outHeaders.Length - 1 Step 2
            Select Case outHeaders(i).ToLowerInvariant()
                Case "content-length", "transfer-encoding", "connection", "keep-alive"
                Case "content-type" : resp.ContentType = outHeaders(i + 1)
                Case Else : resp.Headers.Add(outHeaders(i), outHeaders(i + 1))
            End Select
        Next
        Dim data() As Byte = CType(result(3), Byte())
        resp.ContentLength64 = data.Length
        resp.OutputStream.Write(data, 0, data.Length)
        resp.Close()
    End Sub

    Private Function GetHost() As Host
        SyncLock GetType(Program)
            If AppHost Is Nothing Then
                AppHost = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", Site), Host)
            End If
            Return AppHost
        End SyncLock
    End Function
End Module

''' <summary>Lives in the site's application domain and runs each request through HttpRuntime.</summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>Returns status code, status text, response headers (name, value, ...) and body.</summary>
    Public Function Process(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers() As String, ByVal body() As Byte) As Object()
        Dim wr As New Worker(verb, path, query, headers, body)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne()
        Return New Object() {wr.Status, wr.StatusText, wr.OutHeaders.ToArray(), wr.Output.ToArray()}
    End Function
End Class

Friend Class Worker
    Inherits SimpleWorkerRequest

    Private ReadOnly Verb As String
    Private ReadOnly Path As String
    Private ReadOnly Headers() As String
    Private ReadOnly Body() As Byte
    Public ReadOnly Done As New ManualResetEvent(False)
    Public ReadOnly Output As New MemoryStream()
    Public ReadOnly OutHeaders As New List(Of String)
    Public Status As Integer = 200
    Public StatusText As String = "OK"

    Public Sub New(ByVal verb As String, ByVal path As String, ByVal query As String, ByVal headers() As String, ByVal body() As Byte)
        MyBase.New(path.TrimStart("/"c), query, TextWriter.Null)
        Me.Verb = verb
        Me.Path = path
        Me.Headers = headers
        Me.Body = body
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return Verb
    End Function

    Public Overrides Function GetUriPath() As String
        Return Path
    End Function

    Public Overrides Function GetRawUrl() As String
        Dim query As String = GetQueryString()
        Return If(query = "", Path, Path & "?" & query)
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return "127.0.0.1"
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return New Uri("http://" & GetKnownRequestHeader(HeaderHost)).Port
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        For i As Integer = 0 To Headers.Length - 1 Step 2
            If String.Equals(Headers(i), name, StringComparison.OrdinalIgnoreCase) Then Return Headers(i + 1)
        Next
        Return Nothing
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim unknown As New List(Of String())
        For i As Integer = 0 To Headers.Length - 1 Step 2
            If GetKnownRequestHeaderIndex(Headers(i)) < 0 Then unknown.Add(New String() {Headers(i), Headers(i + 1)})
        Next
        Return unknown.ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Status = statusCode
        StatusText = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        OutHeaders.Add(name)
        OutHeaders.Add(value)
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        Dim data() As Byte = File.ReadAllBytes(filename)
        Output.Write(data, CInt(offset), CInt(If(length < 0, data.Length - offset, length)))
    End Sub

    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        ' Mono may never call EndOfRequest when the application fails to start.
        If finalFlush Then Done.Set()
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
