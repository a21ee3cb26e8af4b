Imports System.Text
Imports AlriRia.MainMenu
Imports LgVarios
Imports System.Diagnostics
Imports System.IO
Imports NSFileControl4

Partial Public Class WSContextual
    Public User As String = ""
    Public AppPath As String = ""
    ''' <summary>
    ''' Only read, never assigned here: the caller must set it before PUNTEO3 and before the options
    ''' whose handlers read HiddenData or GetValue, which are the EDITAR...2 and ELIMINARREGISTRO...
    ''' options.
    ''' </summary>
    Public Menu As Menu
    Public ID As String = ""
    Public UserName As String = ""


    Dim Tempresa As String = ""
    Dim Empresa As String = ""
    Dim ConfigDir As String = ""
    Dim TempDir As String = ""
    Dim DatosDir As String = ""
    Dim UploadDir As String = ""
    ''' <summary>
    ''' Starts as two spaces, but the constructor always replaces it with the result of GetComun. It
    ''' is the piece placed between the prefix and ".NSD" in every data file name, so all files of
    ''' one instance share it.
    ''' </summary>
    Dim comun As String = Space(2)
    ''' <summary>
    ''' Full path of the company file. GetNombreArch strips its extension to get the PDF folder, and
    ''' it is also passed to the MainMenu helpers and to SumarTotal.
    ''' </summary>
    Dim Emp As String = ""
    Dim ExcelOpen As New List(Of WSRatios.ExcelF)

    ''' <summary>
    ''' Full paths of the data files this class reads and writes. Each is set once in the
    ''' constructor from DatosDir, a fixed prefix and comun. Every handler opens its own NSFile on
    ''' them; none shares an open handle.
    ''' </summary>
    Dim Planc As String = ""
    Dim Costo1 As String = ""
    Dim Extra1 As String = ""
    Dim Iva1 As String = ""
    Dim Anali1 As String = ""
    Dim Cartera1 As String = ""
    Dim Ret01 As String = ""
    Dim Melec1 As String = ""

    ''' <summary>
    ''' The request split on "|". Element 0 is the option name EXE switches on, and later elements
    ''' are that option's arguments, so any argument containing "|" arrives cut into several
    ''' elements.
    ''' </summary>
    Dim Opcion As String()
    Public Sub New(ConfigDir1 As String, DatosDir1 As String, UploadDir1 As String, Opcion1 As String, Empresa1 As String)
        ConfigDir = ConfigDir1
        ' The whole path is uppercased before the replace, so only an uppercase match is needed;
        ' for example "d:\app\config" becomes "D:\APP\Temp".
        TempDir = ConfigDir.ToUpper.Replace("CONFIG", "Temp")
        DatosDir = DatosDir1
        UploadDir = UploadDir1
        Empresa = Empresa1
        ' A name containing a backslash is taken as the full company file path. Otherwise it is
        ' joined to DatosDir with ".nst", so "E01" with DatosDir "D:\DATOS\" gives
        ' "D:\DATOS\E01.nst". No separator is added, so DatosDir must end with one.
        If Empresa1.Contains("\") Then
            Emp = Empresa
        Else
            Emp = DatosDir & Empresa & ".nst"
        End If
        Tempresa = ""
        ' Must run before the file names below are built, since each of them embeds comun; for
        ' example comun "04" makes Planc DatosDir & "PLANC04.NSD".
        comun = GetComun(Emp, DatosDir)
        Planc = DatosDir & "PLANC" & comun & ".NSD"
        Costo1 = DatosDir & "COSTO" & comun & ".NSD"
        Extra1 = DatosDir & "EXTRA" & comun & ".NSD"
        Iva1 = DatosDir & "IVA01" & comun & ".NSD"
        Cartera1 = DatosDir & "EFECT" & comun & ".NSD"
        Anali1 = DatosDir & "ANALI" & comun & ".NSD"
        Ret01 = DatosDir & "RET01" & comun & ".NSD"
        Melec1 = DatosDir & "melec" & comun & ".NSD"

        Opcion = Opcion1.Split("|")
    End Sub
    ''' <summary>
    ''' Chooses the handler from Opcion(0), ignoring case, and returns its text unchanged. Most
    ''' failures come back as strings starting with "ERROR", but NOTAS, NOTASGRABAR, APUNTEGRABAR
    ''' and PDFELIMINAR return the bare exception message. Handlers without their own Try let
    ''' exceptions reach the caller.
    ''' </summary>
    Public Function EXE() As String


        Select Case Opcion(0).ToUpper
            Case "APUNTEGRABAR"
                Return ApunteGrabar()
            Case "NOTAS"
                Return Notas()

            Case "NOTASGRABAR"
                Return NotasGrabar()
            Case "TEST"
                Return "ERROR OPCION NO VALIDA"


            ' Copiar runs first so that the serialized entries and their linked rows are captured
            ' before Cortar deletes them. When Opcion(2) starts with "-1", Cortar deletes nothing
            ' and the reply is "BORRAR|" plus the copy. A non-empty Cortar result is an error and
            ' is returned alone; otherwise the copy is returned.
            Case "CORTAR"
                Dim Datos2 As String = Copiar()
                ' Checked here as well as inside Cortar. Under this regime deletion is refused,
                ' and the copy already made is discarded.
                If InStr(GET_TOTAL("Regimen", Empresa).ToUpper, "VERIFACTU") <> 0 Then
                    Return "ERROR No se puede Eliminar el apunte por la ley de fraude"
                End If

                Dim Datos As String = Cortar()
                If Datos = "BORRAR" Then
                    Return Datos & "|" & Datos2
                ElseIf Datos <> "" Then
                    Return Datos
                Else
                    Return Datos2
                End If
            Case "COPIAR"
                Return Copiar()
            Case "COPIARSENCILLO", "EXTRA"
                Return CopiarSencillo()
            Case "PEGAR"
                ' Opcion(1) carries two flag characters followed by a text: "10ABC" passes True,
                ' False and "ABC", with Opcion(2) as the data to record. Opcion(1) needs at least
                ' two characters or Substring throws, and there is no Try here.
                Dim w As New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
                Return w.GrabaContaSec(Opcion(2), IIf(Opcion(1).Substring(0, 1) = "1", True, False), IIf(Opcion(1).Substring(1, 1) = "1", True, False), Opcion(1).Substring(2), "")

            Case "PDF"
                Return PDF()
            Case "PDFELIMINAR"
                Return PDFELIMINAR()
            Case "IVA"

                ' GetFechaAsto reads the entry at bookmark Opcion(1) and passes its date and entry
                ' number to the MainMenu reader as "date|number".
                Return MainMenu.LeerIVAEnlace(Opcion(1), GetFechaAsto(), DatosDir, Emp, ConfigDir)
            ' Has no statements, so control leaves the Select and reaches the final Return "",
            ' which only this option can reach.
            Case "EDITARIVA"

            Case "RETENCIONES"
                Return MainMenu.LeerRETEnlace(0, Opcion(1), GetFechaAsto(), DatosDir, Emp, ConfigDir).Datos
            Case "CARTERA"
                Return MainMenu.LeerCARTERAEnlace(0, Opcion(1), GetFechaAsto(), DatosDir, Emp, ConfigDir).Datos
            Case "EDITARDIARIO"

                Return EditarApunte()
            Case "EDITARCARTERA"
                Return EditarCartera()

            Case "EDITARCARTERA2"
                Return EditarCartera2()
            Case "ANALITICA"

                Return Analitica()
            Case "EDITARANALITICA"

                Return EditarAnalitica()
            Case "EDITARMELEC"

                Return EditarMelec()
            Case "EDITARMELEC2"

                Return EditarMelec2()
            Case "EDITARANALITICA2"
                Return EditarAnalitica2()

            Case "ELIMINARREGISTROANALITICA2"
                Return EliminarRegistroAnalitica2()
            ' Both options share one deleter that takes the target file path; the bookmark comes
            ' from Menu.HiddenData.
            Case "ELIMINARREGISTROCARTERA2"
                Return EliminarRegsitro(Cartera1)

            Case "ELIMINARREGISTRORETENCIONES2"
                Return EliminarRegsitro(Ret01)

            Case "SUMAR"

                Return Sumar()
            Case "PUNTEO3"
                Return Punteo()

            ' Handled exactly like COPIAR, by the serializer Copiar, not by the function of the
            ' same name further down.
            Case "ENVIARDATOS"
                Return Copiar()
            Case "EXISTEHASH"
                Return ComprobarsiTieneHash()
            Case "HASHADD"
                Return PonerHash()
            Case "LEERFACTURA"
                Return LeerFactura()

            Case Else
                Return "ERROR OPCION NO VALIDA"
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Returns "" at once unless the regime name contains VERIFACTU. Otherwise it returns "OK" when
    ''' field 98 of the entry at the second "~" value is non-blank, and "" when that field is blank
    ''' or on any failure, including non-numeric input.
    ''' </summary>
    Private Function ComprobarsiTieneHash() As String

        If InStr(GET_TOTAL("Regimen", Empresa).ToUpper, "VERIFACTU") = 0 Then
            Return ""
        End If
        ' The first character is dropped before splitting, so "X12~345" yields {"12","345"}; both
        ' parts must convert to Integer.
        Dim Datos() As String = Opcion(1).Substring(1).Split("~")

        Dim icta(1) As Integer
        icta(0) = Datos(0)
        icta(1) = Datos(1)

        Dim ni As New NSFile("", "")
        Dim nt As New Text.StringBuilder

        Try
            With ni
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = icta(1)
                If Trim(.KField(98)) <> "" Then
                    Return "OK"
                Else
                    Return ""
                End If
            End With
        Catch ex As Exception
            Return ""
        Finally
            ni.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Opcion(1) is "value~bookmark~scope" with no leading character. The value goes into field 98
    ''' of the entry at the bookmark. When scope is "1", it goes into field 98 of every record
    ''' sharing that entry's number (field 3). Returns "OK", or "" on any failure.
    ''' </summary>
    Private Function PonerHash() As String
        Dim Datos() As String = Opcion(1).ToString.Split("~")
        Dim Param As String() = New String() {"", "", ""}
        Dim Asi As String
        Dim ni As New NSFile("", "")
        Dim nt As New Text.StringBuilder

        Try
            With ni
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Datos(1)
                Asi = .KField(3)
                If Datos(2) = "1" Then
                    ' The entry number is normalized to six digits before filtering: " 123" gives
                    ' CInt 123, then "000000123", and Right keeps "000123". A non-numeric field 3
                    ' makes CInt throw, which returns "".
                    .Filter("Asiento =" & Right("000000" & CInt(Asi), 6))
                    .MoveFirst()
                    Do While Not .Eof
                        .Edit()
                        .KField(98) = Datos(0)
                        .Update()
                        .MoveNext()
                    Loop
                Else
                    .Edit()
                    .KField(98) = Datos(0)
                    .Update()
                End If
                .CloseDB()
                Return "OK"
            End With
        Catch ex As Exception
            Return ""
        Finally
            ni.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Element 0 of the "~"-split Opcion(1) is the entry bookmark. The entry's number (field 3)
    ''' selects the IVA records, and each becomes one line of four tab-separated columns ending in
    ''' CRLF. Any failure returns "", discarding lines already built.
    ''' </summary>
    Private Function LeerFactura() As String
        Dim Datos() As String = Opcion(1).ToString.Split("~")
        Dim Param As String() = New String() {"", "", ""}
        Dim Asi As String
        Dim ni As New NSFile("", "")
        Dim nt As New Text.StringBuilder

        Try
            With ni
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Datos(0)
                Asi = .KField(3)
                ' The same NSFile object is closed and reopened on the IVA file, so the position
                ' in Extra1 is not kept.
                .CloseDB()

                .OpenFile(Iva1, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                ' Uses the same six-digit padding as PonerHash, matched against the IVA file's own
                ' entry-number column.
                .Filter("ASIENTO (DOC) CONTABLE =" & Right("000000" & CInt(Asi), 6))

                .MoveFirst()
                Do While Not .Eof
                    Dim Fecha As Date = .KField(11)
                    Dim sfecha As String = Fecha.ToString("dd-MM-yyyy")
                    ' The amount is parsed with Spanish number rules and written with a dot and
                    ' two decimals, so "1.234,5" becomes 1234.5 and then "1234.50", whatever the
                    ' server culture.
                    Dim Importe As Decimal = Decimal.Parse(.KField(15), New Globalization.CultureInfo("es-ES"))
                    Dim sImporte As String = Importe.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)

                    ' Fields 24 and 36 are joined with no separator into the third column. The
                    ' date is written as dd-MM-yyyy after Fecha is converted from the field text.
                    nt.Append(.KField(3).Trim() & vbTab & sfecha.Trim() & vbTab & .KField(24).Trim() & .KField(36).Trim() & vbTab & sImporte & vbCrLf)
                    .MoveNext()
                Loop


                .CloseDB()
                Return nt.ToString
            End With
        Catch ex As Exception
            Return ""
        Finally
            ni.CloseDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Passes Opcion(1), DatosDir and Emp to UtilidadesLg.DoContaSec and returns its result decoded
    ''' from hexadecimal by StringFromHexadecimal.
    ''' </summary>
    Private Function ENVIARDATOS(Optional Datosenvio As String = "") As String
        Dim lg As New LgVarios.UtilidadesLg
        Dim B As String

        B = lg.DoContaSec(Opcion(1), DatosDir, Emp)
        Return lg.StringFromHexadecimal(B)
    End Function
    ''' <summary>
    ''' Bookmarks come tab-separated in Menu.HiddenData, and the first menu value is written into
    ''' field 7 of each existing entry among them. A failure stops the loop with "ERROR" plus a
    ''' message, but entries already updated keep the new value.
    ''' </summary>
    Private Function Punteo() As String

        Dim Reg() As Integer = MainMenu.SplitToInt(Menu.HiddenData, vbTab)

        Dim ny As New NSFile("", "")
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                For n As Integer = 0 To Reg.GetUpperBound(0)
                    .BookMark = Reg(n)
                    ' A bookmark that positions nowhere reads back as 0 or less and is skipped.
                    If .BookMark > 0 Then
                        .Edit()
                        .KField(7) = Menu.GetValue(0)
                        .Update()
                    End If
                Next
            End With
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            ny.CloseDB()
        End Try
        ny = Nothing


        Return "OK"
    End Function
    ''' <summary>
    ''' Totals field 6 of the given entries by side: side "1" goes into the first total and any
    ''' other side into the second. The output is "first, tab, second, tab, sum", and only the sum
    ''' is rounded to two places; for 100.5 and 40.25 it gives 100.5, 40.25 and 140.75. The first
    ''' two totals are formatted by the current culture.
    ''' </summary>
    Private Function Sumar() As String

        Dim Reg() As Integer = MainMenu.SplitToInt(Opcion(1), vbTab)

        Dim ny As New NSFile("", "")
        Dim Tot(1) As Double
        With ny
            Try
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                For n As Integer = 0 To Reg.GetUpperBound(0)
                    .BookMark = Reg(n)

                    If .BookMark > 0 Then
                        If .KField(5) = "1" Then
                            Tot(0) += .KField(6)
                        Else
                            Tot(1) += .KField(6)
                        End If
                    End If
                Next
            Catch ex As Exception
                Return "ERROR " & ex.Message
            Finally
                .CloseDB()
            End Try
        End With
        ny = Nothing

        Return Tot(0) & vbTab & Tot(1) & vbTab & RoundD(Tot(0) + Tot(1), 2)


    End Function
    ''' <summary>
    ''' Deletes one record of the given file at the bookmark taken from Menu.HiddenData after its
    ''' first character, so "X57~..." gives 57. Returns "OK" also when the bookmark finds no record;
    ''' the bookmark text must convert to Integer.
    ''' </summary>
    Private Function EliminarRegsitro(Arch As String) As String
        Dim Dat() As String = Menu.HiddenData.Substring(1).Split("~")
        Dim ns As New NSFile("", "")
        Try
            With ns
                .OpenFile(Arch, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Dat(0)
                If .BookMark > 0 Then
                    .Delete(Dat(0))
                End If
            End With
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            ns.CloseDB()
        End Try
        ns = Nothing
        Return "OK"
    End Function
    ''' <summary>
    ''' Deletes one analytic line of Anali1 at the first "~" value of Menu.HiddenData; the second
    ''' value must also be numeric. UpdatePlan gets the file positioned on the line, together with
    ''' Costo1 and False. This is the same call EditarAnalitica2 makes before changing a line, so it
    ''' must run before Delete, while the line still exists.
    ''' </summary>
    Private Function EliminarRegistroAnalitica2() As String
        Dim Dat() As String = Menu.HiddenData.Substring(1).Split("~")
        Dim icta(1) As Integer
        icta(0) = Dat(0)
        icta(1) = Dat(1)

        Dim dt As New Text.StringBuilder
        Dim Reg As String = ""
        Dim reg2 As String = ""
        Dim ja As Integer
        Dim i As Integer
        Dim Val As String
        Dim ej As String = ""
        Dim Li() As Integer = New Integer() {19, 4, 6}
        Dim np As New NSFile("", "")
        Dim nc As New NSFile("", "")

        With np
            Try
                .OpenFile(Anali1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = icta(0)
                If .BookMark > 0 Then

                    nc.OpenFile(Costo1, System.Reflection.Assembly.GetExecutingAssembly)
                    Dim ns As New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
                    ns.UpdatePlan(np, nc, False)
                    .Delete(icta(0))
                End If


            Catch ex As Exception
                Return "ERROR " & ex.Message
            Finally
                nc.CloseDB()
                .CloseDB()
            End Try
        End With
        np = Nothing
        Return "OK"
    End Function
    ''' <summary>
    ''' Returns four "|"-separated sections for fields 19, 4 and 6: names, types, lengths, then
    ''' values, each tab-separated. The first type is sent as the literal "36" instead of being
    ''' read. The file is Melec1 when ModuloElectricas is "1", else Anali1. Icta(0) is the line
    ''' bookmark and Icta(1) the entry bookmark.
    ''' </summary>
    Private Function EditarAnalitica() As String

        Dim Datos() As String = Opcion(1).Substring(1).Split("~")
        Dim Icta(1) As Integer
        Icta(0) = Datos(0)
        Icta(1) = Datos(1)
        Dim sb As New StringBuilder
        Dim upd As Integer() = New Integer() {19, 4, 6}
        Dim ni As New NSFile("", "")
        With ni
            Try
                If GET_TOTAL("ModuloElectricas", Empresa) = "1" Then
                    .OpenFile(Melec1, System.Reflection.Assembly.GetExecutingAssembly)
                Else
                    .OpenFile(Anali1, System.Reflection.Assembly.GetExecutingAssembly)
                End If
                .BookMark = Icta(0)
                sb.Append(.FieldName(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldName(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append("36")
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldType(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldLength(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldLength(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                ' The record's own values are sent when there is a line bookmark or no entry
                ' bookmark. For a new line with an entry given, two tabs are followed by field 6
                ' of the entry at Icta(1); for example Icta (0, 57) gives two tabs plus entry 57's
                ' field 6.
                If Icta(0) > 0 Or Icta(1) = 0 Then
                    sb.Append(.KField(upd(0)))
                    For n As Integer = 1 To UBound(upd)
                        sb.Append(vbTab & .KField(upd(n)))
                    Next
                Else
                    Dim p As New NSFile("", "")
                    p.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                    p.BookMark = Icta(1)
                    sb.Append(vbTab & vbTab)
                    sb.Append(p.KField(6))
                    p.CloseDB()
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                ni.CloseDB()
            End Try
        End With
        ni = Nothing
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Same four-section layout as EditarAnalitica, but for fields 20, 21, 22, 4 and 6, with the
    ''' same file choice and the same literal "36" as the first type.
    ''' </summary>
    Private Function EditarMelec() As String
        Dim Datos() As String = Opcion(1).Substring(1).Split("~")
        Dim Icta(1) As Integer
        Icta(0) = Datos(0)
        Icta(1) = Datos(1)
        Dim sb As New StringBuilder
        Dim upd As Integer() = New Integer() {20, 21, 22, 4, 6}
        Dim ni As New NSFile("", "")
        With ni
            Try
                If GET_TOTAL("ModuloElectricas", Empresa) = "1" Then
                    .OpenFile(Melec1, System.Reflection.Assembly.GetExecutingAssembly)
                Else
                    .OpenFile(Anali1, System.Reflection.Assembly.GetExecutingAssembly)
                End If
                .BookMark = Icta(0)
                sb.Append(.FieldName(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldName(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append("36")
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldType(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldLength(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldLength(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                ' Same value rule as EditarAnalitica, including the two tabs before the entry's
                ' field 6.
                If Icta(0) > 0 Or Icta(1) = 0 Then
                    sb.Append(.KField(upd(0)))
                    For n As Integer = 1 To UBound(upd)
                        sb.Append(vbTab & .KField(upd(n)))
                    Next
                Else
                    Dim p As New NSFile("", "")
                    p.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                    p.BookMark = Icta(1)
                    sb.Append(vbTab & vbTab)
                    sb.Append(p.KField(6))
                    p.CloseDB()
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                ni.CloseDB()
            End Try
        End With
        ni = Nothing
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Saves an analytic line. The first "~" value of Menu.HiddenData is the line bookmark (0 for a
    ''' new line) and the second is the entry bookmark. UpdatePlan is called with Costo1 and False
    ''' before an existing line is changed, and with True after the line is saved, bracketing the
    ''' edit.
    ''' </summary>
    Private Function EditarAnalitica2() As String
        Dim Campos() As Integer = New Integer() {19, 4, 6}

        Dim np As New NSFile("", "")
        Dim nc As New NSFile("", "")
        Dim ne As New NSFile("", "")

        Dim Dato() As String = Me.Menu.HiddenData.Substring(1).Split("~")
        Dim ebook As Integer = Dato(0)

        Dim nf As New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
        With np
            Try

                nc.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                ne.OpenFile(Costo1, System.Reflection.Assembly.GetExecutingAssembly)

                .OpenFile(Anali1, System.Reflection.Assembly.GetExecutingAssembly)
                If ebook = 0 Then
                    .AddNew()
                Else
                    .BookMark = ebook
                    nf.UpdatePlan(np, ne, False)
                    .Edit()
                End If
                For n As Integer = 0 To Campos.GetUpperBound(0)
                    ' Menu value n goes to Campos(n), so the menu order must be 19, 4, 6.
                    .KField(Campos(n)) = Me.Menu.GetValue(n)
                Next
                ' A new line takes fields 1 to 17 from the entry, except 4 and 6, which were just
                ' filled from the menu; the 19 in the Case list lies outside that range.
                If ebook = 0 Then
                    nc.BookMark = Dato(1)
                    ' This return happens after AddNew but before Update; the Finally still closes
                    ' all three files.
                    If nc.BookMark = 0 Then Return "ERROR REGISTRO NO EXISTE"
                    For n As Integer = 1 To 17
                        Select Case n
                            Case 4, 6, 19
                            Case Else
                                .KField(n) = nc.KField(n)
                        End Select

                    Next

                    ' Field 18 holds the analytic code that links lines to their entry, which
                    ' Copiar and Cortar later filter on with "Analitica = " plus the code. If the
                    ' entry has no code, a new one comes from the CONTADORANALITICA counter and is
                    ' written back to the entry first, so later lines of the same entry reuse it.
                    Dim Cp As String = nc.KField(18).Trim
                    If Cp = "" Then
                        Cp = MainMenu.SumarTotal("CONTADORANALITICA", Emp)
                        nc.Edit()
                        nc.KField(18) = Cp
                        nc.Update()
                    End If
                    .KField(18) = Cp
                    .Update()

                    nf.UpdatePlan(np, ne, True)

                Else

                    .Update()
                    nf.UpdatePlan(np, ne, True)
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                .CloseDB()
                nc.CloseDB()
                ne.CloseDB()
            End Try
        End With
        np = Nothing

        Return "OK"
    End Function
    ''' <summary>
    ''' Same flow as EditarAnalitica2, but on Melec1, with menu values 0 to 4 written to fields 20,
    ''' 21, 22, 4 and 6. The copied fields and the handling of the analytic code are identical.
    ''' </summary>
    Private Function EditarMelec2() As String
        Dim Campos() As Integer = New Integer() {20, 21, 22, 4, 6}

        Dim np As New NSFile("", "")
        Dim nc As New NSFile("", "")

        Dim ne As New NSFile("", "")
        Dim Dato() As String = Me.Menu.HiddenData.Substring(1).Split("~")
        Dim ebook As Integer = Dato(0)

        Dim nf As New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
        With np
            Try

                nc.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                ne.OpenFile(Costo1, System.Reflection.Assembly.GetExecutingAssembly)

                .OpenFile(Melec1, System.Reflection.Assembly.GetExecutingAssembly)
                If ebook = 0 Then
                    .AddNew()
                Else
                    .BookMark = ebook
                    nf.UpdatePlan(np, ne, False)
                    .Edit()
                End If
                For n As Integer = 0 To Campos.GetUpperBound(0)
                    .KField(Campos(n)) = Me.Menu.GetValue(n)
                Next
                If ebook = 0 Then
                    nc.BookMark = Dato(1)
                    If nc.BookMark = 0 Then Return "ERROR REGISTRO NO EXISTE"
                    For n As Integer = 1 To 17
                        Select Case n
                            Case 4, 6, 19
                            Case Else
                                .KField(n) = nc.KField(n)
                        End Select

                    Next

                    Dim Cp As String = nc.KField(18).Trim
                    If Cp = "" Then
                        Cp = MainMenu.SumarTotal("CONTADORANALITICA", Emp)
                        nc.Edit()
                        nc.KField(18) = Cp
                        nc.Update()
                    End If
                    .KField(18) = Cp
                    .Update()

                    nf.UpdatePlan(np, ne, True)

                Else

                    .Update()
                    nf.UpdatePlan(np, ne, True)
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                .CloseDB()
                nc.CloseDB()
                ne.CloseDB()
            End Try
        End With
        np = Nothing

        Return "OK"
    End Function
    ''' <summary>
    ''' Opcion(1) is an entry bookmark, and the entry's analytic code (field 18) and amount (field
    ''' 6) are read. Errors at that step are swallowed, leaving an empty code and zero. Without a
    ''' code, the entry's account must have "1" in field 6 of its Planc record, or an error is
    ''' returned; an account that is not found passes. The listing then comes from
    ''' LeerAnaliticaPorEnlace on Anali1.
    ''' </summary>
    Private Function Analitica() As String

        Dim cod As String = ""
        Dim canal As String = ""
        Dim impo As Double = 0
        Dim ny As New NSFile("", "")
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Opcion(1)
                cod = .KField(18).Trim
                impo = .KField(6)
                If cod = "" Then
                    canal = .KField(2)
                End If
            End With
        Catch ex As Exception

        Finally
            ny.CloseDB()
        End Try
        ny = Nothing
        If cod = "" Then
            Dim nc As New NSFile("", "")
            Try
                With nc
                    .OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)
                    .SeekKey(canal)
                    If .BookMark > 0 Then
                        If .KField(6) <> "1" Then Return "ERROR NO ES UNA CUENTA DE ANALITICA"
                    End If
                End With
            Catch ex As Exception

            Finally
                nc.CloseDB()
            End Try
            nc = Nothing
        End If

        ' A new NSFile is built on Anali1 with the path constructor and handed over; this method
        ' does not close it.
        Return LeerAnaliticaPorEnlace(New NSFile(Anali1, System.Reflection.Assembly.GetExecutingAssembly, False), impo, Opcion(1), cod, DatosDir, Emp, ConfigDir).Datos

    End Function
    ''' <summary>
    ''' Saves a record in Cartera1. Menu values 0 to 5 go into fields 2, 3, 1, 5, 4 and 6. The
    ''' bookmark is the first "~" value of HiddenData, and 0 means a new record.
    ''' </summary>
    Private Function EditarCartera2() As String

        Dim Campos() As Integer = New Integer() {2, 3, 1, 5, 4, 6}
        Dim ne As New NSFile("", "")
        Dim np As New NSFile("", "")
        Dim Dato() As String = Me.Menu.HiddenData.Substring(1).Split("~")
        Dim ebook As Integer = Dato(0)

        With ne
            Try
                .OpenFile(Cartera1, System.Reflection.Assembly.GetExecutingAssembly)
                If ebook = 0 Then
                    .AddNew()
                Else
                    .BookMark = ebook
                    .Edit()
                End If
                For n As Integer = 0 To Campos.GetUpperBound(0)
                    .KField(Campos(n)) = Me.Menu.GetValue(n)
                Next
                ' A new record is linked to its entry by copying the entry's field 1 into field 8
                ' and field 3 into field 9. These are the two fields Copiar and Cortar match on
                ' through AddReg and DeleteReg.
                If ebook = 0 Then
                    np.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                    np.BookMark = Dato(1)
                    ' Returning here skips Update; the Finally still closes both files.
                    If np.BookMark = 0 Then Return "ERROR REGISTRO NO EXISTE"
                    .KField(8) = np.KField(1)
                    .KField(9) = np.KField(3)
                End If


                .Update()
            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                .CloseDB()
                np.CloseDB()
            End Try
        End With
        ne = Nothing
        Return "OK"
    End Function
    ''' <summary>
    ''' Builds the same four-section descriptor for Extra1 fields 2, 1, 3, 4, 5, 6, 14 and 22. This
    ''' is the order ApunteGrabar expects back in Opcion(2) and the order CopiarSencillo emits.
    ''' Icta(1) is the entry bookmark, and here every type is read from the file.
    ''' </summary>
    Private Function EditarApunte() As String

        Dim Datos() As String = Opcion(1).Substring(1).Split("~")
        Dim Icta(1) As Integer
        Icta(0) = Datos(0)
        Icta(1) = Datos(1)
        Dim sb As New StringBuilder
        Dim upd As Integer() = New Integer() {2, 1, 3, 4, 5, 6, 14, 22}
        Dim ni As New NSFile("", "")
        With ni
            Try
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Icta(1)
                sb.Append(.FieldName(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldName(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldType(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldType(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldLength(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldLength(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                ' In the other case, the account, its title from GetTitulo and the date are
                ' followed by empty columns and by field 6 with every "-" removed, so "-125,30" is
                ' sent as "125,30".
                If Icta(0) = 0 Or Icta(1) > 0 Then
                    sb.Append(.KField(upd(0)))
                    For n As Integer = 1 To UBound(upd)
                        sb.Append(vbTab & .KField(upd(n)))
                    Next
                Else
                    Dim p As New NSFile("", "")
                    p.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                    p.BookMark = Icta(1)
                    sb.Append(p.KField(2))
                    sb.Append(vbTab & GetTitulo(p.KField(2)))
                    sb.Append(vbTab & p.KField(1))
                    For n As Integer = 3 To UBound(upd)
                        sb.Append(vbTab)
                    Next
                    sb.Append(p.KField(6).Replace("-", ""))
                    p.CloseDB()
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                ni.CloseDB()
            End Try
        End With
        ni = Nothing
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Same descriptor for Cartera1 fields 2, 3, 1, 5, 4 and 6, positioned at Icta(0); Icta(1) is
    ''' the entry bookmark used for the prefill.
    ''' </summary>
    Private Function EditarCartera() As String

        Dim Datos() As String = Opcion(1).Substring(1).Split("~")
        Dim Icta(1) As Integer
        Icta(0) = Datos(0)
        Icta(1) = Datos(1)
        Dim sb As New StringBuilder
        Dim upd As Integer() = New Integer() {2, 3, 1, 5, 4, 6}
        Dim ni As New NSFile("", "")
        With ni
            Try
                .OpenFile(Cartera1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Icta(0)
                sb.Append(.FieldName(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldName(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldType(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldType(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                sb.Append(.FieldLength(.GetKeyField(upd(0))))
                For n As Integer = 1 To UBound(upd)
                    sb.Append(vbTab & .FieldLength(.GetKeyField(upd(n))))
                Next
                sb.Append("|")
                ' For a new record (Icta(0) is 0 and an entry is given), the entry's account,
                ' title and date fill the first three columns. Three tabs follow, and the unsigned
                ' amount lands in the sixth column, matching field 6 in upd.
                If Icta(0) > 0 Or Icta(1) = 0 Then
                    sb.Append(.KField(upd(0)))
                    For n As Integer = 1 To UBound(upd)
                        sb.Append(vbTab & .KField(upd(n)))
                    Next
                Else
                    Dim p As New NSFile("", "")
                    p.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                    p.BookMark = Icta(1)
                    sb.Append(p.KField(2))
                    sb.Append(vbTab & GetTitulo(p.KField(2)))
                    sb.Append(vbTab & p.KField(1))
                    For n As Integer = 3 To UBound(upd)
                        sb.Append(vbTab)
                    Next
                    sb.Append(p.KField(6).Replace("-", ""))
                    p.CloseDB()
                End If

            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                ni.CloseDB()
            End Try
        End With
        ni = Nothing
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns field 2 of the Planc record whose key is the account, or "" when the account is
    ''' missing or the file cannot be read.
    ''' </summary>
    Private Function GetTitulo(ByVal Cuenta As String) As String
        Dim nnn As New NSFileControl4.NSFile("", "")
        Try
            With nnn
                .OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)
                .SeekKey(Cuenta)
                If .BookMark > 0 Then Return .KField(2)
            End With
        Catch ex As Exception

        Finally
            nnn.CloseDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns "date|number" from fields 1 and 3 of the entry at bookmark Opcion(1), or "" on any
    ''' failure.
    ''' </summary>
    Private Function GetFechaAsto() As String
        Dim ny As New NSFile("", "")
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Opcion(1)
                Return .KField(1) & "|" & .KField(3)
            End With
        Catch ex As Exception
            Return ""
        Finally
            ny.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Tabs are stripped from Opcion(1), and the rest is converted to the Integer bookmark
    ''' GetNombreArch needs. Returns "OK" also when no PDF existed, because File.Delete does not
    ''' fail for a missing file and GetNombreArch has just created the folder. Other failures return
    ''' the bare message.
    ''' </summary>
    Private Function PDFELIMINAR() As String
        Try
            File.Delete(GetNombreArch(Opcion(1).Replace(vbTab, "")))
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies an uploaded file named in Opcion(1) to the PDF name of the entry at Opcion(2). A bare
    ''' name is looked up under UploadDir. Any path that resolves outside UploadDir is rejected with
    ''' UnauthorizedAccessException, which the Catch turns into "ERROR" plus its message.
    ''' </summary>
    Private Function PDF() As String
        Try
            Dim Arch As String = Opcion(1)
            Dim DestArch As String = GetNombreArch(Opcion(2))
            If Not Arch.Contains("\") Then
                Arch = UploadDir & "\" & Arch
            End If
            ' The trailing separator makes the prefix test exact. With UploadDir "D:\UP",
            ' "D:\UP2\a.pdf" does not start with "D:\UP\", and "D:\UP\..\x.pdf" resolves to
            ' "D:\x.pdf", so both are refused.
            Dim BaseDir As String = Path.GetFullPath(UploadDir & "\")
            Arch = Path.GetFullPath(Arch)
            If Not Arch.StartsWith(BaseDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException()
            End If
            ' Copy does not overwrite, so an existing PDF for the entry makes this fail with an
            ' ERROR reply.
            File.Copy(Arch, DestArch)
            Return "OK"
        Catch ex As Exception
            Return "ERROR" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' The PDF path of an entry is the company folder, then CFECHA of field 1, field 3 and field 2,
    ''' then ".pdf". The folder is Emp without its extension ("D:\DATOS\E01.nst" gives
    ''' "D:\DATOS\E01") and is created when missing. There is no Try, so callers receive its
    ''' exceptions, and Emp must contain a ".".
    ''' </summary>
    Private Function GetNombreArch(ByVal Bookmark As Integer) As String
        Dim Emp1 As String
        Dim ny As New NSFile("", "")
        Dim NombreArch As String = ""
        ny.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
        ny.BookMark = Bookmark
        NombreArch = CFECHA(ny.KField(1)) & ny.KField(3) & ny.KField(2)
        ny.CloseDB()
        ny = Nothing
        Emp1 = Emp.Substring(0, Emp.LastIndexOf("."))

        If Not Directory.Exists(Emp1) Then
            Directory.CreateDirectory(Emp1)
        End If
        NombreArch = Emp1 & "\" & NombreArch & ".pdf"
        Return NombreArch
    End Function
    ''' <summary>
    ''' Returns field 16 of the entry at bookmark Opcion(1), "" when there is no such entry, or the
    ''' exception message.
    ''' </summary>
    Private Function Notas() As String
        Dim ny As New NSFile("", "")
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Opcion(1)
                If .BookMark > 0 Then
                    Return .KField(16)
                End If
            End With
        Catch ex As Exception
            Return ex.Message
        Finally
            ny.CloseDB()
        End Try
        ny = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' Element 1 of the "~"-split Opcion(1) is the entry bookmark; Opcion(2) carries eight "~"
    ''' values in EditarApunte's field order. The entry's PDF name is built from its date, number
    ''' and account, so an existing PDF is moved to the name the new values give before the fields
    ''' change. Returns "" on success and when the bookmark finds nothing, or the message on
    ''' failure.
    ''' </summary>
    Private Function ApunteGrabar() As String
        Dim ny As New NSFile("", "")
        Dim Datos() = Split(Opcion(1), "~")
        Dim Datos2() = Split(Opcion(2), "~")
        Dim Place1 As String = ""
        Dim Place2 As String = ""
        Dim Archpdf As String = ""
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Datos(1)
                If .BookMark > 0 Then
                    Place1 = GetNombreArch(.BookMark)
                    If File.Exists(Place1) Then
                        ' m_Separate fills Place2 from Place1. The new name is built like
                        ' GetNombreArch's, from CFECHA of the new date, the new number and the new
                        ' account, and is appended to Place2. When a file with that name already
                        ' exists, the old file stays where it is.
                        m_Separate(Place1, Place2, "", "")
                        Archpdf = CFECHA(Datos2(1)) & Datos2(2) & Datos2(0) & ".pdf"
                        If Not File.Exists(Place2 & Archpdf) Then
                            File.Copy(Place1, Place2 & Archpdf)
                            File.Delete(Place1)
                        End If
                    End If
                    .Edit()
                    .KField(2) = Datos2(0)
                    .KField(1) = Datos2(1)
                    .KField(3) = Datos2(2)
                    .KField(4) = Datos2(3)
                    ' The side word is compared ignoring case: "debe" or "DEBE" stores "1", and
                    ' anything else stores "2". Sumar and Cortar split their totals on these same
                    ' codes.
                    If Datos2(4).ToUpper = "DEBE" Then
                        .KField(5) = "1"
                    Else
                        .KField(5) = "2"
                    End If
                    .KField(6) = Datos2(5)
                    .KField(14) = Datos2(6)
                    .KField(22) = Datos2(7)
                    .Update()


                End If
            End With
        Catch ex As Exception
            Return ex.Message
        Finally
            ny.CloseDB()
        End Try
        ny = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' Writes Opcion(2) into field 16 of the entry at bookmark Opcion(1). The request was split on
    ''' "|", so only the text of the note up to its first "|" is stored.
    ''' </summary>
    Private Function NotasGrabar() As String
        Dim ny As New NSFile("", "")
        Try
            With ny
                .OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                .BookMark = Opcion(1)
                If .BookMark > 0 Then
                    .Edit()
                    .KField(16) = Opcion(2)
                    .Update()
                End If
            End With
        Catch ex As Exception
            Return ex.Message
        Finally
            ny.CloseDB()
        End Try
        ny = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' Turns one byte into a string by decoding it as UTF-7.
    ''' </summary>
    Private Function CChr(ByVal Value As Byte) As String
        Dim abyBuffer(0) As Byte
        abyBuffer(0) = Value
        Return Text.Encoding.UTF7.GetString(abyBuffer)
    End Function

    ''' <summary>
    ''' Account-prefix lists and the two IVA prefixes used by EsEfecto, EsRetencion and EsCuentaIva.
    ''' Copiar and Cortar refill them before classifying any entry, and those checks depend on that
    ''' order.
    ''' </summary>
    Dim Efectos As New List(Of String)
    Dim IvaS As String = ""
    Dim IvaR As String = ""
    ''' <summary>
    ''' Clears before refilling, so the two calls made by one CORTAR request, through Copiar and
    ''' then Cortar, do not duplicate entries. EFECTOS1 and EFECTOS2 are comma lists: "430,431" adds
    ''' "430" and "431". Blank pieces are dropped, but pieces are not trimmed, so "430, 431" adds "
    ''' 431".
    ''' </summary>
    Public Sub LoadEfectos()
        Efectos.Clear()
        Dim Efe() As String

        Efe = GetTotal("EFECTOS1", DatosDir, Empresa).Trim.Split(",")
        For n = 0 To Efe.GetUpperBound(0)
            If Efe(n) > "" Then
                Efectos.Add(Efe(n))
            End If
        Next

        Efe = GetTotal("EFECTOS2", DatosDir, Empresa).Trim.Split(",")
        For n = 0 To Efe.GetUpperBound(0)
            If Efe(n) > "" Then
                Efectos.Add(Efe(n))
            End If
        Next

    End Sub
    Dim Retenciones As New List(Of String)
    ''' <summary>
    ''' Same pattern as LoadEfectos, but the lists are read through GET_TOTAL from the "Cuenta
    ''' Retencion" and "CLIENTES" settings.
    ''' </summary>
    Public Sub LoadRetenciones()
        Retenciones.Clear()
        Dim Efe() As String

        Efe = GET_TOTAL("Cuenta Retencion", Empresa).Trim.Split(",")
        For n = 0 To Efe.GetUpperBound(0)
            If Efe(n) > "" Then
                Retenciones.Add(Efe(n))
            End If
        Next

        Efe = GET_TOTAL("CLIENTES", Empresa).Trim.Split(",")
        For n = 0 To Efe.GetUpperBound(0)
            If Efe(n) > "" Then
                Retenciones.Add(Efe(n))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Deletes the entries whose bookmarks are tab-separated in Opcion(2), along with their
    ''' analytic lines and linked records in Iva1, Cartera1 and Ret01. Before each entry goes,
    ''' UpdatePlan is called with its account and negated amount. After the loop, the side totals
    ''' are subtracted from CARGOSA and ABONOSA. Returns "" on success.
    ''' </summary>
    Public Function Cortar() As String
        Dim reg() As String = Opcion(2).Split(vbTab)


        Dim Imp(1) As Double
        Dim nc As New NSFile("", "")
        Dim nc2 As New NSFile("", "")
        Dim ne As New NSFile("", "")
        Dim nv As New NSFile("", "")
        Dim ni As New NSFile("", "")
        Dim np As New NSFile("", "")
        Dim nr As New NSFile("", "")
        Dim ns As New WSGrabarAsiento(ConfigDir, DatosDir, Empresa, False)
        ' Chooses Melec1 or Anali1 for the analytic lines, and whether their Costo1 update runs.
        Dim Electricas As Boolean = GetTotal("ModuloElectricas", DatosDir, Empresa) = "1"
        If InStr(GET_TOTAL("Regimen", Empresa).ToUpper, "VERIFACTU") <> 0 Then
            Return "ERROR VERIFACTU"
        End If

        ' With "-1" Cortar deletes nothing and returns "BORRAR", which EXE combines with the copy.
        If reg(0) = "-1" Then
            Return "BORRAR"
        End If
        Try
            With ne
                nc.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)
                nc2.OpenFile(Costo1, System.Reflection.Assembly.GetExecutingAssembly)


                ne.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
                nv.OpenFile(Iva1, System.Reflection.Assembly.GetExecutingAssembly)

                ni.OpenFile(If(Electricas, Melec1, Anali1), System.Reflection.Assembly.GetExecutingAssembly)

                np.OpenFile(Cartera1, System.Reflection.Assembly.GetExecutingAssembly)
                nr.OpenFile(Ret01, System.Reflection.Assembly.GetExecutingAssembly)


                ' The IVA prefixes and account lists are loaded here, after all files are open and
                ' before the loop, because the classification checks read them.
                IvaS = GetTotal("IVA1", DatosDir, Empresa).Trim
                IvaR = GetTotal("IVA4", DatosDir, Empresa).Trim
                LoadEfectos()
                LoadRetenciones()
                For n As Integer = 0 To reg.GetUpperBound(0)
                    If IsNumeric(reg(n)) Then
                        ne.BookMark = CInt(reg(n))
                        If ne.BookMark > 0 Then
                            ' The month argument is taken from characters 4 and 5 of the entry
                            ' date, so "15/03/24" passes "03". A shorter date makes Substring
                            ' throw, which ends the request with an ERROR reply.
                            ns.UpdatePlan(nc, ne.KField(2), -ne.KField(6), ne.KField(5), ne.KField(8), ne.KField(1).Substring(3, 2))
                            ' Side "2" adds to the second total and any other value to the first.
                            ' For amounts 100 on side 1 and 60 on side 2, CARGOSA falls by 100 and
                            ' ABONOSA by 60.
                            Select Case ne.KField(5)
                                Case "2"
                                    Imp(1) += ne.KField(6)
                                Case Else
                                    Imp(0) += ne.KField(6)
                            End Select

                            Dim Analitica As String = ne.KField(18)
                            ' Val gives 0 for a blank or non-numeric code, so only entries with a
                            ' positive code touch the analytic file. When Electricas is set, the
                            ' lines are deleted without the Costo1 update.
                            If Val(Analitica) > 0 Then
                                ni.Filter("Analitica = " & Analitica)
                                Do While Not ni.Eof
                                    If Not Electricas Then ns.UpdatePlan(nc2, ni.KField(19), -ni.KField(6), ni.KField(5), ni.KField(8), ni.KField(1).Substring(3, 2))
                                    ni.MoveNext()
                                Loop
                                ' Deletes after the filter, the same pattern DeleteReg uses for
                                ' the linked records.
                                ni.Delete(-1)
                            End If
                            ' Linked records are matched on a pair of date and entry-number
                            ' fields: fields 19 and 8 in Iva1, 8 and 9 in Cartera1, and 18 and 7
                            ' in Ret01. Copiar reads the same pairs.
                            If EsCuentaIva(ne.KField(2)) Then
                                DeleteReg(ne.KField(1), ne.KField(3), nv, 19, 8)
                            End If
                            If EsEfecto(ne.KField(2)) Then
                                DeleteReg(ne.KField(1), ne.KField(3), np, 8, 9)
                            End If
                            If EsRetencion(ne.KField(2)) Then
                                DeleteReg(ne.KField(1), ne.KField(3), nr, 18, 7)
                            End If

                            ' The entry is deleted last because its fields are read above to find
                            ' everything linked to it.
                            ne.Delete(CInt(reg(n)))
                        End If
                    End If

                Next
                ' Reached only when the loop finishes. An exception leaves earlier deletions in
                ' place, and these totals are not adjusted.
                ns.AddTotal("CARGOSA", -Imp(0))
                ns.AddTotal("ABONOSA", -Imp(1))
            End With
        Catch ex As Exception
            Return "ERROR" & ex.Message


        Finally
            nc.CloseDB()
            nc2.CloseDB()
            ne.CloseDB()
            nv.CloseDB()
            ni.CloseDB()
            np.CloseDB()
            nr.CloseDB()
        End Try

        Return ""
    End Function
    ''' <summary>
    ''' Writes one line for each existing entry listed in Opcion(1) as tab-separated bookmarks. Each
    ''' line holds fields 2, 1, 3, 4, 5, 6, 14 and 22, tab-separated and ending in CRLF. Non-numeric
    ''' bookmarks are skipped. There is no "-1" form and no Try, so errors reach EXE's caller.
    ''' </summary>
    Public Function CopiarSencillo() As String
        Dim Sb As New Text.StringBuilder
        Dim bookm() As String = Opcion(1).Split(vbTab)
        Dim Campos = {2, 1, 3, 4, 5, 6, 14, 22}
        Dim nc As New NSFile("", "")

        nc.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
        For n As Integer = 0 To bookm.GetUpperBound(0)
            If IsNumeric(bookm(n)) Then
                nc.BookMark = CInt(bookm(n))
                If nc.BookMark > 0 Then
                    Sb.Append(nc.KField(Campos(0)))
                    For n1 = 1 To Campos.GetUpperBound(0)
                        Sb.Append(vbTab)
                        Sb.Append(nc.KField(Campos(n1)))
                    Next
                    Sb.Append(vbCrLf)
                End If
            End If
        Next
        nc.CloseDB()

        Return Sb.ToString

    End Function
    ''' <summary>
    ''' Serializes entries for COPIAR, ENVIARDATOS and CORTAR. Each entry from Opcion(2) is written
    ''' with PutSecReg, followed by its analytic lines (found by the field 18 code) and its linked
    ''' Iva1, Cartera1 and Ret01 records, so each entry stays next to its dependants. There is no
    ''' Try.
    ''' </summary>
    Public Function Copiar() As String
        Dim Sb As New Text.StringBuilder
        Dim bookm() As String = Opcion(2).Split(vbTab)

        Dim nc As New NSFile("", "")
        Dim nv As New NSFile("", "")
        Dim ni As New NSFile("", "")
        Dim np As New NSFile("", "")
        Dim nr As New NSFile("", "")

        Dim Electricas As Boolean = GetTotal("ModuloElectricas", DatosDir, Empresa) = "1"

        nc.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
        nv.OpenFile(Iva1, System.Reflection.Assembly.GetExecutingAssembly)
        ni.OpenFile(If(Electricas, Melec1, Anali1), System.Reflection.Assembly.GetExecutingAssembly)
        np.OpenFile(Cartera1, System.Reflection.Assembly.GetExecutingAssembly)
        nr.OpenFile(Ret01, System.Reflection.Assembly.GetExecutingAssembly)

        IvaS = GetTotal("IVA1", DatosDir, Empresa).Trim
        IvaR = GetTotal("IVA4", DatosDir, Empresa).Trim
        LoadEfectos()
        LoadRetenciones()
        Dim Analitica As String = ""
        Dim Coniva As String = ""
        Dim Conefe As String = ""
        ' "-1" replaces the list with every bookmark of Extra1, in the order MoveFirst and
        ' MoveNext visit them.
        If bookm(0) = "-1" Then
            Dim LSelect As New List(Of String)
            nc.MoveFirst()
            Do While Not nc.Eof
                LSelect.Add(nc.BookMark.ToString)
                nc.MoveNext()
            Loop
            bookm = LSelect.ToArray
        End If

        For n As Integer = 0 To bookm.GetUpperBound(0)
            If IsNumeric(bookm(n)) Then
                nc.BookMark = CInt(bookm(n))
                If nc.BookMark > 0 Then

                    PutSecReg(Sb, nc)
                    Analitica = nc.KField(18)
                    If Val(Analitica) > 0 Then
                        ni.Filter("Analitica = " & Analitica)
                        ni.MoveFirst()
                        Do While Not ni.Eof
                            PutSecReg(Sb, ni)

                            ni.MoveNext()
                        Loop
                    End If
                    ' Coniva and Conefe remember which date and entry-number pairs were already
                    ' written, so an entry with several IVA or Cartera1 lines sends those records
                    ' once. The literal passed for retentions gives AddReg nothing to keep, so
                    ' retention records are written again for each matching line.
                    If EsCuentaIva(nc.KField(2)) Then
                        AddReg(Sb, Coniva, nc.KField(1), nc.KField(3), nv, 19, 8)
                    End If
                    If EsEfecto(nc.KField(2)) Then

                        AddReg(Sb, Conefe, nc.KField(1), nc.KField(3), np, 8, 9)
                    End If
                    If EsRetencion(nc.KField(2)) Then


                        AddReg(Sb, "", nc.KField(1), nc.KField(3), nr, 18, 7)
                    End If

                End If
            End If
        Next
        nc.CloseDB()
        nv.CloseDB()
        ni.CloseDB()
        np.CloseDB()
        nr.CloseDB()

        Return Sb.ToString
    End Function
    Public Sub PutSecReg(SB As StringBuilder, Nsf As NSFile)
        SB.Append("@" & Nsf.TableName & vbTab)
        For n As Integer = 1 To Nsf.FieldCount
            SB.Append(Nsf.Fields(n).Trim)
            If n < Nsf.FieldCount Then
                SB.Append(vbTab)
            Else
                SB.Append(vbCrLf)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes every record of Nsf whose date and number fields equal Fecha and Asiento, unless
    ''' Control already contains Fecha &amp; Asiento. Afterwards the key and a tab are appended to
    ''' Control. Keys are plain text, such as "15/03/24000123", and the check is a substring match.
    ''' </summary>
    Public Sub AddReg(Sb As StringBuilder, ByRef Control As String, Fecha As String, Asiento As String, Nsf As NSFile, FechaField As Integer, AsientoField As Integer)
        If Not Control.Contains(Fecha & Asiento) Then
            ' The filter text is built from the file's own field names and the raw values, without
            ' quotes, for example "Fecha = 15/03/24 AND Asiento = 000123" when those are the field
            ' names.
            Nsf.Filter(Nsf.FieldName(FechaField) & " = " & Fecha & " AND " & Nsf.FieldName(AsientoField) & " = " & Asiento)
            Nsf.MoveFirst()
            Do While Not Nsf.Eof
                PutSecReg(Sb, Nsf)
                Nsf.MoveNext()
            Loop
            Control &= Fecha & Asiento & vbTab
        End If

    End Sub
    ''' <summary>
    ''' Builds the same date-and-number filter as AddReg and issues Delete(-1) after it, as Cortar
    ''' also does for analytic lines.
    ''' </summary>
    Public Sub DeleteReg(Fecha As String, Asiento As String, Nsf As NSFile, FechaField As Integer, AsientoField As Integer)
        Nsf.Filter(Nsf.FieldName(FechaField) & " = " & Fecha & " AND " & Nsf.FieldName(AsientoField) & " = " & Asiento)
        Nsf.Delete(-1)
    End Sub
    ''' <summary>
    ''' True when the account starts with the IVA1 or IVA4 prefix held in IvaS and IvaR, so both
    ''' must be loaded first; Or evaluates both tests.
    ''' </summary>
    Public Function EsCuentaIva(Cuenta As String) As Boolean
        If Cuenta.StartsWith(IvaS) Or Cuenta.StartsWith(IvaR) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Prefix test against the loaded list: "4300001" matches an entry "430". An empty list always
    ''' gives False.
    ''' </summary>
    Public Function EsEfecto(Cuenta As String) As Boolean
        For Each Col In Efectos
            If Cuenta.StartsWith(Col) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Same prefix test against Retenciones, so a prefix listed under CLIENTES also counts.
    ''' </summary>
    Public Function EsRetencion(Cuenta As String) As Boolean
        For Each Col In Retenciones
            If Cuenta.StartsWith(Col) Then
                Return True
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' EXE has no option that calls this. It copies every Extra1 record field by field into the
    ''' file named by replacing "EXTRA01" with "EXTRA24" in the uppercased path. The name changes
    ''' only when that path contains EXTRA01, as with comun "01". Stop suspends execution under a
    ''' debugger at the 94th record and at the end.
    ''' </summary>
    Public Function Test2() As String
        Dim ni As New NSFile("", "")
        Dim nw As New NSFile("", "")
        ni.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
        nw.OpenFile(Extra1.ToUpper.Replace("EXTRA01", "EXTRA24"), System.Reflection.Assembly.GetExecutingAssembly)
        ni.MoveFirst()

        Dim B As Integer = 0
        Do While Not ni.Eof
            nw.AddNew()
            For n As Integer = 1 To ni.FieldCount
                nw.Fields(n) = ni.Fields(n)
            Next
            If B = 93 Then
                Stop
            End If
            nw.Update()
            ni.MoveNext()
            B += 1
            If B Mod 10000 = 0 Then

            End If
        Loop
        ni.CloseDB()
        nw.CloseDB()

        Stop
        Return ""
    End Function

    ''' <summary>
    ''' Deletes the record at bookmark 2 of the EXTRA21 counterpart of Extra1, then stops under a
    ''' debugger.
    ''' </summary>
    Public Function test3() As String
        Dim ni As New NSFile("", "")
        ni.OpenFile(Extra1.ToUpper.Replace("EXTRA01", "EXTRA21"), System.Reflection.Assembly.GetExecutingAssembly)
        ni.Delete(2)
        ni.CloseDB()
        Stop
        Return ""

    End Function
    ''' <summary>
    ''' Copies bookmarks 3, 6, 9 and so on, up to RecordCount, into the EXTRA21 counterpart and
    ''' measures the elapsed milliseconds, breaking into the debugger at the end.
    ''' </summary>
    Public Function Test4() As String
        Dim start0 As DateTime = DateTime.Now
        Dim ni As New NSFile("", "")
        Dim nw As New NSFile("", "")
        ni.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
        nw.OpenFile(Extra1.ToUpper.Replace("EXTRA01", "EXTRA21"), System.Reflection.Assembly.GetExecutingAssembly)

        Dim B As Integer = 0
        For n As Integer = 3 To ni.RecordCount Step 3
            ni.BookMark = n
            nw.AddNew()
            For n1 As Integer = 1 To ni.FieldCount
                nw.Fields(n1) = ni.Fields(n1)
            Next

            nw.Update()
            B += 1

        Next
        ni.CloseDB()
        nw.CloseDB()

        Dim Diff As TimeSpan = DateTime.Now - start0
        Dim milliseconds = CInt(Diff.TotalMilliseconds)
        Debugger.Break()

        Return ""
    End Function
    ''' <summary>
    ''' Filters the EXTRA21 counterpart on a fixed date and takes RecordCount. It then seeks the
    ''' same key and counts records while moving forward as long as field 1 keeps that value,
    ''' breaking into the debugger at each stage.
    ''' </summary>
    Public Function Test5() As String
        Dim start0 As DateTime = DateTime.Now
        Dim ni As New NSFile("", "")
        ni.OpenFile(Extra1.ToUpper.Replace("EXTRA01", "EXTRA21"), System.Reflection.Assembly.GetExecutingAssembly)

        Dim B As Integer = 0

        Dim Reciente As String = "31/01/22"
        ni.Filter("Fecha = " & Reciente)

        Dim Nr As Integer = ni.RecordCount
        Debugger.Break()
        ni.SeekKey(Reciente)
        Debugger.Break()
        ni.MoveNext()
        Do While ni.KField(1) = Reciente
            If ni.BookMark = 8559 Then
                Debugger.Break()
            End If
            B += 1
            ni.MoveNext()
        Loop

        ni.CloseDB()

        Dim Diff As TimeSpan = DateTime.Now - start0
        Dim milliseconds = CInt(Diff.TotalMilliseconds)

        Debugger.Break()
        Return ""
    End Function

    ''' <summary>
    ''' Opens a fixed file path and rewrites entry numbers in two passes. Records numbered "000000"
    ''' become "999999", then every "999999" becomes "000000", so records that started with either
    ''' number end as "000000". The outer loop runs once.
    ''' </summary>
    Public Function Test6() As String

        Dim start0 As DateTime = DateTime.Now

        Dim nw As New NSFile("", "")
        nw.OpenFile("C:\CN\00\25\24\DATOS\DATOS\EXTRA22.NSD", System.Reflection.Assembly.GetExecutingAssembly)

        Dim n1 As Integer = 0
        Dim n2 As Integer = 0
        Dim C1 As String = "000000"
        Dim C2 As String = "999999"
        For n As Integer = 1 To 1
            With nw
                .Filter("Asiento = " & C1)
                .MoveFirst()
                Do While Not .Eof
                    .Edit()
                    .KField(3) = C2
                    If nw.BookMark = 34378 Then
                        Stop
                    End If
                    .Update()
                    .MoveNext()
                    n1 += 1
                Loop

                .Filter("Asiento = " & C2)
                .MoveFirst()
                Do While Not .Eof
                    .Edit()
                    .KField(3) = C1
                    .Update()
                    .MoveNext()
                    n2 += 1
                Loop
            End With
        Next

        nw.CloseDB()

        Dim Diff As TimeSpan = DateTime.Now - start0
        Dim milliseconds = CInt(Diff.TotalMilliseconds)

        Return ""
    End Function
    ''' <summary>
    ''' Opens the RET0104 file under DatosDir through the path constructor, closes it and deletes
    ''' the .nsw file of the same name. The If blocks are empty, and Stop pauses between the steps.
    ''' </summary>
    Public Function Test7() As String

        Stop
        Dim ne As String = DatosDir & "RET0104.nsd"
        Dim nw As String = DatosDir & "RET0104.nsw"

        If File.Exists(nw) Then
        End If
        Stop
        Dim tt As New NSFile(ne, System.Reflection.Assembly.GetExecutingAssembly, False)

        If File.Exists(nw) Then
        End If
        Stop
        tt.CloseDB()
        File.Delete(nw)

        Stop
        Return ""
    End Function
    ''' <summary>
    ''' Runs Test7 and returns its text; EXE's TEST option does not reach it.
    ''' </summary>
    Public Function Test() As String
        Dim Texto As String

        Texto = Test7()

        Return Texto
    End Function
End Class
