#Region " Imports "

Imports System.IO

Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls

Imports Microsoft.Win32
Imports nsenums
Imports oTypes
Imports System.Xml
Imports System.Text
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Text.Json

#End Region


Partial Friend Class ObviNor

#Region " Variables "

#End Region

#Region "Buscar Cuentas"

    ''' <summary>
    ''' Searches the accounts plan for an account number or title and returns XML with one
    ''' &lt;Cuentas&gt;&lt;Cuenta&gt; pair per match, followed by MaxAux and ANNO. The request is
    ''' fully parsed first (EMPRESA, CUENTAS, NIVEL, PLAN, MAX), then the chosen table is opened,
    ''' filtered and walked.
    ''' </summary>
    Private Function BuscarCuentas(ByVal RDR As XmlTextReader) As String
        ' O bien se pasa   una cuenta (texto+asterisco)
        ' O bien un el asterisco separado   <CUENTA>301</>(tab)*
        Dim numero As Integer
        ' When no CUENTAS element arrives, the search block is skipped entirely. The reply then
        ' holds only MaxAux and ANNO and no Cuentas entries at all, not even the empty
        ' placeholder.
        Dim Cuenta As String = ""
        ' por defecto busca en Plan de Cuentas

        Dim Nivel As String = "0"
        ' PLAN can name another table to search. For "COSTO", a title search applies no filter at
        ' all.
        Dim tabla As String = "PLANC"
        ' Caps the number of records written. A MAX element replaces it through CInt, which raises
        ' an error if the text is not numeric.
        Dim MaxLineas As Integer = 1000000
        Dim IDS As String
        Dim sdo As StringBuilder
        Dim DBPlanc As NSFileControl4.NSFile
        sdo = New StringBuilder
        IDS = ""
        numero = 0
        ' Every branch below calls RDR.Read() once more to step from the element onto its text
        ' node before taking Value. Because the whole request is read first, element order does
        ' not matter, and a repeated element keeps its last value.
        While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        IDS = getEmp(RDR)

                    Case "CUENTAS"
                        RDR.Read()
                        Cuenta = Trim(RDR.Value)
                    Case "NIVEL"
                        RDR.Read()
                        Nivel = Trim(RDR.Value)
                    Case "PLAN"
                        RDR.Read()
                        tabla = Trim(RDR.Value)
                    Case "MAX"
                        RDR.Read()
                        ' With MAX = 0, the first record already trips numero > MaxLineas, so
                        ' nothing is written. Because Eof was false, the empty placeholder is not
                        ' written either.
                        MaxLineas = CInt(RDR.Value)
                End Select
            End If
        End While

        sdo.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        sdo.Append("<CuentasPlan>" & vbCrLf)
        DBPlanc = New NSFileControl4.NSFile("", "", False)
        ' IDS stays "" when no EMPRESA element was sent, and OpenTable receives that empty
        ' company.
        OpenTable(DBPlanc, IDS, tabla)
        If Len(Cuenta) > 0 Then
            ' Asc looks only at the first character. Codes 48 to 57 are the ASCII digits '0' to
            ' '9', so an input that starts with a digit is treated as an account number and
            ' anything else as a title.
            Dim Tipo As Integer = Asc(Cuenta)
            If Tipo >= 48 And Tipo <= 57 Then
                ' A short number without a trailing asterisk becomes a prefix search. For example,
                ' "301" becomes "301*" and matches 301, 3010000 and so on. A code of 10 or more
                ' characters is left as given and matches exactly.
                If Len(Trim(Cuenta)) < 10 And Right(Cuenta, 1) <> "*" Then Cuenta = Trim(Cuenta) & "*"
                If Nivel = "?" Then
                    DBPlanc.Filter("CUENTA LIKE " & Cuenta, 0, 2000000000, "", "")
                Else
                    DBPlanc.Filter("CUENTA LIKE " & Cuenta & " And Nivel = " & Nivel, 0, 2000000000, "", "")
                End If
            Else
                ' A title with no asterisk is wrapped on both sides, so "caja" becomes "*caja*"
                ' and matches anywhere in the title. Asterisks the caller supplies are used as
                ' they are. Title searches always add Nivel = 0 and ignore NIVEL.
                If InStr(Cuenta, "*") = 0 Then
                    Cuenta = "*" & Cuenta & "*"
                End If
                If tabla <> "COSTO" Then DBPlanc.Filter("TITULO LIKE " & Cuenta & " And Nivel = 0", 0, 2000000000, "", "")
            End If

            ' MoveFirst must come before the Eof test so that the test reflects the filtered set
            ' and not an earlier cursor position.
            DBPlanc.MoveFirst()
            ' When nothing matches, one empty Cuenta element is still returned, so the client
            ' always receives at least one entry.
            If DBPlanc.Eof Then
                sdo.Append("<Cuentas>" & vbCrLf)
                sdo.Append("<Cuenta>")
                sdo.Append("")
                sdo.Append("</Cuenta>" & vbCrLf)
                sdo.Append("</Cuentas>" & vbCrLf)
            End If
            While Not DBPlanc.Eof
                ' The counter is raised before the comparison, so exactly MaxLineas records are
                ' written before the loop exits.
                numero = numero + 1
                If numero > MaxLineas Then Exit While

                sdo.Append("<Cuentas>" & vbCrLf)
                sdo.Append("<Cuenta>")
                ' Number and title are joined by a single space, and only the title goes through
                ' Encode.
                sdo.Append(DBPlanc.Fields("Cuenta") & " " & Encode(CStr(DBPlanc.Fields("Titulo"))))
                sdo.Append("</Cuenta>" & vbCrLf)
                sdo.Append("</Cuentas>" & vbCrLf)
                DBPlanc.MoveNext(True)
            End While
        End If
        ' The table is closed on every path, whether or not a search ran.
        DBPlanc.CloseDB()
        ' MaxAux and Año are class-level values assigned in GetConfig, not values read from the
        ' table searched here.
        sdo.Append("<MaxAux>" & CStr(MaxAux) & "</MaxAux>")
        sdo.Append("<ANNO>" & Año & "</ANNO>")
        sdo.Append("</CuentasPlan>" & vbCrLf)
        Return sdo.ToString
    End Function
