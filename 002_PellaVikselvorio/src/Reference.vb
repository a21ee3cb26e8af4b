' A SOAP client proxy for one RPC-style operation named Test, which sends one string and gets back
' one string. The constructor reads the endpoint URL from the application settings. Test calls the
' service synchronously. TestAsync calls it in the background and signals completion through the
' TestCompleted event. That event carries a TestCompletedEventArgs, whose Result property unwraps
' the returned string.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="ScriptTestSoap", [Namespace]:="http://scripts.example")>  _
Partial Public Class ScriptTest
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    Private TestOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' The endpoint comes from settings, so you can point it at another server by changing
        ' configuration instead of code.
        Me.Url = Global.PellaVik.selvorio.My.MySettings.Default.PellaVik_selvorio_ScriptTest
    End Sub
    
    '''<remarks/>
    Public Event TestCompleted As TestCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://scripts.example/Test", RequestNamespace:="http://scripts.example", ResponseNamespace:="http://scripts.example")>  _
    Public Function Test(ByVal all As String) As <System.Xml.Serialization.SoapElementAttribute("Test")> String
        ' Invoke sends the argument as the single Test parameter, and the reply's first element is
        ' the returned string.
        Dim results() As Object = Me.Invoke("Test", New Object() {all})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub TestAsync(ByVal all As String)
        Me.TestAsync(all, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub TestAsync(ByVal all As String, ByVal userState As Object)
        ' The callback delegate is created on the first async call and then reused for every later
        ' one.
        If (Me.TestOperationCompleted Is Nothing) Then
            Me.TestOperationCompleted = AddressOf Me.OnTestOperationCompleted
        End If
        ' userState goes along unchanged to the completion event so callers can match replies to
        ' calls, and CancelAsync uses the same value to pick the call to cancel.
        Me.InvokeAsync("Test", New Object() {all}, Me.TestOperationCompleted, userState)
    End Sub
    
    Private Sub OnTestOperationCompleted(ByVal arg As Object)
        Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
        ' Copies the base completion data, including any error or cancellation, into the typed
        ' arguments.
        RaiseEvent TestCompleted(Me, New TestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
Public Delegate Sub TestCompletedEventHandler(ByVal sender As Object, ByVal e As TestCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class TestCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws the stored error, or a cancellation exception, before results are read, so
            ' reading Result on a failed call raises that error.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
