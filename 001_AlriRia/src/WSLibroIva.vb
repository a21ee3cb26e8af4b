Option Strict Off
Imports System.Web
Imports System.Web.Services

''' <summary>
''' Reads, edits, appends, deletes and lists records of a VAT book data file through
''' NSFileControl4.NSFile, and returns tab-separated text, "OK" or "ERROR" plus a message. Both
''' constructors go through Setup, which builds the VAT file path and a companion EXTRA file path
''' from DatosDir and a company fragment. Exe dispatches a pipe-separated option to
''' LeerRegistroLibroIva. GrabarRegistro, EliminarRegistro2 and Consultarlibro take their input from
''' the Menu M, which only the Menu constructor sets. Each method opens its own file handle and
''' closes it in a Finally block, so no open file is kept between calls.
''' </summary>
Public Class WSLibroIva

    ''' <summary>
    ''' Source of positional input values (GetValue), the record locator string HiddenData and the
    ''' value Count; set only by the first constructor.
    ''' </summary>
    Private M As Menu
    Private IVA1 As String = ""
    ''' <summary>
    ''' Path of the file holding journal lines, read by LeerRegistroLibroIva to derive a proposed
    ''' VAT record.
    ''' </summary>
    Private Extra1 As String = ""
    Private Empresa As String
    Private ConfigDir As String
    ''' <summary>
    ''' Pipe-split command: element 0 is the command name and element 1 its "~"-separated argument.
    ''' </summary>
    Private Opcion() As String
    Private DatosDir As String = ""

    ''' <summary>
    ''' Passes an empty option string, so Opcion becomes a single empty element and Exe returns ""
    ''' for objects built this way.
    ''' </summary>
    Sub New(ByVal M1 As Menu, DatosDir1 As String, Empresa1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1)
    End Sub


    Sub New(ByVal Configdir1 As String, DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub


    Private Sub Setup(ByVal ConfigDir1 As String, DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        ' Splitting "" yields a one-element array, so Opcion(0) always exists but Opcion(1) may
        ' not.
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        ' No separator is added between DatosDir and the file name, so DatosDir must already end
        ' with one; the company fragment sits between the fixed prefix and ".NSD".
        Dim Comun As String = Main1.GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir & "EXTRA" & Comun & ".NSD"
        IVA1 = DatosDir & "IVA01" & Comun & ".NSD"
    End Sub


    Public Function Exe() As String
        ' Only BUSCAREGISTROIVA is recognised; it needs Opcion(1), and a missing element throws
        ' here, outside any Try.
        Select Case Opcion(0)
            Case "BUSCAREGISTROIVA"
                Return LeerRegistroLibroIva(Opcion(1), Empresa)
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Returns a header line followed by at most one data row. The argument is split on "~" and
    ''' picks one of three modes: "#n" with n above zero reads record n by bookmark, "#0" builds a
    ''' row from a journal entry in the EXTRA file, and anything else filters by client/provider,
    ''' invoice number and invoice date taken from elements 0, 1 and 2.
    ''' </summary>
    Public Function LeerRegistroLibroIva(ByVal losfiltros As String, Empresa As String) As String
        ' When this setting is "1", the relation letters become T or C, otherwise S or R.
        Dim Total As String = Main1.GetTotal("IVAIGIC", DatosDir, Empresa)
        Dim filtros() As String
        filtros = Split(losfiltros, "~")
        Dim o1 As New NSFileControl4.NSFile("", "", False)
        Dim i As Integer, sb As New System.Text.StringBuilder()
        ' Pairs of field index and a code that replaces that field's FieldType in the header; for
        ' example field 13 is reported as name-521-length instead of name-type-length.
        Dim orden As Integer(,) = New Integer(,) _
            {{2, 54}, {3, 55}, {5, 51}, {6, 22}, {13, 521}, {14, 522}, {15, 53}, {16, 52}, {17, 520}}
        Try
            o1.OpenFile(IVA1, System.Reflection.Assembly.GetExecutingAssembly())
            ' Field 0 is skipped in both the header and every data row.
            For i = 1 To o1.FieldCount - 1
                Dim Existe As Boolean = False
                For j As Integer = 0 To orden.GetUpperBound(0)
                    If i = orden(j, 0) Then
                        sb.Append(o1.FieldName(i) & "-" & orden(j, 1) & "-" & o1.FieldLength(i))
                        Existe = True
                    End If
                Next
                If Not Existe Then sb.Append(o1.FieldName(i) & "-" & o1.FieldType(i) & "-" & o1.FieldLength(i))
                ' Tabs go only between fields, so the header has no trailing tab and ends with a
                ' line feed.
                If i < o1.FieldCount - 1 Then sb.Append(Chr(9))
            Next
            sb.Append(Chr(10))
            If losfiltros.StartsWith("#") Then
                ' For "#15~x", element 0 is "#15" and nA is 15; a non-numeric remainder throws and
                ' the outer Catch returns "ERROR" plus the message.
                Dim nA As Integer = CInt(filtros(0).Substring(1))
                If nA > 0 Then
                    o1.BookMark = nA
                    For i = 1 To o1.FieldCount - 1
                        sb.Append(o1.Fields(i))
                        If i <> o1.FieldCount - 1 Then
                            sb.Append(Chr(9))
                        End If
                    Next
                Else
                    Dim oExtra As New NSFileControl4.NSFile("", "", False)
                    With oExtra
                        Try
                            oExtra.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly())
                            If filtros(1).StartsWith("@") Then
                                .Filter("FECHA = " & filtros(1).Substring(1) & " AND ASIENTO = " & filtros(2), 0, 2000000000, "", "")
                                .MoveFirst()
                                filtros(1) = CStr(.BookMark)
                            Else
                                .BookMark = CInt(filtros(1))
                                .Filter("FECHA = " & .KField(1, 0) & " AND ASIENTO = " & .KField(3, 0), 0, 2000000000, "", "")
                                .MoveFirst()
                            End If
                            Dim nFactCli As Integer = 0
                            Dim nFactPrv As Integer = 0
                            Dim SerieFactura As String = ""
                            Dim CuentaIva As String = ""
                            Dim NumeroFactura As String = ""
                            ' Every line of the entry is scanned and classified by the prefix of
                            ' KField(2). The prefixes 43, 7, 477, 40, 41, 6 and 472 do not
                            ' overlap, so each line raises at most one counter, and a later
                            ' matching line overwrites the series, number or account found
                            ' earlier.
                            While Not .Eof
                                If .KField(2, 0).StartsWith("43") Then
                                    nFactPrv += 1
                                    SerieFactura = .KField(2, 0)
                                End If
                                If .KField(2, 0).StartsWith("7") Then
                                    nFactPrv += 1
                                    ' Hyphens are stripped from the invoice number only for lines
                                    ' whose account starts with 7, not for those starting with 6.
                                    NumeroFactura = .KField(6, 0).Replace("-", "")
                                End If
                                If .KField(2, 0).StartsWith("477") Then
                                    nFactPrv += 1
                                    CuentaIva = .KField(2, 0)
                                End If
                                If .KField(2, 0).StartsWith("40") Then
                                    nFactCli += 1
                                    SerieFactura = .KField(2, 0)
                                End If
                                If .KField(2, 0).StartsWith("41") Then
                                    nFactCli += 1
                                    SerieFactura = .KField(2, 0)
                                End If
                                If .KField(2, 0).StartsWith("6") Then
                                    nFactCli += 1
                                    NumeroFactura = .KField(6, 0)
                                End If
                                If .KField(2, 0).StartsWith("472") Then
                                    nFactCli += 1
                                    CuentaIva = .KField(2, 0)
                                End If
                                .MoveNext(True)
                            End While
                            Dim Relacionado As String = ""
                            ' A letter is set only when exactly one counter is nonzero; for
                            ' example nFactCli = 2, nFactPrv = 0 and Total = "1" give "T", while a
                            ' mix of both or neither leaves it empty.
                            If nFactCli > 0 And nFactPrv = 0 Then
                                If Total = "1" Then
                                    Relacionado = "T"
                                Else
                                    Relacionado = "S"
                                End If
                            ElseIf nFactPrv > 0 And nFactCli = 0 Then
                                If Total = "1" Then
                                    Relacionado = "C"
                                Else
                                    Relacionado = "R"
                                End If
                            End If
                            ' Returns the EXTRA cursor to the entry's starting line, because the
                            ' scan left it at the end, and fields 1, 3 and 22 are read from that
                            ' line below.
                            .BookMark = CInt(filtros(1))
                            For i = 1 To o1.FieldCount - 1
                                sb.Append(o1.Fields(i))
                                If i <> o1.FieldCount - 1 Then
                                    ' Each column is the VAT field text immediately followed by
                                    ' the value chosen for its index and then a tab; for example
                                    ' column 1 is field 1 followed by SerieFactura. The last field
                                    ' gets no suffix.
                                    Select Case i
                                        Case 1
                                            sb.Append(SerieFactura & Chr(9))
                                        Case 5
                                            sb.Append(NumeroFactura & Chr(9))
                                        Case 8
                                            sb.Append(.KField(3, 0) & Chr(9))
                                        Case 2 To 4, 6, 7
                                            sb.Append(Chr(9))
                                        Case 9
                                            sb.Append(CuentaIva & Chr(9))
                                        Case 10
                                            sb.Append(Relacionado & Chr(9))
                                        Case 20
                                            sb.Append(.KField(22, 0) & Chr(9))
                                        Case 11, 19
                                            sb.Append(.KField(1, 0) & Chr(9))
                                        Case Else
                                            sb.Append(Chr(9))
                                    End Select
                                End If
                            Next
                        Catch ex2 As Exception
                            ' Returning here still runs the inner Finally, closing the EXTRA file,
                            ' and then the outer one, closing the VAT file.
                            Return "ERROR" & ex2.Message
                        Finally
                            oExtra.CloseDB()
                        End Try
                    End With
                End If
            Else
                ' The filter values are inserted into the expression exactly as received.
                o1.Filter("CLIENTE/PROVEEDOR = " & filtros(0) & " AND FACTURA No. = " & filtros(1) & " AND FECHA FACTURA =" & filtros(2), 0, 2000000000, "", "")
                o1.MoveFirst()
                For i = 1 To o1.FieldCount - 1
                    sb.Append(o1.Fields(i))
                    If i <> o1.FieldCount - 1 Then
                        sb.Append(Chr(9))
                    End If
                Next
            End If
            Return sb.ToString()
        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            o1.CloseDB()
        End Try
    End Function


    ''' <summary>
    ''' Saves the Menu values. Any HiddenData starting with "#0" goes to IvaGrabarNuevo. Otherwise
    ''' the existing record is located, each field i is compared with Menu value i-1, and only the
    ''' differing fields are written back.
    ''' </summary>
    Public Function GrabarRegistro() As String
        If M.HiddenData.StartsWith("#0") Then
            Return IvaGrabarNuevo(M)
        Else
            Dim f As String = M.GetValue(0)
            Dim NA As String = M.GetValue(3)
            Dim FA As String = M.GetValue(10)
            Dim FF As String = M.GetValue(18)
            Dim NO As String = M.GetValue(7)
            Dim campos() As String
            Dim s As String
            Dim o1 As New NSFileControl4.NSFile("", "", False)
            Dim sb As New System.Text.StringBuilder
            Try
                o1.OpenFile(IVA1, System.Reflection.Assembly.GetExecutingAssembly())
                Dim i As Integer
                Dim Nk As Integer
                ' "#n" or "#n~..." gives bookmark n; otherwise the last Menu value is used as a
                ' bookmark when positive, else a filter is built on client/provider, entry number
                ' and accounting date taken from Menu values 0, 7 and 18.
                If M.HiddenData.StartsWith("#") Then
                    Dim nm As Integer = 0
                    If M.HiddenData.Contains("~") Then
                        nm = CInt(M.HiddenData.Split("~")(0).Substring(1))
                    Else
                        nm = CInt(M.HiddenData.Substring(1))
                    End If
                    o1.BookMark = nm
                Else
                    Dim s1 As String = M.GetValue(M.Count - 1)
                    If Val(s1) > 0 Then
                        o1.BookMark = CInt(s1)
                    Else
                        o1.Filter("CLIENTE/PROVEEDOR = " & f &
                              " AND ASIENTO (DOC) CONTABLE = " & NO &
                              " AND FECHA CONTABLE =" & FF, 0, 2000000000, "", "")
                        o1.MoveFirst()
                    End If
                End If
                s = ""
                If o1.RecordCount <> 0 Then
                    For i = 1 To o1.FieldCount - 1
                        ' Type 8 fields are zero-padded to their length before comparing; for
                        ' example value 42 in a field of length 6 becomes "000042", and lengths
                        ' above 10 still pad to only 10 zeros. Types 3, 6 and 7 are compared after
                        ' rounding to 2 decimals, so 10.004 and 10.001 count as equal.
                        Select Case o1.FieldType(i)
                            Case 8
                                If Format(Val(o1.Fields(i)), Right("0000000000", o1.FieldLength(i))) <> UCase(Trim(M.GetValue(i - 1))) Then
                                    s = s & CStr(i) & "~"
                                End If
                            Case 3, 6, 7
                                If Main1.RoundD(CDbl(o1.Fields(i)), 2) <> Main1.RoundD(CDbl(M.GetValue(i - 1)), 2) Then
                                    s = s & CStr(i) & "~"
                                End If
                            Case 5
                                ' A type 5 field at index 38 is never marked as changed, and every
                                ' other type 5 field is always marked, so it is rewritten on each
                                ' save.
                                If i = 38 Then
                                Else
                                    s = s & CStr(i) & "~"
                                End If
                            Case Else
                                If Trim(UCase(o1.Fields(i))) <> UCase(Trim(M.GetValue(i - 1))) Then
                                    s = s & CStr(i) & "~"
                                End If
                        End Select
                    Next
                Else
                    Return "ERROR Registro no encontrado"
                End If
                ' The list ends with "~", so its last element is empty and stops the loop below.
                ' With no differences the loop writes nothing, but Edit and Update still run.
                campos = Split(s, "~")
                o1.Edit()
                Dim nt As Integer = UBound(campos)
                For i = 0 To nt
                    If Trim(campos(i)) = "" Then Exit For
                    Nk = CInt(campos(i))
                    ' Field 6 stores only the first two characters of its Menu value.
                    If Nk = 6 Then
                        o1.Fields(Nk) = Left(M.GetValue(Nk - 1), 2)
                    Else
                        o1.Fields(Nk) = M.GetValue(Nk - 1)
                    End If
                Next
                o1.Update()
                Return "OK"
            Catch ex As Exception
                Return "ERROR " & ex.Message
            Finally
                o1.CloseDB()
            End Try
        End If
    End Function


    ''' <summary>
    ''' Appends a record whose fields 1 to Count come from Menu values 0 to Count-1, so the Menu
    ''' must not hold more values than the file has fields after field 0. For field 12, the value
    ''' "0000000000" is replaced by an order number from GetOrden, which uses the company and Menu
    ''' value 9.
    ''' </summary>
    Private Function IvaGrabarNuevo(ByVal m As Menu) As String
        Dim o1 As New NSFileControl4.NSFile("", "", False)
        With o1
            Try
                o1.OpenFile(IVA1, System.Reflection.Assembly.GetExecutingAssembly())
                .AddNew()

                Dim n1 As Integer = m.Count
                For i As Integer = 1 To n1
                    If i = 12 Then
                        If m.GetValue(i - 1) = "0000000000" Then
                            .Fields(i) = MainMenu.SharedSubs.GetOrden(m.Empresa, m.GetValue(9), DatosDir)
                        Else
                            .Fields(i) = m.GetValue(i - 1)
                        End If
                    Else
                        .Fields(i) = m.GetValue(i - 1)

                    End If
                Next
                .Update()
                Return "OK"
            Catch ex As Exception
                Return "ERROR " & ex.Message
            Finally
                .CloseDB()
            End Try
        End With
    End Function


    ''' <summary>
    ''' HiddenData must be "#" followed only by a number, because a "~" suffix makes CInt throw. The
    ''' delete runs only if the bookmark still reads above zero after positioning, and "OK" is
    ''' returned in both cases.
    ''' </summary>
    Public Function EliminarRegistro2() As String
        Dim o1 As New NSFileControl4.NSFile("", "", False)
        Dim n As Integer

        Try
            o1.OpenFile(IVA1, System.Reflection.Assembly.GetExecutingAssembly())
            n = CInt(M.HiddenData.Substring(1))
            o1.BookMark = n
            If o1.BookMark > 0 Then
                o1.Delete(n, False)
            End If
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            o1.CloseDB()
        End Try
    End Function


    ''' <summary>
    ''' Builds a filter from Menu values 0 to 8 and lists every matching record. Value 0 selects the
    ''' S/R/T/C letter; values 1 and 2 bound CLIENTE/PROVEEDOR, 3 and 4 FECHA FACTURA, 5 and 6
    ''' NUMERO DE ORDEN, and 7 and 8 FECHA CONTABLE. Each range is added only when it differs from
    ''' its open default.
    ''' </summary>
    Public Function Consultarlibro() As String
        Dim o1 As New NSFileControl4.NSFile("", "", False)
        Dim PRV1 As String = M.GetValue(0)
        Dim PRV2 As String = M.GetValue(1)
        Dim FEC1 As String = M.GetValue(2)
        Dim FEC2 As String = M.GetValue(3)
        Dim ORD1 As String = M.GetValue(4)
        Dim ORD2 As String = M.GetValue(5)
        Dim FCO1 As String = M.GetValue(6)
        Dim FCO2 As String = M.GetValue(7)
        Dim FF1 As String = M.GetValue(8)
        Dim s As String = ""
        Dim sb As New System.Text.StringBuilder
        Try
            ' Takes the character after the first "("; for example "Soportado (S)" gives "S". With
            ' no "(", InStr returns 0 and the first character is used. Because s is never empty
            ' after this line, every later range is joined with AND.
            s = "S/R/T/C = " & Mid(PRV1, InStr(PRV1, "(") + 1, 1)
            If PRV2 <> "0" Or FEC1 <> "9999999999" Then
                If Trim(s) <> "" Then s = s & " AND "
                s = s & "CLIENTE/PROVEEDOR >=" & PRV2 &
                " AND CLIENTE/PROVEEDOR <= " & FEC1
            End If
            ' A date range is skipped when it starts with "01/01" and ends with "31/12", whatever
            ' the year.
            If Mid(FEC2, 1, 5) <> "01/01" Or Mid(ORD1, 1, 5) <> "31/12" Then
                If Trim(s) <> "" Then s = s & " AND "
                s = s & "FECHA FACTURA >=" & FEC2 &
                " AND FECHA FACTURA <=" & ORD1
            End If
            If ORD2 <> "0000000000" Or FCO1 <> "9999999999" Then
                If Trim(s) <> "" Then s = s & " AND "
                s = s & "NUMERO DE ORDEN>=" & ORD2 &
                " AND NUMERO DE ORDEN <=" & FCO1
            End If
            If Mid(FCO2, 1, 5) <> "01/01" Or Mid(FF1, 1, 5) <> "31/12" Then
                If Trim(s) <> "" Then s = s & " AND "
                s = s & "FECHA CONTABLE >=" & FCO2 &
                " AND FECHA CONTABLE <=" & FF1
            End If
            o1.OpenFile(IVA1, System.Reflection.Assembly.GetExecutingAssembly())
            If Trim(s) <> "" Then o1.Filter(s, 0, 2000000000, "", "")
            o1.MoveFirst()
            sb.Clear()
            While Not o1.Eof
                Dim i As Integer
                ' Unlike the other methods, every field, including the last, is followed by a tab.
                For i = 1 To o1.FieldCount - 1
                    sb.Append(o1.Fields(i).Trim())
                    sb.Append(Chr(9))
                Next
                ' Each row ends with four key fields and the bookmark, each followed by "~", so
                ' the caller can address the record later; NUL characters are removed from the
                ' whole result.
                sb.Append(o1.KField(1, 0) & "~" & o1.KField(5, 0) & "~" & o1.KField(11, 0) & "~" & o1.KField(8, 0) & "~" & CStr(o1.BookMark) & "~")
                sb.Append(Chr(10))
                o1.MoveNext(True)
            End While
            Return sb.ToString.Replace(Chr(0), "")
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            o1.CloseDB()
        End Try
        Return ""
    End Function


End Class
