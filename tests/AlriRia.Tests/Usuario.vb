Imports System.IO
Imports System.Threading
Imports AlriRia
Imports NSFileControl4

''' <summary>
''' A user of the service with a fresh data folder of its own. The service keeps each user's
''' data under CN_DIR\ID(1-2)\ID(3-4)\ID(5-6)\; one CN_DIR serves the whole test run, and each
''' Usuario takes the next six-digit ID, so every test starts on empty folders.
''' </summary>
Public Class Usuario
    Public Shared ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "alriria-" & Guid.NewGuid().ToString("N"))
    Private Shared Numero As Integer

    ''' <summary>The session ID of the requests, made by the program's own encoder.</summary>
    Public ReadOnly Id As String
    ''' <summary>The user's company folder (DatosDir).</summary>
    Public ReadOnly Datos As String

    Shared Sub New()
        Environment.SetEnvironmentVariable("CN_DIR", Raiz)
    End Sub

    Public Sub New()
        Dim N As String = Format(Interlocked.Increment(Numero), "000000")
        ' ID (6) + user type (2) + user number (5) + user name, as Main2.UnKripto reads it.
        Id = New NSFile("", "", False).Kripto(N & "01" & "00001" & "PRUEBAS")
        Datos = Path.Combine(Raiz, N.Substring(0, 2), N.Substring(2, 2), N.Substring(4, 2), "DATOS")
        Directory.CreateDirectory(Datos)
    End Sub

    ''' <summary>The request text: the command as root element, its content, then the ID.</summary>
    Public Function Peticion(Comando As String, Contenido As String) As String
        Return "<?xml version=""1.0""?><" & Comando & ">" & Contenido & "<ID>" & Id & "</ID></" & Comando & ">"
    End Function

    ''' <summary>Sends one request the way the web service does.</summary>
    Public Function Pedir(Comando As String, Contenido As String) As String
        Return New PelnoNo().CNXML(Peticion(Comando, Contenido), Nothing)
    End Function

    ''' <summary>Posts a two-line entry, debit and credit of one amount, and returns the answer.</summary>
    Public Function Asiento(Empresa As String, Fecha As String, Debe As String, Haber As String, Importe As String,
                            Optional Texto As String = "x", Optional Extra As String = "", Optional Numero As String = "(AUTO)") As String
        Return Pedir("GRABARASIENTO", "<EMPRESA>" & Empresa & "</EMPRESA><ASIENTO NUMERO=""" & Numero & """ FECHA=""" & Fecha & """>" &
                     "<APUNTE CUENTA=""" & Debe & """ DESCRIPCION=""" & Texto & """ TIPO=""D"" IMPORTE=""" & Importe & """/>" &
                     "<APUNTE CUENTA=""" & Haber & """ DESCRIPCION=""" & Texto & """ TIPO=""H"" IMPORTE=""" & Importe & """/>" & Extra & "</ASIENTO>")
    End Function

    ''' <summary>Creates a company with the bundled chart 00 and returns the service's answer.</summary>
    Public Function CrearEmpresa(Nombre As String, Optional Año As String = "25") As String
        Return Pedir("CREAREMPRESA", Nombre & "<EMPRESA></EMPRESA><VALOR>A=" & Año & "/P=01/I=0/Z=00/N=12345/X=0010/M=0</VALOR>")
    End Function
End Class
