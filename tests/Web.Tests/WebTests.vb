Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports PellaVik.selvorio
Imports Xunit

''' <summary>A site folder of the repo served by stubs/AspNetHost on a free port of 127.0.0.1.</summary>
Public Class Site
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly Host As Process

    Public Sub New(folder As String)
        Dim dir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..", folder))
        Dim port As Integer = FreePort()
        Url = "http://127.0.0.1:" & port & "/"
        Host = Process.Start(New ProcessStartInfo("mono", $"""{dir}/bin/AspNetHost.exe"" ""{dir}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Host.StandardOutput.ReadLine() ' "Serving ..." once it listens
    End Sub

    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Kill()
    End Sub
End Class

Public Class PageTests
    ''' <summary>Loads WebForm1.aspx, then posts the form back as the named button.</summary>
    Private Shared Function Press(button As String) As String
        Using site As New Site("005_excelsyncfusion/src"), web As New WebClient()
            Dim page As String = web.DownloadString(site.Url & "WebForm1.aspx")
            Dim form As New Specialized.NameValueCollection From {{button, "x"}, {"TextBox2", ""}}
            For Each field As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
                form.Add(field, Regex.Match(page, "id=""" & field & """ value=""([^""]*)""").Groups(1).Value)
            Next
            Return Text.Encoding.UTF8.GetString(web.UploadValues(site.Url & "WebForm1.aspx", form))
        End Using
    End Function

    <Fact>
    Public Sub Button5ShowsTheSheetCountAndTheCellsOfLibro4()
        Dim page As String = Press("Button5")
        Assert.Matches("value=""3"" name=""TextBox2""", page)
        Assert.Contains("Resultado" & vbCr & "=B2-B3", page)
    End Sub

    <Fact>
    Public Sub Button1OpensFormulaTemplate()
        Assert.Contains("name=""Button1""", Press("Button1"))
    End Sub
End Class

Public Class ScriptTestTests
    <Fact>
    Public Sub TestEchoesThroughTheService()
        Using site As New Site("stubs/ScriptTestService")
            Dim client As New ScriptTest() With {.Url = site.Url & "ScriptTest.asmx"}
            Assert.Equal("hola", client.Test("hola"))
        End Using
    End Sub

    <Fact>
    Public Sub TestAsyncRaisesTestCompletedWithTheReply()
        Using site As New Site("stubs/ScriptTestService")
            Dim client As New ScriptTest() With {.Url = site.Url & "ScriptTest.asmx"}
            Dim reply As String = Nothing
            Dim done As New ManualResetEvent(False)
            AddHandler client.TestCompleted, Sub(sender, e)
                                                 reply = e.Result
                                                 done.Set()
                                             End Sub
            client.TestAsync("adios")
            Assert.True(done.WaitOne(60000))
            Assert.Equal("adios", reply)
        End Using
    End Sub

    <Fact>
    Public Sub WithNoServerBothCallsReportTheError()
        Dim client As New ScriptTest() With {.Url = "http://127.0.0.1:" & Site.FreePort() & "/ScriptTest.asmx"}
        Assert.Throws(Of WebException)(Function() client.Test("x"))
        Dim completed As TestCompletedEventArgs = Nothing
        Dim done As New ManualResetEvent(False)
        AddHandler client.TestCompleted, Sub(sender, e)
                                             completed = e
                                             done.Set()
                                         End Sub
        client.TestAsync("x")
        Assert.True(done.WaitOne(60000))
        Assert.IsType(Of WebException)(completed.Error)
        Assert.Throws(Of Reflection.TargetInvocationException)(Function() completed.Result)
    End Sub
End Class