#End Region

#Region " Config "

    ''' <summary>
    ''' Resolves the company file named by EMPRESA and reads its header. It sets the shared EmpName,
    ''' MaxAux, Año and MaxAnali, and returns the last three as Config XML. Any failed check raises
    ''' an error instead of returning.
    ''' </summary>
    Private Function GetConfig(ByVal RDR As XmlTextReader) As String
        Dim IDS As String = ""
        Dim anyo As String
        Dim Maximo As String
        Dim empresa As String
        Dim numero As Integer
        While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        IDS = getEmp(RDR)
                End Select
            End If
        End While

        ' This test uses the class member ID, not the IDS parsed above, and raises 50555 when ID
        ' is empty.
        If ID = "" Then
            'Si no pasan ID
            Err.Raise(50555, , "ID inexistente")
        End If

        ' FileGet into a String reads as many characters as the string already holds. Pre-sizing
        ' with Space therefore reads exactly 2 characters at byte 1 and 4 characters at byte 31.
        anyo = Space(2)
        Maximo = Space(4)
        numero = FreeFile()
        ' A missing company, or one that is only the extension ".NST", is rejected before any path
        ' is built.
        If IDS = "" Or Trim(UCase(IDS)) = ".NST" Then
            Err.Raise(50500, , "Empresa no existe ")
        End If
        empresa = DatosDir("")
        ' A bare name gets the data folder and extension added, so "EMP01" becomes DatosDir("") &
        ' "EMP01.nst". A name that already contains ".NST" anywhere is used as given.
        If InStr(UCase(IDS), ".NST") = 0 Then
            IDS = empresa & IDS & ".nst"
        End If
        ' The finished path is checked with IsInsideFolder against the data folder. When that
        ' check fails, the same 50500 error is raised, so only files that pass it are opened.
        If Not IsInsideFolder(IDS, empresa) Then
            Err.Raise(50500, , "Empresa no existe ")
        End If
        ' EmpName is assigned before the file is opened and keeps this value even if a later check
        ' raises.
        EmpName = IDS
        FileOpen(numero, IDS, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(numero, anyo, 1)
        FileGet(numero, Maximo, 31)
        ' MaxAux comes from the 4-character header field. Año comes from GetTotal, so the
        ' 2-character anyo is used only for the emptiness test below.
        MaxAux = Main1.GetMaxAux(Maximo)
        Año = GetTotal("año", "")
        ' Right("00" & x, 2) always yields two characters. For example, "3" becomes "03" and then
        ' 3, "" becomes "00" and then 0, and "123" becomes "23" and then 23.
        MaxAnali = CInt(Right("00" & GetTotal("NivelesCosto", ""), 2))
        ' The file is closed before the year test, so the 50501 raise does not leave the file
        ' number open.
        FileClose(numero)
        ' Null characters are removed first. A header year that is all blanks or all nulls
        ' therefore counts as undefined.
        If Trim(Replace(anyo, Chr(0), "")) = "" Then
            'No se ha definido el ejercicio de la empresa
            Err.Raise(50501, , "La empresa no tiene numero de empresa")
        End If

        Dim Sdo As New StringBuilder
        Sdo.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        Sdo.Append("<Config>" & vbCrLf)
        Sdo.Append("<MaxAux>" & CStr(MaxAux) & "</MaxAux>" & vbCrLf)
        Sdo.Append("<ANNO>" & Año & "</ANNO>" & vbCrLf)
        Sdo.Append("<ANALI>" & CStr(MaxAnali) & "</ANALI>" & vbCrLf)
        Sdo.Append("</Config>" & vbCrLf)
        Return Sdo.ToString
    End Function

#End Region

#Region "Leer Datos"
    ''' <summary>
    ''' Reads ID, EMPRESA, CUENTA and TIPO, then looks the account up in the company Datos table and
    ''' the global DATGL00.NSD file. TIPO "1" returns a plain field/value list. Any other TIPO
    ''' returns an NSMENU form, built from the global record when its NIF matches, otherwise from
    ''' the Datos record, otherwise from the Planc title with blank fields.
    ''' </summary>
    Private Function LeerDatos(ByVal RDR As XmlTextReader) As String
        Dim numero As Integer = 0
        Dim Texto As String
        Dim Cuenta As String = ""
        Dim empresa As String = ""
        Dim Tipo As String = ""
        Dim ID_ As String = ""
        Dim DBDATOS As NSFileControl4.NSFile
        Dim DBPlanc As NSFileControl4.NSFile
        Dim Sdo As New StringBuilder
        Dim Planc As Boolean = False
        While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "ID"
                        RDR.Read()
                        ID_ = RDR.Value


                    Case "EMPRESA"
                        RDR.Read()
                        empresa = getEmp(RDR)

                    Case "CUENTA"
                        RDR.Read()
                        Cuenta = Trim(RDR.Value)

                    Case "TIPO"
                        RDR.Read()
                        Tipo = RDR.Value
                End Select
            End If
        End While
        DBDATOS = New NSFileControl4.NSFile("", "", False)
        DBPlanc = New NSFileControl4.NSFile("", "", False)
        Planc = False
        OpenTable(DBDATOS, empresa, "Datos")
        ' The global file lives in GlobalDataDir, not in the company folder, and is shared by all
        ' companies.
        DBPlanc.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
        DBPlanc.MoveFirst()
        ' SeekKey positions Datos on the account key, and BookMark is then tested to see whether
        ' the account was found.
        DBDATOS.SeekKey(Cuenta)
        Texto = ""
        Sdo.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        If Tipo = "1" Then
            Sdo.Append("<DATOS Tipo='0,0' Ancho='26,40' Fields='Campo,Valor' Titulos=',' >" & vbCrLf)
            ' If the account is missing, the DATOS element is closed with no Field children.
            If DBDATOS.BookMark Then
                numero = 1
                ' Do...Loop While runs the body before testing, covering fields 1 through 19 of
                ' the Datos record.
                Do
                    Sdo.Append("<Field>" & vbCrLf)
                    Sdo.Append("<Campo>" & DBDATOS.FieldName(numero) & "</Campo>")
                    ' The value is encoded, trimmed and stripped of null characters so that
                    ' padding in the stored field does not reach the XML.
                    Texto = Trim(Encode(DBDATOS.Fields(numero))).Replace(Chr(0), "")
                    Sdo.Append("<Valor>" & Texto & "</Valor>" & vbCrLf)
                    Sdo.Append("</Field>" & vbCrLf)
                    numero = numero + 1
                Loop While numero <= 19
            End If
            Sdo.Append("</DATOS>" & vbCrLf & vbCrLf)
        Else
            Sdo.Append("<NSMENU>" & vbCrLf)
            Sdo.Append("<ID>" & ID_ & "</ID>")
            Sdo.Append("<EMPRESA>" & UrlEncode(empresa) & "</EMPRESA>")
            If DBDATOS.BookMark Then
                ' Key field 3 of the Datos record is used as the NIF. A blank NIF skips the global
                ' lookup entirely.
                If DBDATOS.KField(3, 0).Trim <> "" Then
                    DBPlanc.Filter("Nif =" & DBDATOS.KField(3, 0).Trim, 0, 2000000000, "", "")
                    DBPlanc.MoveFirst()
                    ' Planc becomes True only when the global file holds at least one record with
                    ' that NIF.
                    If DBPlanc.RecordCount = 0 Then
                        Planc = False
                    Else
                        Planc = True
                    End If
                Else
                    Planc = False
                End If
                If Planc Then
                    Sdo.Append("<TITULO>Datos Globales</TITULO>")
                Else
                    Sdo.Append("<TITULO>Datos Supletorios</TITULO>")
                End If
                Sdo.Append("<FUNCT>107</FUNCT>")
                Sdo.Append("<ITEMS>")
                If Planc Then
                    ' Only fields 1 to 9, 13 to 23, 26 to 31 and 59 to 61 of the global record are
                    ' sent, which is 29 of the 61 fields.
                    For numero = 1 To 61
                        Select Case numero
                            Case 1 To 9, 13 To 23, 26 To 31, 59 To 61
                                Sdo.Append("<ITEM>" & vbCrLf)
                                Sdo.Append("<DESCRIPCION>" & DBPlanc.FieldName(numero) & "</DESCRIPCION>")
                                Dim Def_Tipo As Integer
                                ' Selected columns get a fixed TIPO in place of the file's own
                                ' field type. All other columns report DBPlanc.FieldType.
                                Select Case numero
                                    Case 1
                                        Def_Tipo = nsenums.NSVars.AsciiNM
                                    Case 3
                                        Def_Tipo = 0
                                    Case 16
                                        Def_Tipo = 221
                                    Case 30
                                        Def_Tipo = 69
                                    Case 31, 59, 60
                                        Def_Tipo = 30
                                    Case 27
                                        Def_Tipo = NSVars.Iva ' 22
                                    Case Else
                                        Def_Tipo = DBPlanc.FieldType(numero)
                                End Select
                                Sdo.Append("<TIPO>" & CStr(Def_Tipo) & "</TIPO>")
                                Sdo.Append("<LONGITUD>" & CStr(DBPlanc.FieldLength(numero)) & "</LONGITUD>")
                                Texto = Trim(Encode(DBPlanc.Fields(numero))).Replace(Chr(0), "")
                                Sdo.Append("<VALOR>" & Texto & "</VALOR>" & vbCrLf)
                                Sdo.Append("</ITEM>" & vbCrLf)
                        End Select
                    Next
                Else
                    ' With no global match, all 19 Datos fields are sent. Fields 1 and 3 get fixed
                    ' types, and the rest report their stored type.
                    For numero = 1 To 19
                        Sdo.Append("<ITEM>" & vbCrLf)
                        Sdo.Append("<DESCRIPCION>" & DBDATOS.FieldName(numero) & "</DESCRIPCION>")
                        Dim Def_Tipo As Integer
                        Select Case numero
                            Case 1
                                Def_Tipo = 10
                            Case 3
                                Def_Tipo = 55
                            Case Else
                                Def_Tipo = DBDATOS.FieldType(numero)
                        End Select
                        Sdo.Append("<TIPO>" & CStr(Def_Tipo) & "</TIPO>")
                        Sdo.Append("<LONGITUD>" & CStr(DBDATOS.FieldLength(numero)) & "</LONGITUD>")
                        Texto = Trim(Encode(DBDATOS.Fields(numero))).Replace(Chr(0), "")
                        Sdo.Append("<VALOR>" & Texto & "</VALOR>" & vbCrLf)
                        Sdo.Append("</ITEM>" & vbCrLf)
                    Next
                End If
            Else
                ' The account has no Datos record, so a form is built from the company plan. Field
                ' 1 is the account, field 2 is the Planc title, and fields 3 to 19 are left empty.
                ' Names and lengths still come from the Datos structure.
                Sdo.Append("<TITULO>Datos Supletorios</TITULO>")
                Sdo.Append("<FUNCT>107</FUNCT>")
                Sdo.Append("<ITEMS>")
                Dim DBPLANC2 As NSFileControl4.NSFile
                DBPLANC2 = New NSFileControl4.NSFile("", "", False)
                OpenTable(DBPLANC2, empresa, "Planc")
                DBPLANC2.SeekKey(Cuenta)
                ' Index 0 is unused, so indexes 1 and 2 line up with field numbers 1 and 2. If
                ' Planc has no such account, index 2 stays Nothing and is written as empty.
                Dim datoscontables(2) As String
                datoscontables(1) = Cuenta
                If DBPLANC2.BookMark > 0 Then
                    datoscontables(2) = Encode(DBPLANC2.KField(2, 0))
                End If
                For numero = 1 To 2
                    Sdo.Append("<ITEM>" & vbCrLf)
                    Sdo.Append("<DESCRIPCION>" & DBDATOS.FieldName(numero) & "</DESCRIPCION>")
                    ' IIf evaluates both arguments, so DBDATOS.FieldType(numero) is also called
                    ' when numero is 1.
                    Sdo.Append("<TIPO>" & CStr(IIf(numero = 1, nsenums.NSVars.AsciiNM, DBDATOS.FieldType(numero))) & "</TIPO>")
                    Sdo.Append("<LONGITUD>" & CStr(DBDATOS.FieldLength(numero)) & "</LONGITUD>")
                    Sdo.Append("<VALOR>" & datoscontables(numero) & "</VALOR>" & vbCrLf)
                    Sdo.Append("</ITEM>" & vbCrLf)
                Next
                For numero = 3 To 19
                    Sdo.Append("<ITEM>" & vbCrLf)
                    Sdo.Append("<DESCRIPCION>" & DBDATOS.FieldName(numero) & "</DESCRIPCION>")
                    If numero = 3 Then
                        ' Field 3 is given type 55, the same override used for field 3 when a
                        ' Datos record exists.
                        Sdo.Append("<TIPO>" & CStr(55) & "</TIPO>")
                    Else
                        Sdo.Append("<TIPO>" & CStr(DBDATOS.FieldType(numero)) & "</TIPO>")
                    End If

                    Sdo.Append("<LONGITUD>" & CStr(DBDATOS.FieldLength(numero)) & "</LONGITUD>")
                    Sdo.Append("<VALOR></VALOR>" & vbCrLf)
                    Sdo.Append("</ITEM>" & vbCrLf)
                Next
                DBPLANC2.CloseDB()
            End If
            Sdo.Append("</ITEMS>")
            Sdo.Append("</NSMENU>" & vbCrLf)
        End If
        DBDATOS.CloseDB()
        DBPlanc.CloseDB()
        ' Any output of 119 characters or fewer is replaced by the literal "Vacio".
        If Sdo.Length > 119 Then
            Return Sdo.ToString
        Else
            Return "Vacio"
        End If

    End Function
    ''' <summary>
    ''' Builds an HTML table of account data from a single text node in the form
    ''' "account[,company]". It makes the same global-versus-Datos choice as LeerDatos, without type
    ''' or length columns. It returns "" when the account is not in Datos.
    ''' </summary>
    Private Function LeerDatos2(ByVal RDR As XmlTextReader) As String
        Dim i As Integer
        Dim Planc As Boolean = False
        ' Only the next node is read, and its Value carries the whole request string.
        RDR.Read()
        Dim campos() As String = Parse(RDR.Value, ",", False)
        Dim cadena As String = RDR.Value
        ' The company from GetEmpresa is the default. A non-blank second comma part replaces it.
        ' For example, "4300001,EMP02" gives account "4300001" and company "EMP02", while
        ' "4300001," keeps the default company.
        Dim IDS As String = GetEmpresa(RDR)
        If UBound(campos) > 0 Then
            cadena = (campos(0))
            If campos(1).Trim <> "" Then
                IDS = (campos(1).Trim)
            End If
        End If
        Dim Sdo As New StringBuilder
        Dim DBDATOS As NSFileControl4.NSFile
        Dim DBPlanc As NSFileControl4.NSFile
        Planc = False
        DBDATOS = New NSFileControl4.NSFile("", "", False)
        DBPlanc = New NSFileControl4.NSFile("", "", False)
        OpenTable(DBDATOS, IDS, "Datos")
        DBPlanc.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
        DBPlanc.MoveFirst()
        DBDATOS.SeekKey(cadena)
        Sdo.Append("<TABLE style=""BORDER-COLLAPSE: collapse"" ALIGN=CENTER BORDERCOLOR=Blue BGCOLOR=""White"" BORDER=1  cellPadding=""3"">")
        ' A missing account closes both files and returns "", which is distinct from the "Vacio"
        ' result for short output.
        If DBDATOS.BookMark Then
            If DBDATOS.KField(3, 0).Trim <> "" Then
                DBPlanc.Filter("Nif =" & DBDATOS.KField(3, 0).Trim, 0, 2000000000, "", "")
                DBPlanc.MoveFirst()
                If DBPlanc.RecordCount = 0 Then
                    Planc = False
                Else
                    Planc = True
                End If
            Else
                Planc = False
            End If
            If Planc Then
                ' The same 29 global columns as in LeerDatos are shown, one table row each, with
                ' the field name beside the cleaned value.
                For i = 1 To 61
                    Select Case i
                        Case 1 To 9, 13 To 23, 26 To 31, 59 To 61
                            Sdo.Append("<TR>")
                            Sdo.Append("<TD>" & DBPlanc.FieldName(i) & "</TD>")
                            Dim M2 As String = Trim(Encode(DBPlanc.Fields(i))).Replace(Chr(0), "")
                            Sdo.Append("<TD>" & M2 & "</TD>")
                            Sdo.Append("</TR>")
                    End Select
                Next
            Else
                For i = 1 To 19
                    Sdo.Append("<TR>")
                    Sdo.Append("<TD>" & DBDATOS.FieldName(i) & "</TD>")
                    Dim M2 As String = Trim(Encode(DBDATOS.Fields(i))).Replace(Chr(0), "")
                    Sdo.Append("<TD>" & M2 & "</TD>")
                    Sdo.Append("</TR>")
                Next
            End If
        Else
            DBDATOS.CloseDB()
            DBPlanc.CloseDB()
            Return ""
        End If
        Sdo.Append("</TABLE>" & vbCrLf)
        ' The title element is written after the closing TABLE tag and names which source filled
        ' the rows.
        If Planc Then
            Sdo.Append("<title>Datos Globales</title>")
        Else
            Sdo.Append("<title>Datos Supletorios</title>")
        End If
        DBDATOS.CloseDB()
        DBPlanc.CloseDB()
        If Sdo.Length > 119 Then
            Return Sdo.ToString
        Else
            Return "Vacio"
        End If
    End Function

