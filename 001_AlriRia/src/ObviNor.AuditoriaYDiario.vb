Imports NSFileControl4
Imports System.Collections.Generic
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.IO
Imports System.Reflection
Imports System.IO.Compression
Imports System.Net

Partial Class ObviNor


    Public Function GrabarMayores(m As Menu, PlanCosto As String) As String
        Dim Cta As String = ""
        Dim Tit As String = ""
        Dim Nif As String = ""
        Dim AnaliString As String = ""
        Dim Analitica As Boolean = False
        Dim sTipoGs As String = ""
        Dim CompruebaBalances As String = ""
        Dim Ent As New NSFile("", "", False)
        Try

            Me.OpenTable(Ent, m.Empresa, PlanCosto)

            Dim TotalNiveles As String = ""
            If PlanCosto = "COSTO" Then TotalNiveles = Me.GetTotal("NivelesCosto", "")
            Dim DigitosAux As Integer = 0
            If PlanCosto <> "COSTO" Then DigitosAux = Main1.GetMaxAux(Me.GetTotal("AUX", ""))
            With m

                For i = 0 To .Count - 1
                    Dim d As String = .GetDescripcion(i).Trim
                    If d.Equals("NIF", StringComparison.OrdinalIgnoreCase) Then
                        Nif = .GetValue(i).Trim
                    End If
                    If d.Equals("Analítica", StringComparison.OrdinalIgnoreCase) OrElse d.Equals("Analitica", StringComparison.OrdinalIgnoreCase) Then
                        Analitica = True
                        AnaliString = .GetValue(i).Trim
                    End If
                    If d.Equals("Tipo Gasto", StringComparison.OrdinalIgnoreCase) OrElse d.Equals("Tipo Ingreso", StringComparison.OrdinalIgnoreCase) Then
                        sTipoGs = .GetValue(i).Trim
                    End If
                Next

                For i = 0 To .Count - 1
                    Dim lacta As String = m.GetDescripcion(i).Trim
                    Dim laval As Long
                    If PlanCosto = "COSTO" OrElse Long.TryParse(lacta, laval) Then
                        Dim Grabolaexportada As Boolean = False
                        If PlanCosto <> "COSTO" AndAlso lacta.Length = DigitosAux Then
                            Grabolaexportada = True
                            Cta = lacta
                            Tit = m.GetValue(i)
                        End If

                        Ent.SeekKey(lacta, NSFile.SeekEnum.adseekfirsteq)
                        If Ent.BookMark = 0 Then
                            Ent.AddNew()
                            If PlanCosto = "COSTO" Then
                                Dim Grupo As Integer = lacta.Length
                                If Grupo = CInt(Val(TotalNiveles.Substring(5))) Then
                                    Ent.KField(3, 0) = "0"
                                Else
                                    Ent.KField(3, 0) = TotalNiveles.Substring(TotalNiveles.IndexOf(CStr(Grupo)), 1)
                                End If
                            Else
                                If Grabolaexportada Then
                                    Ent.KField(3, 0) = "0"
                                    If Existeenbalances(lacta) = False Then
                                        CompruebaBalances = "la cuenta " & lacta & " no se contempla en los balances oficiales de SelvoRio"
                                    End If
                                Else
                                    Ent.KField(3, 0) = i + 1
                                End If
                            End If


                            Ent.KField(1, 0) = lacta
                            Ent.KField(2, 0) = m.GetValue(i)
                            If Grabolaexportada Then
                                If Nif > "" Then Ent.KField(14, 0) = Nif

                                If Analitica Then
                                    Ent.KField(6, 0) = If(AnaliString = "1", "1", "0")
                                End If
                                If sTipoGs <> "" Then Ent.KField(27, 0) = Mid(sTipoGs, 1, Math.Min(3, sTipoGs.Length))
                            End If

                            Ent.Update()
                            Me.CompruebaEnlaces(lacta, Tit)
                        Else
                            If m.GetValue(i) <> Ent.KField(2, 0) Then
                                Ent.Edit()
                                Ent.KField(2, 0) = m.GetValue(i)
                                Ent.Update()

                            End If
                        End If
                    End If
                Next
                Ent.CloseDB()
            End With

        Catch ex As Exception
            Ent.CloseDB()
            Return "Error:  " & ex.Message
        End Try
        Dim ultimo As String = System.Text.Json.JsonSerializer.Serialize(New Cuentas() With {.Cuenta = Cta, .Titulo = Tit, .Compruebabalances = CompruebaBalances, .Nif = Nif})
        Return "CTA:" & ultimo
    End Function


    Private Function CompruebaEnlaces(ByVal Lacuenta As String, ByVal eltitulo As String) As String
        Dim G As New WSGrabarAsiento(ConfigDir(), DatosDir(""), EmpName, False)
        G.User = Usuario
        G.UserName = UserName
        Return G.GrabaCuentaEnlazada(Lacuenta, eltitulo)

    End Function

    Private Function FILTRO(ByVal RDR As XmlTextReader) As String

        Dim Vista As String = ""
        Dim FiltroString As String = ""

        Dim OrdenString As String = ""
        Dim Pdf As Boolean = IIf(Me("PDFPAGINA", "") = "1", False, True)
        Dim Indice As Integer = 0
        Dim pagina As New System.Text.StringBuilder
        Do While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"

                        RDR.Read()
                        Vista = getEmp(RDR)
                    Case "PARAMS"

                        RDR.Read()
                        FiltroString = AppPath
                        FiltroString = Decode(Trim(RDR.Value))

                    Case "SORT"

                        RDR.Read()
                        OrdenString = Trim(RDR.Value)
                    Case "INDEX"

                        RDR.Read()
                        Indice = Trim(RDR.Value)

                    Case "BROWSER"
                        RDR.Read()
                        Dim bparam As String = Trim(RDR.Value)
                        If bparam.StartsWith("MOBILE") Then
                        End If
                End Select
            End If
        Loop
        If FiltroString = "" Then Return "Error No se ha seleccionado ningún filtro"
        Dim DirAplicacion As String = DatosDir("")
        Dim R As New NSFileControl4.NSFile("", "", False)
        OpenTable(R, Vista, "Extra")
        R.Filter(FiltroString, 0, 2000000000, "", "")
        If FiltroString.StartsWith("Referencia") AndAlso R.RecordCount = 0 Then
            FiltroString = FiltroString.Replace("=", " Like *") & "*"
            R.Filter(FiltroString, 0, 2000000000, "", "")
        End If
        If OrdenString <> "" Then R.Sort(OrdenString)
        File.WriteAllText(DatosDir("") & "Filter.nsf", CleanAbs(FiltroString) & vbTab & CleanAbs(OrdenString))
        Dim Lista As New List(Of Integer)
        With R
            .MoveFirst()
            Do Until .Eof
                Lista.Add(.BookMark)
                .MoveNext(True)
            Loop
            .CloseDB()
        End With

        Return GetDatosDiario3("6", Vista, Lista, Indice, True, True, False, 0, 0, 0, True, "Filtro", True)
    End Function
    Private Function CleanAbs(ByVal Params As String) As String
        Dim i As Integer = InStr(Params.ToUpper, "ABS(")
        If i > 0 Then
            Dim j As Integer = InStr(i, Params.ToUpper, ")")
            Params = Params.Substring(0, i - 1) & Replace(Params, ")", "", i, 1)
            Params = Params.ToUpper.Replace("ABS(", "")
        End If
        If InStr(Params.ToUpper, "ABS(") > 0 Then
            Params = CleanAbs(Params)
        End If
        Return Params
    End Function
    Private Function AUDITORIA(ByVal m As Menu) As String

        Dim Nsf As New NSFile("", "", False)
        Dim Tabla As String
        Dim Lista As New ArrayList
        Lista.Add("EXTRA") : Lista.Add("PLANC") : Lista.Add("DATOS")
        Lista.Add("IVA01") : Lista.Add("PRESU") : Lista.Add("EFECT")
        Lista.Add("PLANA") : Lista.Add("COSTO") : Lista.Add("ANALI")
        Lista.Add("INMO3") : Lista.Add("DATGL") : Lista.Add("RET01")
        Dim Todos As Boolean
        If m.GetValue(3) = "1" Then Todos = True
        Dim i As Integer = 3
        Dim BucleAudit, EndAudit As Double, n As Integer
        Dim Grabar As New Text.StringBuilder
        For Each Tabla In Lista
            i += 1
            If Todos Or m.GetValue(i) = "1" Then
                If Tabla = "EXTRA" Then

                    CleanExtra(m.Empresa)
                End If
                If Tabla = "DATGL" Then
                    Nsf.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
                Else
                    Me.OpenTable(Nsf, m.Empresa, Tabla)
                End If
                n = Nsf.RecordCount
                BucleAudit = Timer
                Nsf.Rebuild()
                EndAudit = Timer
                Grabar.Append(Tabla & vbTab & Nsf.TableDescripcion & vbTab & CStr(n) & vbTab & CStr(EndAudit - BucleAudit) & vbCrLf)
                Nsf.CloseDB()


            End If
        Next
        FileIO.FileSystem.WriteAllText(DatosDir("") & "Audit" & Me.GetComun(m.Empresa) & ".txt", "¡¡¡¡ Auditoria !!!!" & vbCrLf, True)
        Return NSMenus.DoHTML("Archivos auditados", m.Empresa, Now.ToShortDateString, "Tabla,Descripción,Registros,Tiempo", Grabar.ToString, "0,0,3,3", ConfigDir(), "", False, True, 0, "00")


    End Function
    Private Function REINDEXACION(ByVal m As Menu) As String

        Dim Nsf As New NSFile("", "", False)
        Dim Tabla As String
        Dim Lista As New ArrayList
        Lista.Add("EXTRA") : Lista.Add("PLANC") : Lista.Add("DATOS")
        Lista.Add("IVA01") : Lista.Add("PRESU") : Lista.Add("EFECT")
        Lista.Add("PLANA") : Lista.Add("COSTO") : Lista.Add("ANALI")
        Lista.Add("INMO3") : Lista.Add("DATGL")
        Dim Todos As Boolean
        If m.GetValue(3) = "1" Then Todos = True
        Dim i As Integer = 3
        Dim BucleAudit, EndAudit As Double, n As Integer
        Dim Grabar As New Text.StringBuilder
        For Each Tabla In Lista
            i += 1
            If Todos Or m.GetValue(i) = "1" Then
                If Tabla = "EXTRA" Then
                    CleanExtra(m.Empresa)
                End If
                If Tabla = "DATGL" Then
                    Nsf.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
                Else
                    Me.OpenTable(Nsf, m.Empresa, Tabla)
                End If
                n = Nsf.RecordCount
                BucleAudit = Timer
                Nsf.CloseDB()
                Nsf.ReIndex(True)
                EndAudit = Timer
                Grabar.Append(Tabla & vbTab & Nsf.TableDescripcion & vbTab & CStr(n) & vbTab & CStr(EndAudit - BucleAudit) & vbCrLf)
                Nsf.CloseDB()

            End If
        Next
        FileIO.FileSystem.WriteAllText(DatosDir("") & "Audit" & Me.GetComun(m.Empresa) & ".txt", "¡¡¡¡ Reindexacion !!!!" & vbCrLf, True)
        Return NSMenus.DoHTML("Archivos reindexados", m.Empresa, Now.ToShortDateString, "Tabla,Descripción,Registros,Tiempo", Grabar.ToString, "0,0,3,3", ConfigDir(), "", False, True, 0, "00")


    End Function
    Public Sub CleanExtra(Empresa As String)

    End Sub

    Private Function AUDITORIAyREINDEXACION(ByVal LaEmpresa As String) As String

        Dim Todos As Boolean = True
        Dim Tabla As String
        Dim Lista As New ArrayList
        Lista.Add("EXTRA") : Lista.Add("PLANC") : Lista.Add("DATOS")
        Lista.Add("IVA01") : Lista.Add("PRESU") : Lista.Add("EFECT")
        Lista.Add("PLANA") : Lista.Add("COSTO") : Lista.Add("ANALI")
        Lista.Add("INMO3") : Lista.Add("DATGL")
        Dim i As Integer = 3
        Dim BucleAudit, EndAudit As Double
        Dim Grabar As New Text.StringBuilder
        Dim n As Integer
        For Each Tabla In Lista
            i += 1
            If Todos Then
                Dim Nsf As New NSFile("", "", False)
                If Tabla = "DATGL" Then
                    Nsf.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
                Else
                    Me.OpenTable(Nsf, LaEmpresa, Tabla)
                End If
                n = Nsf.RecordCount
                BucleAudit = Timer
                Nsf.Rebuild()
                Nsf.CloseDB()
                EndAudit = Timer
                Grabar.Append(Tabla & vbTab & Nsf.TableDescripcion & vbTab & CStr(n) & vbTab & CStr(EndAudit - BucleAudit) & vbCrLf)
            End If
        Next
        FileIO.FileSystem.WriteAllText(DatosDir("") & "Audit" & Me.GetComun(LaEmpresa) & ".txt", "¡¡¡¡ Auditoria !!!!" & vbCrLf, True)
        Return NSMenus.DoHTML("Archivos auditados y reindexados", LaEmpresa, Now.ToShortDateString, "Tabla,Descripción,Registros,Tiempo", Grabar.ToString, "0,0,3,3", ConfigDir(), "", False, True, 0, "00")

    End Function

    Private Function getEmp(ByVal rdr As XmlTextReader) As String
        Return WebUtility.UrlDecode(rdr.Value).Trim
    End Function


    Private Function GetEmpresa(ByVal rdr As XmlTextReader) As String
        Dim Empresa As String = ""
        rdr.MoveToFirstAttribute()
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        Empresa = getEmp(rdr)
                        Exit Do
                End Select
            End If
        Loop
        Return Empresa
    End Function
    Private Function GetRDR(ByVal rdr As XmlTextReader, ByVal Variable As String) As String
        Dim R As String = ""
        rdr.MoveToFirstAttribute()
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element AndAlso UCase(rdr.Name) = Variable Then
                rdr.Read()
                R = rdr.Value
                Exit Do
            End If
        Loop
        Return R
    End Function
    Private Function LeerDiario(ByVal rdr As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Asiento As String = ""
        Dim Fecha As String = ""
        Dim Salida As String = ""
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        Empresa = getEmp(rdr)
                    Case "ASIENTO"
                        rdr.Read()
                        Asiento = Trim(rdr.Value)
                    Case "FECHA"
                        rdr.Read()
                        Fecha = Trim(rdr.Value)
                    Case "SALIDA"
                        rdr.Read()
                        Salida = Trim(rdr.Value)
                End Select
            End If
        Loop
        Return GetDatosDiario(Salida, Empresa, Fecha, Fecha, Asiento, Asiento, "", "0", "z", True, False, False, 0, 0, 0, True, "Diario", False, False, False)
    End Function
    Private Function MasDiario(Parametros As String, Empresa As String) As String
        Dim MyVar() As String
        MyVar = Split(Parametros, ";")
        Return GetDatosDiario("1", Empresa, MyVar(0), MyVar(1), MyVar(2), MyVar(3), MyVar(4), MyVar(5), MyVar(6), MyVar(7), MyVar(8), MyVar(9), MyVar(10), MyVar(11), MyVar(12), MyVar(13), "Diario", False, False, False)
    End Function

    Private Function LeerAsiento(ByVal rdr As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Asiento As String = ""
        Dim Fecha As String = ""
        Dim seek As String = ""
        Dim Kseek(1) As String
        Do While rdr.Read
            If rdr.NodeType = XmlNodeType.Element Then
                Select Case UCase(rdr.Name)
                    Case "EMPRESA"
                        rdr.Read()
                        Empresa = getEmp(rdr)
                    Case "ASIENTO"
                        rdr.Read()
                        Asiento = Trim(rdr.Value)
                    Case "FECHA"
                        rdr.Read()
                        Fecha = Trim(rdr.Value)
                    Case "POSICION"
                        rdr.Read()
                        seek = Trim(rdr.Value)
                End Select
            End If
        Loop
        Dim Leer As New StringBuilder
        Dim m As New ArrayList
        m.Add("Cuenta") : m.Add("Fecha") : m.Add("Asiento")
        m.Add("Descripcion") : m.Add("Referencia")

        Dim Extra As New NSFile("", "", False)
        Me.OpenTable(Extra, Empresa, "Extra")
        Extra.Index = 1
        Select Case seek
            Case "PRIMERO"
                Extra.MoveFirst()
                If Extra.BookMark > 0 Then
                    Fecha = Extra.KField(1, 0)
                    Asiento = Extra.KField(3, 0)
                End If
            Case "ULTIMO"
                Extra.MoveLast()
                If Extra.BookMark > 0 Then
                    Fecha = Extra.KField(1, 0)
                    Asiento = Extra.KField(3, 0)
                End If
            Case "PROXIMO"
                Extra.Index = 1
                Kseek(0) = Fecha : Kseek(1) = Asiento
                Extra.SeekKey(Kseek, NSFile.SeekEnum.adSeekAfter)
                Extra.MoveNext(True)
                If Extra.BookMark > 0 Then
                    Fecha = Extra.KField(1, 0)
                    Asiento = Extra.KField(3, 0)
                Else
                    Fecha = ""
                    Asiento = ""
                End If
            Case "ANTERIOR"
                Extra.Index = 1
                Kseek(0) = Fecha : Kseek(1) = Asiento
                Extra.SeekKey(Kseek, NSFile.SeekEnum.adseekfirsteq)
                Extra.MovePrevious()
                If Extra.BookMark > 0 Then
                    Fecha = Extra.KField(1, 0)
                    Asiento = Extra.KField(3, 0)
                Else
                    Fecha = ""
                    Asiento = ""
                End If

        End Select
        Extra.Filter("FECHA = " & Fecha & " AND Asiento = " & Asiento, 0, 2000000000, "", "")
        Leer.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        Leer.Append("<LEERASIENTOS>" & vbCrLf)
        Leer.Append("<EMPRESA>" & UrlEncode(Empresa) & "</EMPRESA>" & vbCrLf)
        Leer.Append("<ASIENTOS>" & vbCrLf)
        Leer.Append("<ASIENTO NUMERO='" & Asiento & "' FECHA='" & Fecha & "'>" & vbCrLf)
        Dim ExtraCampos() As String = New String() {"CUENTA", "DESCRIPCION", "REFERENCIA", "CANAL", "TIPO", "IMPORTE", "DIARIO", "NOTAS", "PDF"}
        Dim EXTRApos() As Integer = New Integer() {2, 4, 22, 14, 5, 6, 8, 16, 999}
        Leer.Append(AddApte("APUNTES", "APUNTE", EXTRApos, ExtraCampos, Extra, 2, "PLANC", Empresa, True))

        Dim Elec As Boolean = GET_TOTAL("ModuloElectricas", DatosDir("") & Empresa) = "1"
        Dim Ana As New ArrayList()
        Dim Pos As New ArrayList()
        Dim Actual As String = ""
        Dim i As Integer = 0
        Extra.MoveFirst()
        Do Until Extra.Eof
            Actual = Extra.KField(18, 0)
            If Val(Actual) > 0 Then
                Ana.Add(Actual)
                Pos.Add(i)
            End If
            i += 1
            Extra.MoveNext(True)
        Loop
        Extra.CloseDB()
        Me.OpenTable(Extra, Empresa, "IVA01")
        Extra.Filter("FECHA CONTABLE = " & Fecha & " AND " & Extra.FieldName(Extra.GetKeyField(8)) & " = " & Asiento, 0, 2000000000, "", "")
        Dim IVA() As String = New String() {"CUENTA", "FACTURA", "FECHA_FRA", "BASE", "TIPO", "CUOTA", "TOTAL", "ORDEN", "TITULO", "NIF", "CTA_IVA", "SRTC", "P_IVA", "P_RECARGO"}
        Dim IVApos() As Integer = New Integer() {1, 5, 11, 6, 7, 17, 15, 12, 2, 3, 9, 10, 13, 14}
        Leer.Append(AddApte("APUNTESIVA", "IVA", IVApos, IVA, Extra, 0, "", "", False))
        Extra.CloseDB()

        Me.OpenTable(Extra, Empresa, "EFECT")
        Extra.Filter("FECHA CONTABLE = " & Fecha & " AND " & Extra.FieldName(Extra.GetKeyField(9)) & " = " & Asiento, 0, 2000000000, "", "")
        Dim CARTERA() As String = New String() {"CUENTA", "CA", "NOTAS", "FECHA_VTO", "TOTAL", "TITULO"}
        Dim CARTERApos() As Integer = New Integer() {2, 5, 4, 1, 6, 3}
        Leer.Append(AddApte("APUNTESCARTERA", "CARTERA", CARTERApos, CARTERA, Extra, 0, "", "", False))
        Extra.CloseDB()

        Me.OpenTable(Extra, Empresa, If(Elec, "MELEC", "ANALI"))
        Dim indice As Integer = 0
        Dim Analipos() As String = New String() {"CUENTA", "CODANALI", "DESCRIPCION", "TIPO", "IMPORTE", "DIARIO"}
        Dim Anaposiciones() As Integer = New Integer() {2, 19, 4, 5, 6, 8}
        If Elec Then Analipos = New String() {"CUENTA", "CECO", "COCO", "CINI", "DESCRIPCION", "TIPO", "IMPORTE", "DIARIO"} : Anaposiciones = New Integer() {2, 20, 21, 22, 4, 5, 6, 8}

        For Each StrActual As String In Ana
            Extra.Filter("Analitica = " & StrActual, 0, 2000000000, "", "")
            Dim IndPos As Integer = If(Elec, CInt(Pos(indice)), indice)
            Leer.Append(AddApte("APUNTESANALI", "ANALITICA" & CStr(IndPos), Anaposiciones, Analipos, Extra, If(Elec, 0, 19), If(Elec, "", "COSTO"), Empresa, False))
            indice += 1
        Next

        Extra.CloseDB()

        Leer.Append("<CAMPOS><CAMPO")
        Leer.Append(" EXTRA=""" & Join(ExtraCampos, ",") & ",TITULO,TAG""")
        Leer.Append(" IVA=""" & Join(IVA, ",") & """")
        Leer.Append(" CARTERA=""" & Join(CARTERA, ",") & """")
        Leer.Append(" ANALI=""" & Join(Analipos, ",") & ",TITULO""")
        Leer.Append("/>" & vbCrLf & "</CAMPOS>" & vbCrLf)
        Leer.Append("</ASIENTO>" & vbCrLf)
        Leer.Append("</ASIENTOS>" & vbCrLf)
        Leer.Append("</LEERASIENTOS>" & vbCrLf)

        Return Leer.ToString
    End Function

End Class
