' Builds the EXTRA, IVA01, PLANC and PERIO data-file names, each DatosDir + prefix + GetComun
' result + ".NSD", from the company and data folder. It exposes the same pipe-separated
' EjecutaFunction entry point as the other services.
Imports System.Web
Public Class WsPeriodificaciones
    Private M As Menu
    Private IVA1 As String = ""
    Private Extra1 As String = ""
    Private Plan1 As String = ""
    Private PERIO1 As String = ""
    Private Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Private DatosDir As String = ""
    Public Sub New(M1 As Menu, ByVal DatosDir1 As String, Empresa1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1)
    End Sub
    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub
    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        'Abrimos los archivos necesarios para la LIQUIDACION:
        Dim ComunLiq As String
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        ComunLiq = GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir + "EXTRA" + ComunLiq + ".NSD"
        IVA1 = DatosDir + "IVA01" + ComunLiq + ".NSD"
        Plan1 = DatosDir + "PLANC" + ComunLiq + ".NSD"
        PERIO1 = DatosDir + "PERIO" + ComunLiq + ".NSD"
    End Sub

    ''' <summary>
    ''' The Select has only a Case Else, so every command, whatever its first part, returns an empty
    ''' string.
    ''' </summary>
    Public Function EjecutaFunction(ByVal lafunction As String) As String
        Dim Partes() As String
        Dim Cmd As String
        Partes = lafunction.Split("|")
        Cmd = Partes(0).ToUpper
        Select Case Cmd

            Case Else
                Return ""
        End Select
    End Function
End Class