#End Region

#Region "Leer Datos Complento"
    ''' <summary>
    ''' Returns every Datos record whose account starts with CUENTA as a REGISTRO element. Child
    ''' elements are named after fields 1 to 19. The count is capped by MaxLineas(False).
    ''' </summary>
    Private Function LeerDatosCompleto(ByVal RDR As XmlTextReader) As String
        Dim numero As Integer
        Dim Cuenta As String = ""
        Dim empresa As String = ""
        Dim DBDATOS As NSFileControl4.NSFile
        Dim Maximo As Integer
        Dim Linea As Integer
        While RDR.Read
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        empresa = getEmp(RDR)

                    Case "CUENTA"
                        RDR.Read()
                        Cuenta = Trim(RDR.Value)

                End Select
            End If
        End While
        Dim sdo As New StringBuilder
        DBDATOS = New NSFileControl4.NSFile("", "", False)
        OpenTable(DBDATOS, empresa, "Datos")
        ' A trailing asterisk makes this a prefix match. An empty CUENTA becomes "*" and so
        ' matches every record.
        DBDATOS.Filter("CUENTA LIKE " & Cuenta & "*", 0, 2000000000, "", "")
        sdo.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        sdo.Append("<DATOS>")
        DBDATOS.MoveFirst()
        Maximo = MaxLineas(False)
        While Not DBDATOS.Eof
            sdo.Append("<REGISTRO>")
            For numero = 1 To 19
                ' Element names come straight from FieldName, so each field name becomes an XML
                ' tag as it stands.
                sdo.Append("<" & DBDATOS.FieldName(numero) & ">")
                ' Here null characters are removed before Encode and Trim. LeerDatos strips them
                ' after.
                sdo.Append(Trim(Encode(CStr(DBDATOS.Fields(numero).Replace(Chr(0), "")))))
                sdo.Append("</" & DBDATOS.FieldName(numero) & ">")
            Next
            sdo.Append("</REGISTRO>" & vbCrLf)
            ' Linea starts at 0 and is raised after each record, so the loop stops after Maximo
            ' records. When Maximo is 0 or less, one record is still written if any match.
            Linea = Linea + 1
            If Linea >= Maximo Then Exit While
            DBDATOS.MoveNext(True)
        End While
        sdo.Append("</DATOS>" & vbCrLf)
        DBDATOS.CloseDB()
        Return sdo.ToString
    End Function
