' Holds a form-like menu definition (display settings plus a list of items) and moves it to and
' from JSON with JavaScriptSerializer. Items are appended by AddItem and read back by position, by
' case-insensitive description, or as the rank of the checked option. Assigning JSON rebuilds the
' item list but copies only a few header fields from the parsed menu.
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports System.Web

<Serializable> Public Class Menu

    Property Autocomplete As Boolean = True
    Property InlineDescriptions As Boolean = True
    Property Id As String = ""
    Property Funct As String = ""
    Property FunctWS As String = ""
    Property HiddenData As String = ""
    Property FontFamily As String = ""
    Property FontSize As Integer = 0
    Property FontColor As String = ""
    Property Top As String = ""
    Property Left As String = ""
    Property Height As String = ""
    Property Width As String = ""
    Property Caption As String = ""
    Property FunctionOK As String = ""
    Property FunctionCancel As String = ""
    Property HelpFile As String = ""
    Property ASPXPage As String = ""
    Property CenterScreen As Boolean = False
    Property FullScreen As Boolean = False

    Property TouchPadOff As Boolean = False
    ''' <summary>
    ''' With no initializer this starts at 0, and ErrorMsg below starts as Nothing.
    ''' </summary>
    Property CloseOnOK As Integer
    Property Modal As Boolean = False
    Property JavaScript As String = ""

    Property TextboxClass As String = ""
    Property NoInterrupting As Boolean = False
    Property ErrorMsg As String

    Property Items As New List(Of Item)
    Property Empresa As String = ""
    Property UseCookie As Boolean = False

    Property mXML As String = ""

    Friend Property JSON As String
        Get
            Dim oSerializer As New JavaScriptSerializer()
            ' The maximum length is raised so that menus with many items still serialize instead
            ' of throwing.
            oSerializer.MaxJsonLength = Int32.MaxValue
            Return oSerializer.Serialize(Me)
        End Get
        Set(value As String)
            Dim oSerialize As New JavaScriptSerializer
            Dim mMenu As Menu = oSerialize.Deserialize(Of Menu)(value)

            ' Every property except Id, Caption, Empresa, Funct, HiddenData and Items keeps its
            ' current value, not the one in the JSON.
            Clear()

            Me.Id = mMenu.Id
            Me.Caption = mMenu.Caption
            Me.Empresa = mMenu.Empresa
            Me.Funct = mMenu.Funct
            Me.HiddenData = mMenu.HiddenData
            ' The old list is cleared above, then this reference is replaced by the deserialized
            ' list.
            Items = mMenu.Items

        End Set
    End Property

    Friend Sub AddItem(Descripción As String, Valor As String, Tipo As nsenums.NSVars, Clave As String)
        Dim wItem As New Item

        Try
            ' Entity text such as "&amp;" is stored as "&"; if decoding throws, the raw text is
            ' kept.
            wItem.Description = System.Net.WebUtility.HtmlDecode(Descripción)
        Catch ex As Exception
            wItem.Description = Descripción
        End Try

        wItem.Value = Valor
        wItem.Tipo = Tipo
        wItem.Clave = Clave

        Items.Add(wItem)

    End Sub

    Friend Sub Clear()
        Items.Clear()
    End Sub

    Friend Function GetValue(Descripcion As String) As String

        ' The lookup ignores case and surrounding spaces on both sides, and the first matching
        ' item wins.
        Descripcion = UCase(Descripcion.Trim)
        For Each mItem In Items
            If mItem.Description.ToUpper.Trim = Descripcion Then Return mItem.Value
        Next

        ' When no description matches, error 50001 is raised and the trimmed, upper-cased text is
        ' reported.
        Err.Raise(50001, , "Descripción: " & Descripcion & " no existe en menu")
        Return ""
    End Function

    Friend Function GetValue(Number As Integer) As String
        Try
            ' Indexes are zero-based, and an index past the end returns "". A negative index
            ' throws inside the Try and also returns "".
            If Number >= Items.Count Then Return ""
            Return Items(Number).Value
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Friend Function GetTipo(Number As Integer) As String

        Try
            ' The Integer Tipo is returned as a string, and an index out of range returns "".
            Return Items(Number).Tipo
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Friend Function GetDescripcion(Number As Integer) As String
        Try
            Return Items(Number).Description.Trim
        Catch ex As Exception
            Return ""
        End Try

    End Function


    Friend Function GetOption() As Integer
        Dim N As Integer
        Dim recNumber As Integer

        ' Recupera el número de opcion checked.
        For N = 0 To Items.Count - 1
            ' Only Opcion items are counted. For items [text, option "0", option "True"] the
            ' result is 2, and 0 means no option is checked.
            If Items(N).Tipo = AlriRia.nsenums.NSVars.Opcion Then
                recNumber = recNumber + 1
                ' "True" and "1" are the only values treated as checked.
                If Items(N).Value = "True" Or Items(N).Value = "1" Then Return recNumber
            End If
        Next
        Return 0
    End Function

    ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' One entry of the menu. Tipo holds an nsenums.NSVars value stored as an Integer.
    ''' </summary>
    <Serializable> Public Class Item

        Property Description As String = ""
        Property Tipo As Integer
        Property Length As Integer = 0
        Property Value As String = ""
        Property ExtraTexto As String = ""
        Property Funct As String = ""
        Property Keyboard As String = ""
        Property PlaceHolder As String = ""
        Property Required As Boolean = False
        Property Pattern As String = ""
        Property Title As String = ""
        Property MultiselectList As String = ""
        Property Clave As String = ""

    End Class

End Class
