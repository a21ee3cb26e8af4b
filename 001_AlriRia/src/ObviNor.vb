' Declares settings fields for this partial class and switches the current thread to Spanish
' (Spain) culture when an instance is created.
Imports System.Data.SqlClient

Imports NSFileControl4
Imports System.Web

Partial Friend Class ObviNor
    Public LocalIp As Boolean = False
    Dim MesApertura As String
    Dim Año As String
    Dim ID As String
    Dim Niveles As String
    Dim MaxAux As Integer
    Dim MaxAnali As Integer
    Dim Usuario As String
    Dim TipoUser As String
    Dim AppPath As String
    Dim EmpName As String
    Dim Mobile As Boolean = False
    Dim Browser As String
    Dim BrowserVersion As String
    Dim WSDatosDir As String = ""
    Dim UserName As String = ""
    Dim TotalNumerodeEmpresas As Integer = 0

    Public Sub New()
        ' Setting both cultures makes date, number and resource formatting on this thread follow
        ' es-ES after construction, beyond this object alone.
        Dim ci As New System.Globalization.CultureInfo("es-ES")
        System.Threading.Thread.CurrentThread.CurrentCulture = ci
        System.Threading.Thread.CurrentThread.CurrentUICulture = ci

    End Sub

    Public Sub AuditFile(ByVal text As String)
        Dim Linea As String
        ' The time uses the thread's current long time pattern, es-ES if the constructor ran on
        ' this thread.
        Linea = Now.ToLongTimeString & " ====>  " & text & " "
    End Sub

End Class
