Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports NSFileControl4
Imports System.Math

Imports System.Web.Script.Services
Imports System.Text
Imports System.Xml.Serialization
Imports Syncfusion.XlsIO
Imports Newtonsoft.Json.Linq

Imports NSPropertyBag
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Text.Json
Imports NSTools.MyString


Partial Friend Class ObviNor


    ''' <summary>
    ''' Builds an XML block: a Des1 wrapper element holding one self-closing Des2 element per record
    ''' of NSF, read from the first record to the end. Each attribute name comes from CD, and its
    ''' value comes from the field whose index sits at the same position in Fields, so Fields needs
    ''' at least as many entries as CD. NSF is rewound but not closed here, so the caller keeps
    ''' ownership of it.
    ''' </summary>
    Private Function AddApte(ByVal Des1 As String, ByVal Des2 As String, ByVal Fields() As Integer, ByVal CD() As String, ByVal NSF As NSFile, Optional ByVal TitleField As Integer = 0, Optional ByVal TitleTable As String = "", Optional ByVal Empresa As String = "", Optional ByVal doTag As Boolean = False) As String
        Dim SB As New StringBuilder()
        Dim NSF4 As New NSFile("", "", False)
        Dim i As Integer

        Dim useTitle As Boolean
        useTitle = False
        ' A TitleField of zero or below turns off the title lookup entirely, and then TitleTable
        ' is never opened.
        If TitleField > 0 Then useTitle = True

        If useTitle Then
            Call OpenTable(NSF4, Empresa, TitleTable)
        End If

        ' Des1, Des2 and the CD names are written unescaped, so they must already be valid XML
        ' names.
        SB.Append("<" & Des1 & ">" & vbCrLf)
        NSF.MoveFirst()
        While Not NSF.Eof
            SB.Append("<" & Des2 & " ")
            For i = 0 To UBound(CD)
                ' The index 999 is not read as a field. Instead, a file name is built from fields
                ' 1, 3 and 2 plus ".pdf". For example, if CFECHA gives "X", field 3 is "A" and
                ' field 2 is "7", the name is "XA7.pdf". The name is emitted only if that file
                ' exists in the company's data folder, and otherwise the attribute is written
                ' empty.
                If Fields(i) = 999 Then
                    Dim C As String
                    C = CFECHA(NSF.KField(1)) & NSF.KField(3) & NSF.KField(2) & ".pdf"
                    If File.Exists(DatosDir("") & Empresa & "\" & C) Then
                        SB.Append(CD(i) & " = " & ChrW(34) & C & ChrW(34) & " ")
                    Else
                        SB.Append(CD(i) & " = " & ChrW(34) & ChrW(34) & " ")
                    End If
                Else
                    ' Ordinary values are trimmed and passed through Encode before quoting, so
                    ' quotes or markup in the data do not break the attribute.
                    SB.Append(CD(i) & " = " & ChrW(34) & Encode(Trim(NSF.KField(Fields(i)))) & ChrW(34) & " ")
                End If
            Next
            If useTitle Then
                Dim B As String
                B = NSF.KField(TitleField)
                ' The value of TitleField is used as the key into the title table. A BookMark
                ' above zero is treated as found, and field 2 of that record becomes TITULO.
                ' Otherwise TITULO is written empty, so every row carries the attribute whenever
                ' titles are on.
                NSF4.SeekKey(B)
                If NSF4.BookMark > 0 Then
                    SB.Append(" TITULO = " & ChrW(34) & Encode(Trim(NSF4.KField(2))) & ChrW(34))
                Else
                    SB.Append(" TITULO = " & ChrW(34) & ChrW(34))
                End If
                ' TAG is only reachable inside the title branch, so doTag has no effect when
                ' TitleField is zero or below.
                If doTag = True Then
                    SB.Append(" TAG = " & ChrW(34) & GetTituloCuenta(B, Empresa, "|") & ChrW(34))
                End If
            End If
            SB.Append("/>" & vbCrLf)
            NSF.MoveNext()
        End While
        ' The title table is closed only when it was opened, which matches the condition above.
        If useTitle Then
            NSF4.CloseDB()
        End If
        SB.Append("</" & Des1 & ">" & vbCrLf)
        AddApte = SB.ToString
    End Function


    ''' <summary>
    ''' Either deletes a journal entry or removes entries by reference, depending on which request
    ''' elements are present. Each element's text is taken by advancing the reader one node. An
    ''' empty element therefore yields the end tag's empty Value, and a repeated element overwrites
    ''' the earlier value.
    ''' </summary>
    Private Function AnularAsiento(ByVal rdr As XmlTextReader) As String
        '<ANULAR>
        '    <EMPRESA Value="EMPRESA_PRUEBAS2"/>
        '    <ASIENTO>9999000P¬</ASIENTO>
        '</ANULAR>
        Dim Empresa As String = "" 'API 
        Dim Asiento As String = ""
        Dim TipoAsiento As String = "" 'P
        Dim Fecha As String = ""
        Dim referencia As String = ""
        While rdr.Read()
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        Empresa = getEmp(rdr)

                    Case "ASIENTO"
                        rdr.Read()
                        Asiento = Trim(rdr.Value)

                    Case "REFERENCIA"
                        rdr.Read()
                        referencia = Trim(rdr.Value)

                    Case "FECHA"
                        rdr.Read()
                        Fecha = Trim(rdr.Value)
                End Select
            End If
        End While
        ' A non-empty REFERENCIA takes precedence: the request goes to KillReff, and FECHA and
        ' ASIENTO are ignored. Otherwise WSGrabarAsiento.KillAsiento receives the company, date
        ' and entry number, and its result is returned unchanged.
        If referencia.Length > 0 Then
            Return KillReff(Empresa, referencia)
        Else
            Dim Gr As New WSGrabarAsiento(ConfigDir(), DatosDir(""), EmpName, False)
            Return Gr.KillAsiento(Empresa, Fecha, Asiento)
        End If

    End Function


    ''' <summary>
    ''' Returns the records of one table that match a filter expression, formatted by LoadNSF. The
    ''' ARCHIVO code is first mapped through GetTableName, so a missing ARCHIVO reads from EXTRA.
    ''' </summary>
    Private Function BUSCAR(ByVal rdr As XmlTextReader) As String
        Dim Filter As String = ""
        Dim Tabla As String = ""
        Dim Empresa As String = ""
        While rdr.Read()
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        Empresa = getEmp(rdr)

                    Case "FILTER"
                        rdr.Read()
                        Filter = Trim(rdr.Value)
                    Case "ARCHIVO"
                        rdr.Read()
                        Tabla = Trim(rdr.Value)

                End Select
            End If
        End While
        Dim RealTableName As String = GetTableName(Tabla.Trim())
        Dim NSF As New NSFileControl4.NSFile("", "", False)
        Call OpenTable(NSF, Empresa, RealTableName)
        NSF.Filter(Filter)
        '<RECORD extras="EXTRA,1" CUENTA="4307137" FECHA="05/31/2005" ASIEN="1" DESCRI="REGULARIZACION NSF NET 2 " REFERE="TPV DEL DIA 31/05/2005" SIGNO="0" IMPORT="69.68" PERMIT="ADMIN" USUARI="PERSONAL NSF" NUMEROD="1" ORDEN="0" />
        BUSCAR = LoadNSF(NSF)
    End Function

    ''' <summary>
    ''' Deletes every record of the chosen table that matches FILTER. It returns the number of
    ''' matched records as a string, or "ERROR " plus the exception message. Unlike the other
    ''' fields, FILTER is taken untrimmed.
    ''' </summary>
    Private Function FilterBorrar(ByVal rdr As XmlTextReader) As String
        Try
            'filter borrar
            '<FILTER_BORRAR>
            'MaxCount = "documents"
            '<ARCHIVO>SERIES</ARCHIVO>
            '<EMPRESA>EMPRESA_PRUEBAS</EMPRESA>
            '<FILTER>serie EQ 100 AND numcliente LE 9</FILTER>
            '</FILTER_BORRAR>
            Dim Empresa As String = ""
            Dim tabla As String = ""
            Dim Filter As String = ""
            While rdr.Read()
                If rdr.NodeType = XmlNodeType.Element Then
                    Select Case UCase(rdr.Name)
                        Case "EMPRESA"
                            rdr.Read()
                            Empresa = getEmp(rdr)

                        Case "FILTER"
                            rdr.Read()
                            Filter = rdr.Value

                        Case "ARCHIVO"
                            rdr.Read()
                            tabla = Trim(rdr.Value)

                    End Select
                End If
            End While
            Dim RealTableName As String = GetTableName(tabla.Trim())

            Dim NSF4 As New NSFile("", "", False)
            Call OpenTable(NSF4, Empresa, RealTableName)
            NSF4.Filter(Filter)
            ' The count is read before deleting, so the returned number is how many records the
            ' filter selected. For example, three matches return "3".
            Dim cc As Integer = NSF4.RecordCount
            ' Delete(-1) is only reached when the filter matched at least one record. An empty
            ' match returns "0" without touching the table.
            If cc > 0 Then
                NSF4.Delete(-1)
            End If
            NSF4.CloseDB()
            Return cc
        Catch ex As Exception
            Return "ERROR " + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Applies the same field assignments to every record matching FILTER. It returns how many
    ''' records were edited, or "ERROR " plus the message.
    ''' </summary>
    Private Function FilterUpdate(ByVal rdr As XmlTextReader) As String
        Try
            'UPDATE2
            '<FILTER_UPDATE>
            '    <ARCHIVO>SERIES</ARCHIVO>
            '    <EMPRESA>EMPRESA_PRUEBAS</EMPRESA>
            '    <FILTER>ID GE 100</FILTER>
            '    <CAMPOS>NOMBRE=QUINTO</CAMPOS>
            '</FILTER_UPDATE>
            Dim Cuantos As Integer = 0
            Dim i As Integer
            Dim Campos As String = ""
            Dim Empresa As String = ""
            Dim Nombre As String = ""
            Dim Tabla As String = ""
            Dim Filter As String = ""
            While rdr.Read()
                If rdr.NodeType = XmlNodeType.Element Then
                    Select Case UCase(rdr.Name)
                        Case "EMPRESA"
                            rdr.Read()
                            Empresa = getEmp(rdr)

                        Case "FILTER"
                            rdr.Read()
                            Filter = rdr.Value

                        Case "CAMPOS"
                            rdr.Read()
                            Campos = Trim(rdr.Value)
                        Case "ARCHIVO"
                            rdr.Read()
                            Tabla = Trim(rdr.Value)
                    End Select
                End If
            End While
            Dim RealTableName As String = GetTableName(Tabla.Trim())
            ' CAMPOS is a tab-separated list of NAME=VALUE pairs. For example, "NOMBRE=QUINTO"
            ' followed by a tab and "CIUDAD=X" gives two assignments, and both are applied to each
            ' matching record.
            Dim Mc() As String = Split(Campos, vbTab)
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Call OpenTable(NSF, Empresa, RealTableName)
            With NSF
                .Filter(Filter)
                While Not .Eof
                    .Edit()
                    For i = 0 To UBound(Mc)
                        ' Empty entries, such as those produced by two consecutive tabs or a
                        ' trailing tab, are skipped.
                        If Mc(i) > "" Then
                            ' Only the text before the first "=" and the text up to the next "="
                            ' are used. For example, "A=B=C" sets A to "B". A pair with no "="
                            ' fails on dt(1) and is reported through the Catch, while records
                            ' already updated keep their changes.
                            Dim dt() As String = Split(Mc(i), "=")
                            .KField(dt(0)) = dt(1)
                        End If
                    Next
                    .Update()
                    .MoveNext()
                    ' Cuantos counts records edited and saved, so it equals the number of filter
                    ' matches that were processed.
                    Cuantos += 1
                End While
                .CloseDB()
            End With
            Return Cuantos
        Catch ex As Exception
            Return "ERROR " + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Creates or updates a single record by key and returns "OK" or an error text. The first
    ''' CAMPOS pair must be "1=key"; the remaining tab-separated pairs give the field values. FILTER
    ''' is read but plays no part in choosing the record.
    ''' </summary>
    Private Function UPDATE(ByVal rdr As XmlTextReader) As String
        Try

            Dim Cuantos As Integer = 0
            Dim i As Integer
            Dim Campos As String = ""
            Dim Empresa As String = ""
            Dim Nombre As String = ""
            Dim Tabla As String = ""
            Dim Actualizo As Boolean = False
            Dim Filter As String = ""
            While rdr.Read()
                If rdr.NodeType = XmlNodeType.Element Then
                    Select Case UCase(rdr.Name)
                        Case "EMPRESA"
                            rdr.Read()
                            Empresa = getEmp(rdr)

                        Case "FILTER"
                            rdr.Read()
                            Filter = rdr.Value

                        Case "CAMPOS"
                            rdr.Read()
                            Campos = Trim(rdr.Value)
                        Case "ARCHIVO"
                            rdr.Read()
                            Tabla = Trim(rdr.Value)
                    End Select
                End If
            End While
            Dim RealTableName As String = GetTableName(Tabla.Trim())
            Dim Mc() As String = Split(Campos, vbTab)
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Call OpenTable(NSF, Empresa, RealTableName)
            Try
            Dim cd() As String = Split(Mc(0), "=")
            ' If the first pair's name is not "1", nothing is written and the "could not
            ' create/update" message is returned. For example, "1=4300001" seeks key 4300001.
            If cd(0) = "1" Then
                NSF.SeekKey(cd(1))
                ' If the key is found, the existing record is edited. If not, a new record is
                ' added with field 1 set to the key, which makes this an insert-or-update.
                If NSF.BookMark > 0 Then
                    NSF.Edit()
                Else
                    NSF.AddNew()
                    NSF.KField(1) = cd(1)
                End If
                Dim nn() As String
                For i = 1 To UBound(Mc)
                    If Mc(i) > "" Then
                        cd = Split(Mc(i), "=")
                        ' A "+" in the name splits it into KField's two arguments. For example,
                        ' "IMPORT+2=10" calls KField("IMPORT","2") = "10", while a plain
                        ' "IMPORT=10" passes 0 as the second argument.
                        If InStr(cd(0), "+") > 0 Then
                            nn = Split(cd(0), "+")
                            NSF.KField(nn(0), nn(1)) = cd(1)
                        Else
                            NSF.KField(cd(0), 0) = cd(1)
                        End If
                    End If
                Next
                NSF.Update()
                Actualizo = True
            End If
            Finally
                NSF.CloseDB()
            End Try
            ' Actualizo becomes True only after Update returns, so "OK" means the record was
            ' saved.
            If Actualizo Then
                Return "OK"
            Else
                Return "ERROR:No fue posible crear/actualizar la cuenta"
            End If
        Catch ex As Exception
            Return "ERROR " + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Maps numeric table codes to table names. An empty code and "2" both give EXTRA, and any
    ''' other text is returned unchanged, so "SERIES" stays "SERIES". Matching is exact and
    ''' case-sensitive on the already trimmed code.
    ''' </summary>
    Private Function GetTableName(ByVal tabla As String) As String
        Select Case tabla
            Case "1"
                Return "PLANC"
            Case "", "2"
                Return "EXTRA"
            Case "4"
                Return "DATOS"
            Case "5"
                Return "EFECT"
            Case "6"
                Return "PRESU"
            Case "8"
                Return "COSTO"
            Case "9"
                Return "PLANA"
            Case "10"
                Return "ANALI"

            Case Else
                Return tabla
        End Select
    End Function

    ''' <summary>
    ''' Produces an XML account statement from the Extra table for one CUENTA. Only the last
    ''' MaxLineas records are emitted, but the running balance also includes the earlier, skipped
    ''' records.
    ''' </summary>
    Private Function LeerExtracto(ByVal RDR As XmlTextReader) As String
        'IMPRIMIR
        '<EXTRACTO>
        '    <EMPRESA>EMPRESA_PRUEBAS1</EMPRESA>
        '    <CUENTA>1</CUENTA>
        '</EXTRACTO>
        Dim Linea As String = Me("PDFPAGINA", "")
        Dim useLook As Boolean = IIf(Linea = "1", False, True) 'Modo para no mostrar anuladas

        Dim Cuenta As String = ""
        Dim Empresa As String = ""

        While RDR.Read()
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        Empresa = getEmp(RDR)

                    Case "CUENTA"

                        RDR.Read()
                        Cuenta = Trim(RDR.Value)

                End Select
            End If
        End While
        ' i is a Long that starts at 0 and counts every record read. It is compared with L to
        ' decide whether a record is emitted.
        Dim i As Long
        Dim TotalSald As Double
        Dim nf3 As Long
        Dim SB As New StringBuilder

        Dim Fields As New ArrayList
        Fields.Add("Cuenta")
        Fields.Add("Fecha")
        Fields.Add("Asiento")
        Fields.Add("Descripcion")
        Fields.Add("Referencia")

        Dim NSF As New NSFileControl4.NSFile("", "", False)
        Call OpenTable(NSF, Empresa, "Extra")

        ' The account is inserted directly into the filter text, so a CUENTA containing spaces or
        ' operators changes the expression.
        NSF.Filter("CUENTA = " & Cuenta)
        NSF.MoveFirst()
        SB.Append("<?xml version=" & ChrW(34) & "1.0" & ChrW(34) & " standalone=" & ChrW(34) & "yes" & ChrW(34) & " ?>" & vbCrLf)
        ' The header declares eight columns. PutFields supplies the five listed in Fields, and
        ' Debe, Haber and Saldo are appended per row below.
        SB.Append("<DATOS Tipo='20,5,8,0,0,7,7,7' Ancho='10,8,6,35,16,12,12,12' Fields='Cuenta,Fecha,Asiento,Descripcion,Referencia,Debe,Haber,Saldo' >" & vbCrLf)

        ' L is the number of leading records to hide. For example, 120 records with MaxLineas 100
        ' give L = 20, so rows 0 to 19 only feed the balance. Fewer records than MaxLineas give a
        ' negative value, which is clamped to 0.
        Dim L As Long = NSF.RecordCount - Me.MaxLineas(False)
        If L < 0 Then L = 0
        While Not NSF.Eof
            If i < L Then
                ' The amount in field 6 is added as stored, whatever the debit or credit flag in
                ' field 5 says.
                TotalSald += NSF.KField(6)
            Else
                SB.Append("<Extracto>" & vbCrLf)
                SB.Append(Me.PutFields(Fields, NSF, Empresa))
                TotalSald += NSF.KField(6)

                ' A field 5 value of "1" puts the amount in Debe. Any other value, including
                ' empty, puts it in Haber.
                Select Case NSF.KField(5)
                    Case "1"
                        SB.Append("<Debe>" & vbCrLf)
                        SB.Append(NSFormat(NSF.KField(6), "###,###,##0.00"))
                        SB.Append("</Debe>" & vbCrLf)
                        SB.Append("<Haber/>" & vbCrLf)
                    Case Else
                        SB.Append("<Debe/>" & vbCrLf)
                        SB.Append("<Haber>" & vbCrLf)
                        SB.Append(NSFormat(NSF.KField(6), "###,###,##0.00"))
                        SB.Append("</Haber>" & vbCrLf)
                End Select

                SB.Append("<Saldo>" & vbCrLf)
                ' Saldo is the running total up to and including this record, skipped earlier
                ' records included.
                SB.Append(NSFormat(TotalSald, "###,###,##0.00"))
                SB.Append("</Saldo>" & vbCrLf)
                SB.Append("</Extracto>" & vbCrLf)
            End If
            NSF.MoveNext()
            i += 1
        End While
        SB.Append("</DATOS>" & vbCrLf)
        NSF.CloseDB()
        LeerExtracto = SB.ToString
    End Function


    ''' <summary>
    ''' Renders an HTML table statement for one account, optionally limited to a month, with a Suma
    ''' Anterior row for hidden earlier records and a TOTAL row. The first node's value carries the
    ''' parameters, and GetEmpresa supplies the default company.
    ''' </summary>
    Private Function LeerExtracto2(ByVal RDR As XmlTextReader) As String
        Dim Anuladas As Boolean = IIf(Me("PDFPAGINA", "") = "1", False, True) 'Modo para no mostrar anuladas

        Dim useAnuladas = False
        Dim cambioEmpresa As Boolean = False
        Dim hayAnterior As Boolean
        Dim TotalSald As Double
        Dim SumaDeudor As Double
        Dim SumaAcreed As Double
        'IMPRIMIR
        '<EXTRACTO>
        '    <EMPRESA>EMPRESA_PRUEBAS1</EMPRESA>
        '    <CUENTA>1</CUENTA>
        '</EXTRACTO>
        'INICO2
        '<EXTRACTO2>
        '    <EMPRESA>EMPRESA_PRUEBAS1,1</EMPRESA>
        '    <CUENTA>1</CUENTA>
        '</EXTRACTO2>
        RDR.Read()
        ' The parameters are separated by "¬" or "|". For example, "430¬3¬EMP2¬COSTO¬Cli" gives
        ' the account 430, month 3, company EMP2, COSTO mode and the title suffix Cli.
        Dim A = RDR.Value.Replace("¬", "|").Split("|"c)


        Dim Empresa As String = GetEmpresa(RDR) '"EMPRESA_PRUEBAS1"
        Dim Mes As Integer = -1 '1..12
        Dim sMes As String = ""
        Dim Diario As String = "EXTRA"
        Dim Cuenta_s = "CUENTA"
        Dim Campos_s = "Cuenta,Fecha,Asiento,Descripcion,Referencia,Debe,Haber,Saldo"
        Dim Cuenta As String = A(0)
        If UBound(A) > 0 Then
            ' Mes is converted implicitly from text. A non-numeric month raises a conversion
            ' error, which is not caught in this method.
            Mes = A(1)
            sMes = Format(Mes, "00")
            ' The override company must be at least three characters long. cambioEmpresa records
            ' that it differs from the default and is passed on to PutFields2.
            If UBound(A) > 1 AndAlso A(2).Length >= 3 AndAlso A(2).Trim <> "" Then
                If Empresa.Trim <> A(2).Trim Then
                    cambioEmpresa = True
                End If
                Empresa = A(2).Trim
            End If
            If UBound(A) > 2 AndAlso A(3).Trim <> "" Then
                ' "COSTO", in any letter case, switches to the ANALI table. The account field is
                ' named "Cuenta Analítica" and the Referencia column is replaced by "Cuenta
                ' Contable".
                Select Case A(3).Trim.ToUpper
                    Case "COSTO"
                        Diario = "ANALI"
                        Cuenta_s = "Cuenta Analítica"
                        Campos_s = "Cuenta,Fecha,Asiento,Descripcion,Cuenta Contable,Debe,Haber,Saldo"
                End Select
            End If
        End If
        Dim Fields As New ArrayList
        Fields.Add(Cuenta_s)
        Fields.Add("Fecha")
        Fields.Add("Asiento")
        Fields.Add("Descripcion")
        If Diario = "EXTRA" Then Fields.Add("Referencia")
        If Diario = "ANALI" Then Fields.Add("Cuenta Contable")
        Dim Anchos = "10,8,6,35,16,12,12,12"
        Dim SB As New StringBuilder

        ' Cuenta_s becomes the filter prefix. For example, account 430 gives "CUENTA=430".
        Cuenta_s = Cuenta_s & "="
        Dim NSF As New NSFileControl4.NSFile("", "", False)
        Call OpenTable(NSF, Empresa, Diario)
        AuditFile("LEEREXTRACTO2 Empresa: " & Empresa & " Datosdir: " & DatosDir("") & " Tabla: " & Diario & " mes: " & Mes)
        ' Month -1 filters only on the account. Month 0 also requires DIARIO=A. Months 12, 13 and
        ' 14 take every date. Any other month adds FECHA up to that month's last day, using
        ' getlastday and RightYear.
        If Mes <> -1 Then
            Select Case Mes
                Case 0
                    NSF.Filter(Cuenta_s & Cuenta & " AND DIARIO=A")
                Case 12, 13, 14
                    NSF.Filter(Cuenta_s & Cuenta)
                    AuditFile("Filter: " & Cuenta_s & Cuenta)
                Case Else
                    NSF.Filter(Cuenta_s & Cuenta & " AND FECHA <= " & Main5.getlastday(Mes, RightYear(Mes)) & "/" & Format(Mes, "00") & "/" & RightYear(Mes))
            End Select
        Else
            NSF.Filter(Cuenta_s & Cuenta)
            AuditFile("Filter: " & Cuenta_s & Cuenta)
        End If
        AuditFile("Recordcount: " & NSF.RecordCount)

        ' Sorting by date and then by entry makes the running balance and the Suma Anterior row
        ' accumulate in chronological order.
        NSF.Sort("fecha+asiento")
        NSF.MoveFirst()
        'poner fiels
        Dim F() As String = Split(Campos_s, ",")
        'enc
        SB.Append("<div  align='left' style= 'maxheight:340px; border: thin solid #E9E3AD;   background-color: White'>")
        SB.Append("<!-- <show>true</show>")
        SB.Append("<scrollbars>true</scrollbars>")
        SB.Append("-->")
        SB.Append("<table class=""nstable"" style=""BORDER-COLLAPSE: collapse"" ALIGN=CENTER BORDERCOLOR=Blue BGCOLOR=""White"" BORDER=1  cellPadding=""3"">")
        SB.Append("<TR>")
        For i As Integer = 0 To UBound(F)
            SB.Append("<TH>" & F(i) & "</TH>")
        Next
        SB.Append("</TR>")
        ' L hides the oldest records beyond MaxLineas, as in LeerExtracto, but it is applied only
        ' when Mes is -1.
        Dim L As Long = NSF.RecordCount - Me.MaxLineas(False)
        If L < 0 Then L = 0
        Dim nf3 As Long '=0
        Dim findAp As Boolean = False
        Dim diarioTmp = ""
        AuditFile("StartLoop")

        While Not NSF.Eof
            Dim nm As Integer
            ' A record is listed unless its month is earlier than Mes or it is among the first L
            ' records when Mes is -1. When Mes is set, field 8 "A" is hidden for any month above
            ' 0, "B" is shown only for month 13, and "C" is shown only for month 14.
            findAp = True
            diarioTmp = NSF.KField(8)
            ' nm is taken from characters 4 and 5 of field 1. For example, "15/03/24" gives 3, and
            ' non-digit text gives 0.
            nm = Val(Mid(NSF.KField(1), 4, 2))

            'tendremos Mes=1..12 
            If Mes > nm Then
                findAp = False
            End If
            If Mes = -1 Then '  --num     *
                If nf3 < L And Mes = -1 Then
                    findAp = False
                End If
            Else
                If diarioTmp = "A" And Mes > 0 Then findAp = False
                If diarioTmp = "B" And Mes = 13 Then findAp = True
                If diarioTmp = "B" And Mes < 13 Then findAp = False
                If diarioTmp = "C" And Mes = 14 Then findAp = True
                If diarioTmp = "C" And Mes < 14 Then findAp = False
            End If

            ' Hidden records count toward Suma Anterior only when nm is not above Mes, the journal
            ' is not C, and the record is not journal B with Mes 12. Since nm is normally zero or
            ' more, with Mes -1 the first L records drop out of every total.
            If Not findAp Then
                If nm <= Mes Then
                    If diarioTmp <> "C" Then
                        If Not (diarioTmp = "B" And Mes = 12) Then
                            hayAnterior = True
                            TotalSald += NSF.KField(6)

                            Select Case NSF.KField(5)
                                Case "1"
                                    SumaDeudor += NSF.KField(6)
                                Case Else
                                    SumaAcreed += NSF.KField(6)

                            End Select
                        End If
                    End If
                End If
            Else
                ' The accumulated prior sums are printed once, just before the next listed record,
                ' and the flag is then reset.
                If hayAnterior Then
                    SB.Append("<TR><TD/><TD/><TD/><TD>Suma Anterior</TD><TD/><TD ALIGN RIGHT>" & NSFormat(SumaDeudor, "###,###,##0.00") & "</TD><TD ALIGN RIGHT>" & NSFormat(SumaAcreed, "###,###,##0.00") & "</TD><TD ALIGN RIGHT>" & NSFormat(TotalSald, "###,###,##0.00") & "</TD></TR>")
                    hayAnterior = False
                End If
                'test y igualacion de Mes    Mes = 1..12 //14
                Select Case Mes
                    ' For months 1 to 12, only records whose month characters equal sMes are
                    ' printed. For example, Mes 3 prints only "03" rows. Listed records from other
                    ' months are neither printed nor summed, while every other Mes value prints
                    ' all listed records.
                    Case 1 To 12
                        If Mid(NSF.KField(1), 4, 2) = sMes Then
                            useAnuladas = True
                        Else
                            useAnuladas = False
                        End If
                    Case Else
                        useAnuladas = True
                End Select

                If useAnuladas Then
                    SB.Append("<TR>")
                    SB.Append(Me.PutFields2(Fields, NSF, Empresa, cambioEmpresa))
                    TotalSald += NSF.KField(6)

                    ' A field 5 value of "1" goes to the debit column and adds to SumaDeudor.
                    ' Anything else goes to credit and adds to SumaAcreed.
                    Select Case NSF.KField(5)
                        Case "1"
                            SB.Append("<TD ALIGN=RIGHT>")
                            SB.Append(NSFormat(NSF.KField(6), "###,###,##0.00"))
                            SB.Append("</TD>")
                            SB.Append("<TD/>")
                            SumaDeudor += NSF.KField(6)
                        Case Else
                            SB.Append("<TD/>")
                            SB.Append("<TD ALIGN=RIGHT>")
                            SB.Append(NSFormat(NSF.KField(6), "###,###,##0.00"))
                            SB.Append("</TD>")
                            SumaAcreed += NSF.KField(6)

                    End Select

                    SB.Append("<TD ALIGN=RIGHT>")
                    SB.Append(NSFormat(TotalSald, "###,###,##0.00"))
                    SB.Append("</TD>")
                    SB.Append("</TR>")
                End If
            End If

            NSF.MoveNext()
            nf3 += 1
        End While
        AuditFile("End Loop")

        ' nf3 counts every filtered record, printed or hidden, so TOTAL appears whenever the
        ' filter matched anything.
        If nf3 > 0 Then SB.Append("<TR><TD/><TD/><TD/><TD>TOTAL</TD><TD/><TD ALIGN RIGHT>" & NSFormat(SumaDeudor, "###,###,##0.00") & "</TD><TD ALIGN RIGHT>" & NSFormat(SumaAcreed, "###,###,##0.00") & "</TD><TD ALIGN RIGHT>" & NSFormat(TotalSald, "###,###,##0.00") & "</TD></TR>")
        SB.Append("</TABLE>")
        SB.Append("</div>")
        ' The title carries A(0), plus A(4) when a fifth part is present. Both are HTML-encoded,
        ' unlike the table cells.
        If UBound(A) > 3 Then
            SB.Append("<title>" & HttpUtility.HtmlEncode(A(0)) & " " & HttpUtility.HtmlEncode(A(4)) & "</title>")
        Else
            SB.Append("<title>" & HttpUtility.HtmlEncode(A(0)) & "</title>")
        End If

        NSF.CloseDB()
        AuditFile("Return from LeerExtracto2")
        LeerExtracto2 = SB.ToString

    End Function


End Class