#End Region

#Region " Leer Datos Simplificado "
    ''' <summary>
    ''' Returns plain text lines in the form "name&lt;/&gt;type&lt;/&gt;length&lt;/&gt;value" for
    ''' one account, with no XML. The company PLANC record supplies the NIF and title. The global
    ''' record is used when that NIF exists there, otherwise the Datos record, otherwise a form
    ''' whose first three fields are filled in.
    ''' </summary>
    Private Function LeerDatosSimplificado(ByVal Cuenta As String, ByVal datosdir As String, ByVal Empresa As String) As String
        Dim Ancho As Integer
        Dim numero As Integer = 0
        Dim DBDATOS As NSFileControl4.NSFile
        Dim DBPlanc As NSFileControl4.NSFile
        Dim DBPLANC2 As NSFileControl4.NSFile
        Dim sdo As New StringBuilder
        Dim Planc As Boolean = False
        Dim Nif As String = ""
        Dim Titulo As String = ""
        Dim texto As String
        DBDATOS = New NSFileControl4.NSFile("", "", False)
        DBPLANC2 = New NSFileControl4.NSFile("", "", False)
        DBPlanc = New NSFileControl4.NSFile("", "", False)
        OpenTable(DBDATOS, Empresa, "datos")
        OpenTable(DBPLANC2, Empresa, "PLANC")
        DBPlanc.OpenFile(GlobalDataDir("") & "DATGL00.NSD", Assembly.GetExecutingAssembly)
        DBPlanc.MoveFirst()
        Planc = False
        ' PLANC is filtered on the exact account. Key field 14 is read as the NIF, and key field 2
        ' is read as the title.
        DBPLANC2.Filter("CUENTA =" & Cuenta, 0, 2000000000, "", "")
        DBPLANC2.MoveFirst()
        If DBPLANC2.KField(14, 0).Trim <> "" Then


            DBPlanc.Filter("Nif =" & DBPLANC2.KField(14, 0).Trim, 0, 2000000000, "", "")
            DBPlanc.MoveFirst()
            ' Nif and Titulo are set only when the NIF is non-blank. Otherwise both stay "" and
            ' the fallbacks below supply the title.
            Nif = DBPLANC2.KField(14, 0).Trim
            Titulo = DBPLANC2.KField(2, 0).Trim
            If DBPlanc.RecordCount = 0 Then
                Planc = False
            Else
                Planc = True
            End If
        Else
            Planc = False
        End If
        If Planc Then
            For numero = 1 To 61
                Select Case numero
                    Case 1 To 9, 13 To 23, 26 To 31, 59 To 61
                        Dim tipo As Integer
                        Select Case numero
                            Case 1
                                tipo = nsenums.NSVars.AsciiNM
                            Case 3
                                tipo = 0
                            Case 16
                                tipo = 221
                            Case 30
                                tipo = 69
                            Case 31, 59, 60
                                tipo = 30
                            Case 27
                                tipo = NSVars.Iva ' 22
                            Case Else
                                tipo = DBPlanc.FieldType(numero)
                        End Select
                        texto = Trim(Encode(DBPlanc.Fields(numero))).Replace(Chr(0), "")
                        ' Each line joins name, type, length and value with "</>". For example, a
                        ' field named N of type 5, length 40 and value "abc" becomes
                        ' "N</>5</>40</>abc".
                        sdo.Append(DBPlanc.FieldName(numero) & "</>" & CStr(tipo) & "</>" & CStr(DBPlanc.FieldLength(numero)) & "</>" & texto & vbCrLf)
                End Select
            Next
        Else
            ' With no global match, Datos is filtered on the exact account to decide between
            ' synthesised and stored values.
            DBDATOS.Filter("cuenta =" & Cuenta, 0, 2000000000, "", "")
            DBDATOS.MoveFirst()
            ' There is no Datos record, so only the account, the title and the NIF are filled in,
            ' and fields 4 to 19 are sent empty.
            If DBDATOS.RecordCount = 0 Then
                For numero = 1 To 19
                    Select Case numero
                        Case 1
                            ' Ancho is written into the type position of the line, not the length
                            ' position.
                            Ancho = 10 '       DefCta
                            texto = Cuenta

                        Case 2
                            Ancho = 0 ' Titulo
                            If Titulo = "" Then
                                ' With no title from PLANC, GetTitulo looks it up using the
                                ' company path datosdir & Empresa.
                                texto = GetTitulo(Cuenta, datosdir & Empresa)
                            Else
                                texto = Titulo
                            End If
                        Case 3
                            Ancho = 55  '       nif=55   en DBPLANC2
                            texto = Nif
                        Case Else
                            Ancho = DBDATOS.FieldType(numero)
                            texto = ""
                    End Select
                    sdo.Append(DBDATOS.FieldName(numero) & "</>" & CStr(Ancho) & "</>" & CStr(DBDATOS.FieldLength(numero)) & "</>" & texto & vbCrLf)
                Next
            Else
                For numero = 1 To 19
                    Select Case numero
                        Case 1
                            Ancho = 10 '       DefCta
                            texto = Cuenta

                        Case 2
                            Ancho = 0 ' Titulo
                            If Titulo = "" Then
                                ' The title falls back to Datos key field 2 when PLANC gave none.
                                Titulo = DBDATOS.KField(2, 0)
                            End If
                            texto = Titulo
                        Case 3
                            Ancho = 55  '       nif=55   en DBPLANC2
                            texto = Nif
                        Case Else
                            Ancho = DBDATOS.FieldType(numero)
                            ' The remaining values are taken from the Datos record and trimmed
                            ' only, without Encode or null stripping.
                            texto = DBDATOS.Fields(numero).Trim
                    End Select
                    sdo.Append(DBDATOS.FieldName(numero) & "</>" & CStr(Ancho) & "</>" & CStr(DBDATOS.FieldLength(numero)) & "</>" & texto & vbCrLf)
                Next
            End If
        End If
        DBDATOS.CloseDB()
        DBPlanc.CloseDB()
        DBPLANC2.CloseDB()
        ' As in the other readers, output of 119 characters or fewer becomes "Vacio".
        If sdo.Length > 119 Then
            Return sdo.ToString
        Else
            Return "Vacio"
        End If

    End Function
