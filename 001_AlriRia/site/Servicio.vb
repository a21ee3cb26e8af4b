Imports System.Web.Services

''' <summary>The accounting web service: each request is one XML command for PelnoNo.CNXML.</summary>
<WebService([Namespace]:="http://tempuri.org/")>
Public Class Servicio
    Inherits WebService

    <WebMethod()>
    Public Function CNXML(ByVal XMLStr As String) As String
        Return New AlriRia.PelnoNo().CNXML(XMLStr, Server)
    End Function
End Class
