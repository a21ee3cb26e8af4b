' Stand-in for the ScriptTest SOAP service that the PellaVikselvorio client (002) calls. The real
' service's work is unknown: Test answers, in the same RPC/encoded form, with the text it received.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

<WebService([Namespace]:="http://scripts.example"), WebServiceBinding(Name:="ScriptTestSoap", [Namespace]:="http://scripts.example")>
Public Class ScriptTest
    Inherits WebService

    <WebMethod(), SoapRpcMethod("http://scripts.example/Test", RequestNamespace:="http://scripts.example", ResponseNamespace:="http://scripts.example")>
    Public Function Test(ByVal all As String) As <SoapElement("Test")> String
        Return all
    End Function
End Class