#End Region

#Region "ReadDirsModelo"
    ''' <summary>
    ''' Walks a folder tree recursively into XML, with a &lt;NODO1&gt; per subfolder and an
    ''' &lt;Archivo&gt; per file. Subfolders are emitted before the files of the same folder. A
    ''' returned "X" means a file was rejected, and it aborts the whole tree.
    ''' </summary>
    Private Function ReadDirsModelo(ByVal TemDir As String, ByVal Position As Integer) As String
        Dim archivos() As String
        Dim toDir As String
        Dim sfbRes As String = ""
        Dim Temres As String = ""
        Dim tx As String = ""
        archivos = Directory.GetDirectories(TemDir)
        ' tx holds the last path segment, which is the folder's own name.
        tx = Mid(TemDir, InStrRev(TemDir, "\") + 1)
        ' The root call (Position 0) writes the <xmltree> wrapper instead of a NODO1 entry. The
        ' wrapper is closed at the end.
        If Position = 0 Then
            sfbRes = sfbRes & "<xmltree>" & vbCrLf
        Else
            ' Indentation grows with depth: 5 × Position + 2 spaces, so depth 1 gets 7 spaces and
            ' depth 2 gets 12.
            sfbRes = sfbRes & Space(5 * Position + 2) & "<NODO1>" & tx & "</NODO1>" & vbCrLf
        End If
        For Each toDir In archivos
            Temres = ReadDirsModelo(toDir, Position + 1)
            ' An "X" from any subfolder is returned at once, so the caller receives "X" and no
            ' partial tree.
            If Temres = "X" Then
                ReadDirsModelo = "X"
                Exit Function
            End If
            sfbRes = sfbRes & Temres

            If Position > 0 Then
                tx = Mid(toDir, InStrRev(toDir, "\") + 1)
            End If

        Next
        Dim Directori As New DirectoryInfo(TemDir)
        Dim archives As FileInfo()
        archives = Directori.GetFiles()
        If archives.Length > 0 Then
            For Each filez As FileInfo In archives
                ' A file name with two consecutive spaces, a name containing " .NSM", or a
                ' zero-byte file makes the whole walk return "X".
                If InStr(filez.Name, "  ") > 0 Then Return "X"
                If InStr(UCase(filez.Name), " .NSM") > 0 Then Return "X"
                If filez.Length = 0 Then Return "X"
                ' Files are indented 5 × (Position + 3) spaces, so root files get 15 spaces and
                ' depth-1 files get 20.
                sfbRes = sfbRes + Space(5 * (Position + 3)) + "<Archivo>"
                ' The last four characters are dropped as the extension, so "Modelo1.nsm" is
                ' listed as "Modelo1".
                sfbRes = sfbRes & Left(filez.Name, Len(filez.Name) - 4)
                sfbRes = sfbRes & "</Archivo>" & vbCrLf

            Next
        End If
        If Position = 0 Then sfbRes = sfbRes & "</xmltree>"
        Return sfbRes
    End Function
#End Region

#Region "HtmEncode"
    ''' <summary>
    ''' Passes the text straight to Encode, so both names produce identical output.
    ''' </summary>
    Private Function HtmEncode(ByVal texto As String) As String
        Return Encode(texto)
    End Function
#End Region



End Class
