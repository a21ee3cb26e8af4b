' Calls the ScriptTest SOAP client (002) at the address of its WebServiceUrl setting, once with
' Test and once with TestAsync, and prints both replies or the error each call gives.
Imports System.Threading
Imports PellaVik.selvorio

Module Demo
    Sub Main()
        Dim client As New ScriptTest()
        Console.WriteLine("Service: " & client.Url)
        Try
            Console.WriteLine("Test: " & client.Test("hola desde Test"))
        Catch ex As Exception
            Console.WriteLine("Test failed: " & ex.Message)
        End Try
        Dim done As New ManualResetEvent(False)
        AddHandler client.TestCompleted,
            Sub(sender As Object, e As TestCompletedEventArgs)
                Try
                    Console.WriteLine("TestAsync: " & e.Result)
                Catch ex As Exception
                    Console.WriteLine("TestAsync failed: " & ex.InnerException.Message)
                End Try
                done.Set()
            End Sub
        client.TestAsync("hola desde TestAsync")
        done.WaitOne()
    End Sub
End Module
