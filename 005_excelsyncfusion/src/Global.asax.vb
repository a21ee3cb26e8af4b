Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' ASP.NET binds these handlers by name, so renaming one disconnects it. All are empty, so
''' requests, sessions and errors get the default handling.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Código generado por el Diseñador de componentes "

    'El Diseñador de componentes requiere esta declaración
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' ASP.NET may create several Global instances to serve requests, so this runs once per
    ''' instance, not once per application.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'El Diseñador de componentes requiere esta llamada.
        InitializeComponent()

        'Agregar cualquier inicialización después de la llamada a InitializeComponent()

    End Sub

    'Requerido por el Diseñador de componentes
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia al arrancar la aplicación
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia cuando se inicia la sesión
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia al comenzar cada solicitud
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia en un intento de utilizar la aplicación
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia cuando se produce un error
    End Sub

    ''' <summary>
    ''' Fires only with in-process session state.
    ''' </summary>
    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia cuando finaliza la sesión
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Se inicia cuando finaliza la aplicación
    End Sub

End Class
