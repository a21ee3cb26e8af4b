' Checks the withholding ledger (table RET01) against journal entries (table EXTRA), and reads and
' edits the retention key settings and catalogues. CotejarRetenciones reports problems in two
' passes, and Rellenadatos adds each problem to one numbered text section. CompruebaClaveyCuenta
' tests an account against the account list stored for a key, and PutClaveRetenciones writes that
' list. The catalogue functions turn resource text lines into comma-joined "code-description"
' lists through a shared line reader. The query and totals functions open RET01, filter it, and
' return tab-separated text, closing the table in a Finally block.
Imports System.Text
Imports NSFileControl4

Partial Module LgVarios


    'Cotejar apuntes art 113
    ' Se basa en 2 tablas EXTRA.NST, y RET01.nst
    ' Fases:
    '       Diario
    '                un recorrido por diario seleccionando solo las cuentas de retencion  (Recorrido limitado)
    '                en el card de retenciones EXTRA hay los apuntes realizados en diario
    '                c(Recorrido limitado)omprueba si existe el asiento (EXTRA) en LIBRO (RET01)
    '                Comrpueba que el importe sea el mismo (Cuenta de retencion)
    '                No importa la cuenta de cliente (Se comprueba sólo la existencia del cliente)
    '       Libro
    '       Recorrido sobre libro de retenciones (Recorrido completo de la tabla.)
    '            Se comprueban las clave 
    '            Aqui no se puede comprobar importe ni cuenta.... Para ello habria que tomar el asiento contable (Ver si hay problemas)

    Public Function CotejarRetenciones(LAEMPRESA As String, DATOSDIR As String) As String
        Dim Ext As New NSFile("", "", False)
        Dim R As New NSFile("", "", False)
        Dim Cuentaretencion(1) As String
        Dim Sbfind As New StringBuilder
        Dim TOTALCUENTAR As Double
        ' Sections 1 to 5 hold the five error kinds that Rellenadatos can add. Each section gets
        ' its title only on its first entry, so a section that never gets an entry stays empty.
        Dim SBerr(6) As StringBuilder
        Dim Situado As String
        Dim EXTRADATO As Double
        Dim ExisteReg As Boolean
        For i As Integer = 0 To 5
            SBerr(i) = New StringBuilder
            SBerr(i).Append("")
        Next
        'Cuenta de retencion
        'Cuenta de retencion del cliente. 
        Cuentaretencion(1) = GET_TOTAL("Cuenta Retencion client", DATOSDIR & LAEMPRESA)
        Cuentaretencion(0) = GET_TOTAL("Cuenta Retencion", DATOSDIR & LAEMPRESA)
        MainMenu.SharedSubs.OpenTable(R, LAEMPRESA, "RET01", DATOSDIR)
        MainMenu.SharedSubs.OpenTable(Ext, LAEMPRESA, "EXTRA", DATOSDIR)
        ' The trailing "*" keeps every EXTRA row whose account begins with the main retention
        ' account. The filter is applied before the sort, so only those rows are sorted.
        Ext.Filter("Cuenta =" & Cuentaretencion(0) & "*", 0, 2000000000, "", "")
        Ext.MoveFirst()
        Ext.Sort("cuenta+asiento")
        Ext.MoveFirst()
        Dim A1, A2, A3, A4 As Boolean
        While Not (Ext.Eof)
            ExisteReg = False
            A1 = False : A2 = False : A3 = False : A4 = False
            ' The key is the trimmed account plus the entry number from the current row. Because
            ' rows are sorted by account and entry, lines of the same entry on the same account
            ' are checked only once, at their first row.
            If InStr(UCase(Sbfind.ToString), Trim(Ext.KField(2, 0)) & Trim(Ext.KField(3, 0))) = 0 Then 'Solo cotejamos 1 vez por asiento
                Sbfind.Append(Trim(Ext.KField(2, 0)) & Trim(Ext.KField(3, 0)) & "|")
                Situado = Ext.KField(2, 0).Trim
                'Cuenta de retencion
                If InStr("ABC", Ext.KField(8, 0)) = 0 AndAlso (Ext.KField(5, 0) = "2" Or Ext.KField(5, 0) = "H") Then
                    EXTRADATO = Math.Abs(CDbl(Ext.KField(6, 0)))
                    ' This narrows the ledger to records with the same entry number and date as
                    ' the journal row; the inner loop then looks for a matching account among
                    ' them.
                    R.Filter("ASIENTO (DOC) CONTABLE =" & Ext.KField(3, 0) & " and FECHA CONTABLE = " & Ext.KField(1, 0), 0, 2000000000, "", "")
                    R.MoveFirst()
                    If R.RecordCount = 0 Then
                        ExisteReg = False
                    Else
                        ExisteReg = True
                        While Not (R.Eof)
                            ' A match needs the same trimmed account and equal amounts. The
                            ' journal amount is taken as an absolute value first, so a negative
                            ' journal line can match a positive ledger amount. Both amounts go
                            ' through RoundD with 2 before being compared.
                            If Trim(Situado) = Trim(R.KField(9, 0)) And (RoundD(EXTRADATO, 2) = RoundD(CDbl(R.KField(29, 0)), 2)) Then
                                A1 = True
                                Exit While
                            End If
                            R.MoveNext(True)
                        End While
                        If A1 = False Then
                            Dim Nerr As Integer = 2
                            Rellenadatos(R, Ext, SBerr, Nerr)
                        End If
                    End If
                    ' When no ledger record has this entry and date, only error 1 is logged. Error
                    ' 2 is logged only when records exist but none matches both account and
                    ' amount.
                    If ExisteReg = False Then
                        Dim Nerr As Integer = 1
                        Rellenadatos(R, Ext, SBerr, Nerr)
                    End If
                End If
            End If
            Ext.MoveNext(True)
        End While
        ' The second pass clears the filter and walks the whole ledger. It checks each record on
        ' its own, without looking at the journal.
        R.Filter("", 0, 2000000000, "", "")
        R.MoveFirst()
        While Not (R.Eof)
            A2 = False : A3 = False : A4 = False
            If Trim(R.KField(9, 0)) <> "" Then A3 = True
            If IsDate(R.KField(26, 0)) Then A2 = True
            If A3 = True Then
                ' The key check runs only when an account is present. A blank account therefore
                ' leaves A4 false, so that record is reported under both section 5 and section 3.
                If CompruebaClaveyCuenta(R.KField(7, 0), R.KField(9, 0), DATOSDIR & LAEMPRESA) = True Then A4 = True
            End If
            If A2 = False Then Rellenadatos(R, Ext, SBerr, 4)
            If A4 = False Then Rellenadatos(R, Ext, SBerr, 5)
            If A3 = False Then Rellenadatos(R, Ext, SBerr, 3)

            R.MoveNext(True)
        End While
        R.CloseDB()
        Ext.CloseDB()
        ' Section 0 is left out. Every remaining section is followed by a line feed, even when it
        ' is empty, so the caller always gets five blocks in a fixed order.
        Return SBerr(1).ToString & vbLf & SBerr(2).ToString & vbLf & SBerr(3).ToString & vbLf & SBerr(4).ToString & vbLf & SBerr(5).ToString & vbLf
    End Function
    ''' <summary>
    ''' Adds one line to section Nerr. On the section's first use it adds the title first, so titles
    ''' are never repeated. Sections 1 and 2 read the current journal row, and sections 3 to 5 read
    ''' the current ledger row, so the caller must leave the right cursor on the offending record.
    ''' Any exception is ignored, and the function always returns "".
    ''' </summary>
    Public Function Rellenadatos(R1 As NSFile, Ex1 As NSFile, ByRef Sberrores() As StringBuilder, Nerr As Integer) As String
        Try
            If Trim(Sberrores(Nerr).ToString) = "" Then
                'Titulo
                Select Case Nerr
                    Case 1
                        Sberrores(Nerr).Append("Revise apuntes inexistentes")
                        Sberrores(Nerr).Append(vbLf)
                    Case 2
                        Sberrores(Nerr).Append("Revise cuentas e importe entre Diario y Libro:")
                        Sberrores(Nerr).Append(vbLf)
                    Case 3
                        Sberrores(Nerr).Append("No existe la cuenta de retencion en el libro.")
                        Sberrores(Nerr).Append(vbLf)
                    Case 4
                        Sberrores(Nerr).Append("Revise Fecha de cobro. Fecha incorrecta o vacia")
                        Sberrores(Nerr).Append(vbLf)
                    Case 5
                        Sberrores(Nerr).Append("Revise Cuenta de retencion y clave asignada")
                        Sberrores(Nerr).Append(vbLf)
                        Sberrores(Nerr).Append("Cuenta no coincide con la clave seleccionada.")
                        Sberrores(Nerr).Append(vbLf)
                End Select
            End If
            Select Case Nerr
                Case 1, 2
                    Sberrores(Nerr).Append("")
                    Sberrores(Nerr).Append(vbTab)
                    Sberrores(Nerr).Append(Ex1.KField(1, 0).Trim)
                    Sberrores(Nerr).Append(vbTab)
                    Sberrores(Nerr).Append(Ex1.KField(3, 0).Trim)
                    Sberrores(Nerr).Append(vbTab)
                    If Nerr = 2 Then
                        ' Only section 2 shows the journal account and the absolute amount, so the
                        ' user can compare them with the ledger record that did not match.
                        Sberrores(Nerr).Append("Cuenta Diario: " & Ex1.KField(2, 0) & "  Importe Diario: " & Math.Abs(CDbl(Ex1.KField(6, 0))))
                    Else
                        Sberrores(Nerr).Append("")
                    End If
                    Sberrores(Nerr).Append(vbLf)
                Case 3, 4, 5
                    Sberrores(Nerr).Append("")
                    Sberrores(Nerr).Append(vbTab)
                    Sberrores(Nerr).Append(R1.KField(21, 0).Trim)
                    Sberrores(Nerr).Append(vbTab)
                    Sberrores(Nerr).Append(R1.KField(8, 0).Trim)
                    Sberrores(Nerr).Append(vbTab)
                    If Nerr = 4 Then
                        Sberrores(Nerr).Append("Cuenta: " & R1.KField(9, 0) & " Fecha Asiento: " & R1.KField(21, 0) & " Asiento: " & R1.KField(8, 0))
                    ElseIf Nerr = 5 Then
                        Sberrores(Nerr).Append("Cuenta Libro: " & R1.KField(9, 0) & " Clave Libro: " & R1.KField(7, 0))
                    Else
                        Sberrores(Nerr).Append("")
                    End If
                    Sberrores(Nerr).Append(vbLf)
            End Select
        Catch ex As Exception

        End Try
        Return ""
    End Function
    'Comprobar que la cuenta de retencion corresponde a la clave
    Public Function CompruebaClaveyCuenta(laclave As String, Lacuenta As String, LAEMPRESA As String) As Boolean
        Try
            Dim s As String
            Select Case laclave
                Case "S"
                    laclave = "SOCIOS"
                    s = GET_TOTAL("SOCIOS", LAEMPRESA)
                Case "R"
                    laclave = "ARRENDAMIENTOS"
                    s = GET_TOTAL("ARRENDAMIENTOS", LAEMPRESA)
                Case Else
                    s = GET_TOTAL("Clave" & laclave, LAEMPRESA)
            End Select
            CompruebaClaveyCuenta = True
            Dim X() As String = Split(s, ",")
            For I As Integer = 0 To UBound(X)
                If InStr(X(I), ":") Then
                    Dim Y() As String = Split(X(I), ":")
                    ' Range ends are compared as strings, not numbers. So "4751" falls inside
                    ' "4750:4759", but accounts of different lengths may not sort the way their
                    ' numeric values do.
                    If Lacuenta >= Y(0) And Lacuenta <= Y(1) Then
                        Return True
                    End If
                Else
                    ' A list saved with a trailing comma leaves an empty last item, which only
                    ' matches an empty account.
                    If Trim(Lacuenta) = Trim(X(I)) Then
                        Return True
                    End If
                End If
            Next
            CompruebaClaveyCuenta = False
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a description of the RET01 columns from field 1 onward, as name-type-length. The tab
    ''' is appended after every column, so the text ends with a tab. On any error it returns "", and
    ''' the table is closed either way.
    ''' </summary>
    Public Function CABECERASRETENCION(Empresa As String, Datosdir As String) As String
        Dim R As New NSFileControl4.NSFile("", "", False)
        Dim Sb As New System.Text.StringBuilder
        Try
            MainMenu.SharedSubs.OpenTable(R, Empresa, "RET01", Datosdir)
            R.MoveFirst()
            Sb.Clear()
            For I As Integer = 1 To R.FieldCount - 1
                Sb.Append(R.FieldName(I) & "-" & R.FieldType(I) & "-" & R.FieldLength(I))
                If I <= R.FieldCount - 1 Then Sb.Append(vbTab)
            Next
            Return Sb.ToString
        Catch ex As Exception

        Finally
            R.CloseDB()
        End Try
        Return ""
    End Function

    'Funcion que devuelve todas las claves de retencion en formato X-DESCRIPCION
    Public Function GetClavesRetenciones() As String
        Dim LstData As New List(Of String)
        Dim Resource() As String = RetentionResourceLines("RETENCIONES_CLAVES.TXT")
        For Each Linea As String In Resource
            ' The limit of 3 parts keeps any further "@" inside the third part, so a line never
            ' splits into more than three pieces.
            Dim Partido() As String = Linea.Split(New Char() {"@"c}, 3, StringSplitOptions.None)
            If Partido.Length = 3 Then
                Dim Clave As String = Partido(0).Trim.ToUpperInvariant
                If Clave.Length = 1 Then
                    LstData.Add(Clave & "-" & RetentionTransportDescription(Partido(1)))
                End If
            End If
        Next
        Return String.Join(",", LstData)
    End Function
    'HAsta 03/03/2023 se devolvia X-3 dígitos, ahora se devuelve X-DESCRIPCION ACEPTANDO LOS TRES TIPOS
    Public Function GetSubclavesRetenciones(Laclave As String) As String
        Dim ClaveSelect As String = Laclave.Trim.ToUpperInvariant
        If ClaveSelect.Length <> 1 Then Return ""
        Dim LstData As New List(Of String)
        Dim Resource() As String = RetentionResourceLines("Retenciones_relaciones.txt")
        For Each Linea As String In Resource
            Dim Partes() As String = Linea.Split(New Char() {"@"c}, 2, StringSplitOptions.None)
            If Partes.Length = 2 AndAlso Partes(0).Trim.Equals(ClaveSelect, StringComparison.OrdinalIgnoreCase) Then
                Dim Selects() As String = Partes(1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each Item As String In Selects
                    Dim Opcion As String = RetentionCatalogOption(Item.Trim)
                    If Opcion <> "" Then LstData.Add(Opcion)
                Next
                Exit For
            End If
        Next
        If LstData.Count = 0 Then Return ""
        ' A non-empty result starts with a comma, so a caller can add it straight after its own
        ' list. An unknown key or an empty match returns "" with no comma.
        Return "," & String.Join(",", LstData)
    End Function
    'Devuelve todos los códigos en formato X-DESCRIPCION
    Public Function GetTodasSubclavesRetenciones() As String
        Dim LstData As New List(Of String)
        Dim Resource() As String = RetentionResourceLines("RETENCIONES_CLAVES.TXT")
        For Each Linea As String In Resource
            Dim Partido() As String = Linea.Split(New Char() {"@"c}, 3, StringSplitOptions.None)
            If Partido.Length = 3 AndAlso Partido(0).Trim.Length = 3 Then
                LstData.Add(Partido(0).Trim.ToUpperInvariant & "-" & RetentionTransportDescription(Partido(1)))
            End If
        Next
        Return String.Join(",", LstData)
    End Function

    ''' <summary>
    ''' Returns "CODE-description" for a three-character code, with the code upper-cased, or "" when
    ''' it is not in the catalogue. The resource is loaded again on each call.
    ''' </summary>
    Private Function RetentionCatalogOption(Codigo As String) As String
        Dim Clave As String = Codigo.Trim.ToUpperInvariant
        If Clave.Length <> 3 Then Return ""

        Dim Resource() As String = RetentionResourceLines("RETENCIONES_CLAVES.TXT")
        For Each Linea As String In Resource
            Dim Partido() As String = Linea.Split(New Char() {"@"c}, 3, StringSplitOptions.None)
            If Partido.Length = 3 AndAlso Partido(0).Trim.Equals(Clave, StringComparison.OrdinalIgnoreCase) Then
                Return Clave & "-" & RetentionTransportDescription(Partido(1))
            End If
        Next
        Return ""
    End Function

    Private Function RetentionResourceLines(ResourceName As String) As String()
        ' A loaded text that starts with "ERROR" is treated as a failed load, and callers then get
        ' an empty list.
        Dim Contenido As String = MainMenu.SharedSubs.LoadResource(ResourceName, True)
        If Contenido.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
            Return Array.Empty(Of String)()
        End If
        ' Windows and old Mac line endings are both turned into line feeds before splitting, and
        ' blank lines are dropped, so callers see only non-empty lines.
        Return Contenido.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function RetentionTransportDescription(Description As String) As String
        ' Commas become spaces because callers join their entries with commas. A description "a,
        ' b" therefore becomes "a  b" and cannot break the list apart.
        Return Description.Trim.Replace(",", " ")
    End Function


    ''' <summary>
    ''' Reads client range, date range and key from menu values 0 to 4, and builds a filter only
    ''' from the conditions that differ from their full-range defaults. Each returned line starts
    ''' with a composite "~"-separated reference ending in the record bookmark, then a tab, then
    ''' every field from 1 onward separated by tabs.
    ''' </summary>
    Public Function ConsultarLibroRetenciones(m As Menu, Datosdir As String) As String
        Dim LafraString As String = Datosdir & m.Empresa & ".nst"
        Dim R As New NSFile("", "", False)
        Dim LafraCel() As String
        Try
            MainMenu.SharedSubs.OpenTable(R, m.Empresa, "Ret01", Datosdir)
            Dim Del As String = m.GetValue(0)
            Dim Al As String = m.GetValue(1)
            Dim Fedel As String = m.GetValue(2)
            Dim Fealf As String = m.GetValue(3)
            Dim Clave As String = m.GetValue(4)

            Dim FILTRO As String = ""
            'Analizamos el cliente
            Dim SB As New StringBuilder
            FILTRO = ""
            ' The client range "0" to "9999999999" counts as "all clients" and adds no condition.
            If (Del <> "0" Or Al <> "9999999999") Then
                If Trim(FILTRO) <> "" Then FILTRO = FILTRO & " AND "
                FILTRO = FILTRO & "CLIENTE/PROVEEDOR >=" & Del & " AND CLIENTE/PROVEEDOR <= " & Al
            End If

            'Analizamos las fechas
            If Mid(Fedel, 1, 5) <> "01/01" Or Mid(Fealf, 1, 5) <> "31/12" Then
                If Trim(FILTRO) <> "" Then FILTRO = FILTRO & " AND "
                FILTRO = FILTRO & "FECHA FACTURA >=" & Fedel & " AND FECHA FACTURA <=" & Fealf
            End If
            'Analizamos la clave
            LafraCel = Split(Clave, "-")
            If LafraCel(0).ToUpper <> "TODAS LAS CLAVES" Then
                If Trim(FILTRO) <> "" Then FILTRO = FILTRO & " AND "
                FILTRO = FILTRO & "CLAVE =" & LafraCel(0)
            End If

            ' With no conditions the table stays unfiltered, and every record is listed.
            If Trim(FILTRO) <> "" Then R.Filter(FILTRO, 0, 2000000000, "", "")
            R.MoveFirst()
            SB.Clear()
            While R.Eof = False
                SB.Append(R.KField(1, 0).Trim & "~" & R.KField(5, 0).Trim & "~" & R.KField(11, 0).Trim & "~" & R.KField(8, 0).Trim & "~" & R.BookMark & "~")
                SB.Append(vbTab)
                For I As Integer = 1 To R.FieldCount - 1
                    SB.Append(R.Fields(I).Trim)
                    If I <> R.FieldCount - 1 Then
                        SB.Append(vbTab)
                    End If
                Next
                SB.Append(vbLf)
                R.MoveNext(True)
            End While
            ' NUL characters from padded fields are removed before the text is returned.
            Return SB.ToString.Replace(Chr(0), "")
        Catch ex As Exception

        Finally
            R.CloseDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Totals base and withheld amount per key and percentage, for records whose month falls
    ''' between menu values 1 and 2. Each group line shows the summed base, the percentage, the base
    ''' times the percentage over 100, and the summed amount. A final TOTAL line follows. A record
    ''' whose date field cannot be converted raises, and the function returns "".
    ''' </summary>
    Public Function AcumuladosRetenciones(m As Menu, Datosdir As String) As String
        Dim LafraString As String = Datosdir & m.Empresa & ".nst"
        Dim R As New NSFile("", "", False)
        Dim ConceptoAnterior As String = ""
        Dim Clave As String = m.GetValue(0)
        Dim Del As String = m.GetValue(1)
        Dim Al As String = m.GetValue(2)
        Dim ConceptoRet As String = ""
        Dim I As Integer
        Dim AcumTotalBase, AcumTotalcuota, AcumBase, AcumCuota, PorcentajeRet As Double
        Dim RetAnterior As String = ""
        Dim Sb As New StringBuilder
        Dim SbPantalla As New StringBuilder
        Try
            MainMenu.SharedSubs.OpenTable(R, m.Empresa, "Ret01", Datosdir)

            If Trim(Clave) <> "" Then
                R.Filter("CLAVE=" & Clave, 0, 2000000000, "", "")
                R.MoveFirst()
            End If
            With R
                ' Sorting by key and percentage makes each key-plus-percentage group contiguous.
                ' Only that lets a group be written out as soon as a new one starts.
                .Sort("CLAVE+%RETENCION")
                .MoveFirst()
                While .Eof = False
                    I = Month(CDate(.KField(21, 0)))
                    If I >= Val(Del) And I <= Val(Al) Then
                        ' SbPantalla holds the "~"-separated group keys already seen. A key found
                        ' there means the record belongs to the open group, so its amounts are
                        ' added to it.
                        If InStr(SbPantalla.ToString, Trim(.KField(7, 0)) & Trim(.KField(13, 0))) <> 0 Then
                            AcumBase = AcumBase + RoundD(CDbl(.KField(6, 0)), 2)
                            AcumCuota = AcumCuota + RoundD(CDbl(.KField(31, 0)), 2)
                        Else
                            If Trim(SbPantalla.ToString) <> "" Then
                                Sb.Append("Clave " & ConceptoRet)
                                Sb.Append(vbTab)
                                Sb.Append(AcumBase)
                                Sb.Append(vbTab)
                                Sb.Append(PorcentajeRet)
                                Sb.Append(vbTab)
                                ' For example, a base of 1000 at 15 percent gives 150. It is
                                ' printed next to the summed ledger amount so the two can be
                                ' compared.
                                Sb.Append(AcumBase * PorcentajeRet / 100.0)
                                Sb.Append(vbTab)
                                Sb.Append(AcumCuota)
                                Sb.Append(vbLf)
                                ' A blank line is added when the key of the new record differs
                                ' from the last one noted. This separates the groups of one key
                                ' from those of the next.
                                If Trim(.KField(7, 0)) <> RetAnterior Then
                                    Sb.Append(vbLf)
                                    RetAnterior = Trim(.KField(7, 0))
                                End If
                            End If
                            SbPantalla.Append(Trim(.KField(7, 0)) & Trim(.KField(13, 0)) & "~")
                            ' The grand totals take the group just written. On the first group
                            ' these are still zero, so nothing is counted twice.
                            AcumTotalBase = AcumTotalBase + AcumBase
                            AcumTotalcuota = AcumTotalcuota + AcumCuota
                            AcumBase = 0
                            AcumCuota = 0
                            ConceptoRet = Trim(.KField(7, 0))
                            PorcentajeRet = RoundD(CDbl(.KField(13, 0)), 2)
                            AcumBase = AcumBase + RoundD(CDbl(.KField(6, 0)), 2)
                            AcumCuota = AcumCuota + RoundD(CDbl(.KField(31, 0)), 2)
                        End If
                    End If
                    .MoveNext(True)
                End While
                ' After the loop the last open group has not been written yet. It is written here
                ' and added to the grand totals.
                If Trim(SbPantalla.ToString) <> "" Then
                    Sb.Append("Clave " & ConceptoRet)
                    Sb.Append(vbTab)
                    Sb.Append(AcumBase)
                    Sb.Append(vbTab)
                    Sb.Append(PorcentajeRet)
                    Sb.Append(vbTab)
                    Sb.Append(AcumBase * PorcentajeRet / 100.0)
                    Sb.Append(vbTab)
                    Sb.Append(AcumCuota)
                    Sb.Append(vbLf)
                    If Trim(.KField(7, 0)) <> RetAnterior Then
                        Sb.Append(vbLf)
                        RetAnterior = Trim(.KField(7, 0))
                    End If
                    AcumTotalBase = AcumTotalBase + AcumBase
                    AcumTotalcuota = AcumTotalcuota + AcumCuota
                End If
                Sb.Append(vbLf)
                Sb.Append(vbLf)
                Sb.Append("TOTAL")
                Sb.Append(vbTab)
                Sb.Append(AcumTotalBase)
                Sb.Append(vbTab)
                Sb.Append("")
                Sb.Append(vbTab)
                Sb.Append("")
                Sb.Append(vbTab)
                Sb.Append(AcumTotalcuota)
                Sb.Append(vbLf)
            End With
            Return Sb.ToString
        Catch ex As Exception

        Finally
            R.CloseDB()
        End Try
        Return ""
    End Function

#Region "Retenciones"
    ''' <summary>
    ''' Values 1 to 12 map to setting names "ClaveA" to "ClaveL" through character code 64 plus the
    ''' value, so "3" gives 67, which is "C", giving "ClaveC". Values 13 to 18 map to fixed setting
    ''' names. Any other value returns "".
    ''' </summary>
    Public Function GetClaveRetenciones(Parametros As String, Empresa As String, Datosdir As String) As String
        Dim Fichero As String = Datosdir + Empresa + ".nst"
        Dim Resultado As String = "" : Dim Letra As Integer
        Letra = 64 + CInt(Parametros)
        Try
            Select Case Val(Parametros)
                Case 1 To 12
                    Resultado = GET_TOTAL("Clave" & Chr(Letra), Fichero)
                Case 13
                    Resultado = GET_TOTAL("Especie", Fichero)
                Case 14
                    Resultado = GET_TOTAL("Ret_especie", Fichero)
                Case 15
                    Resultado = GET_TOTAL("GastosRet", Fichero)
                Case 16
                    Resultado = GET_TOTAL("ARRENDAMIENTOS", Fichero)
                Case 17
                    Resultado = GET_TOTAL("SOCIOS", Fichero)
                Case 18
                    Resultado = GET_TOTAL("CLIENTES", Fichero)
            End Select

            Return Resultado
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Clears a setting by writing an empty string under the name chosen from the value. It uses
    ''' the same mapping as GetClaveRetenciones. Values outside 1 to 18 write nothing but still
    ''' return "OK".
    ''' </summary>
    Public Function BorrarClaveRetenciones(Parametros As String, empresa As String, Datosdir As String) As String
        Dim Fichero As String = Datosdir + empresa + ".nst"
        Dim Letra As Integer = 64 + CInt(Parametros), SBDatos As String = ""
        Try
            Select Case Val(Parametros)
                Case 1 To 12
                    PUT_TOTAL("Clave" & Chr(Letra), SBDatos, Fichero)
                Case 13
                    PUT_TOTAL("Especie", SBDatos, Fichero)
                Case 14
                    PUT_TOTAL("Ret_especie", SBDatos, Fichero)
                Case 15
                    PUT_TOTAL("GastosRet", SBDatos, Fichero)
                Case 16
                    PUT_TOTAL("ARRENDAMIENTOS", SBDatos, Fichero)
                Case 17
                    PUT_TOTAL("SOCIOS", SBDatos, Fichero)
                Case 18
                    PUT_TOTAL("CLIENTES", SBDatos, Fichero)
            End Select
            Return "OK"
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds the stored list as "value1,value3,from:to" from menu values 1, 3, 5 and 6. A blank
    ''' value is left out, and the range is added only when both ends are filled. The list is
    ''' written under the name chosen by HiddenData, using the same mapping as GetClaveRetenciones.
    ''' Without a range the list keeps its trailing comma.
    ''' </summary>
    Public Function PutClaveRetenciones(m As Menu, Datosdir As String) As String
        Dim Fichero As String = Datosdir + m.Empresa + ".nst"
        Dim Letra As Integer = 64 + CInt(m.HiddenData), SBDatos As String = ""
        If Trim(m.GetValue(1)) <> "" Then SBDatos = m.GetValue(1).Trim & ","
        If Trim(m.GetValue(3)) <> "" Then SBDatos = SBDatos + m.GetValue(3).Trim & ","
        If Trim(m.GetValue(5)) <> "" And Trim(m.GetValue(6)) <> "" Then
            SBDatos = SBDatos + m.GetValue(5).Trim & ":" & m.GetValue(6).Trim
        End If
        Try
            Select Case Val(m.HiddenData)
                Case 1 To 12
                    PUT_TOTAL("Clave" & Chr(Letra), SBDatos, Fichero)
                Case 13
                    PUT_TOTAL("Especie", SBDatos, Fichero)
                Case 14
                    PUT_TOTAL("Ret_especie", SBDatos, Fichero)
                Case 15
                    PUT_TOTAL("GastosRet", SBDatos, Fichero)
                Case 16
                    PUT_TOTAL("ARRENDAMIENTOS", SBDatos, Fichero)
                Case 17
                    PUT_TOTAL("SOCIOS", SBDatos, Fichero)
                Case 18
                    PUT_TOTAL("CLIENTES", SBDatos, Fichero)
            End Select
            Return "OK"
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
#End Region

End Module
