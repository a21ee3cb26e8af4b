' Serves account-lookup and file requests for an accounting back end, mostly by reading parameters
' from an XmlTextReader, opening a per-company table with NSFile, seeking or filtering it, and
' returning a plain or XML string. Most XML-driven lookups take the value under the reader's first
' node as the account, and take the company from an EMPRESA element through getEmp. VAT and bill
' classification test account prefixes against lists from GetCuentasIVA and GetTotal. Each method
' opens and closes its own tables. XML2Menu is the one method here that writes shared state,
' setting the class-level EmpName.
Imports NSFileControl4
Imports nsenums
Imports System.Text
Imports System.Xml
Imports System.Web.HttpUtility
Imports Newtonsoft.Json

Partial Friend Class ObviNor

    ''' <summary>
    ''' Values under 100 become two zero-padded digits. From 100 upward, (NumVal - 100) \ 10 picks a
    ''' letter counted from "A" (code 65) and Mod 10 gives the digit. For example, 123 gives 23 \ 10
    ''' = 2, so "C", then 23 Mod 10 = 3, so "C3", and 7 gives "07". A trailing space is then added
    ''' in both cases.
    ''' </summary>
    Public Function GetTIVA(ByVal NumVal As Integer) As String
        If NumVal < 100 Then
            GetTIVA = Format(NumVal, "00")
        Else
            GetTIVA = Chr((NumVal - 100) \ 10 + 65) & ((NumVal - 100) Mod 10)
        End If
        GetTIVA &= " "
    End Function
    ''' <summary>
    ''' Tests each of columns 0 to 10 of the GetCuentasIVA table against rows 1 and 4, trying row 1
    ''' first within a column, and stops at the first prefix that matches. Empty entries are
    ''' skipped, because Left(Cuenta, 0) equals "" and would match every account. The array
    ''' therefore needs at least 11 columns in those rows.
    ''' </summary>
    Public Function GetSRTC(ByVal Cuenta As String) As String
        Dim CuentasIva(,) As String = GetCuentasIVA()
        Dim i As Integer
        Dim TipoIva As Integer
        For i = 0 To 10
            If Len(CuentasIva(1, i)) <> 0 AndAlso Left(Cuenta, Len(CuentasIva(1, i))) = CuentasIva(1, i) Then
                TipoIva = 1
                Exit For
            End If
            If Len(CuentasIva(4, i)) <> 0 AndAlso Left(Cuenta, Len(CuentasIva(4, i))) = CuentasIva(4, i) Then
                TipoIva = 2
                Exit For
            End If
        Next i
        ' Si la cuenta no tiene IVA retornamos x
        If TipoIva = 0 Then
            GetSRTC = "X"
        Else
            If GetTotal("IVAIGIC", "") = "1" Then
                ' IGIC
                Select Case TipoIva
                    Case 1 ' Soportado
                        GetSRTC = "T"
                    Case 2 ' Repercutido
                        GetSRTC = "C"
                    Case Else
                        GetSRTC = ""
                End Select
            Else
                ' IVA
                Select Case TipoIva
                    Case 1 ' Soportado
                        GetSRTC = "S"
                    Case 2 ' Repercutido
                        GetSRTC = "R"
                    Case Else
                        GetSRTC = ""
                End Select
            End If
        End If
    End Function
    ''' <summary>
    ''' GTI checks the comma-separated prefix list from IVA1 before the one from IVA4. An account
    ''' matching both lists is reported as "1", and one matching neither gives "".
    ''' </summary>
    Private Function GetTipoIvaCta(ByVal Cuenta As String) As String
        If GTI(Cuenta, GetTotal("IVA1", "")) <> "" Then
            GetTipoIvaCta = "1"
        ElseIf GTI(Cuenta, GetTotal("IVA4", "")) <> "" Then
            GetTipoIvaCta = "2"
        Else
            GetTipoIvaCta = ""
        End If

    End Function
    ''' <summary>
    ''' The first Read's node value is the fallback account, and a later CUENTA element replaces it
    ''' with its trimmed text. The loop runs to the end of the reader, so the last EMPRESA or CUENTA
    ''' element wins. The answer is field 6 of the Planc record, or "0" when the seek fails.
    ''' GetIsAnalitica below has the same body.
    ''' </summary>
    Public Function GetIsPresupuestoAnalitico(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Cuenta As String
        Dim clave As String
        Dim NS As New NSFile("", "", False)

        RDR.Read()
        Cuenta = RDR.Value
        clave = "0"
        Do While RDR.Read
            Dim local As String = RDR.LocalName
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                        Case "CUENTA"
                            RDR.Read()
                            Cuenta = Trim(RDR.Value)
                    End Select
            End Select
        Loop
        ' If no EMPRESA element was read, Empresa is still "" when it reaches OpenTable.
        OpenTable(NS, Empresa, "Planc")
        If NS.SeekKey(Cuenta) Then
            clave = NS.KField(6)
        End If
        NS.CloseDB()
        Return clave
    End Function
    Public Function GetIsAnalitica(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Cuenta As String
        Dim clave As String
        Dim NS As New NSFile("", "", False)

        RDR.Read()
        Cuenta = RDR.Value
        clave = "0"
        Do While RDR.Read
            Dim local As String = RDR.LocalName
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                        Case "CUENTA"
                            RDR.Read()
                            Cuenta = Trim(RDR.Value)
                    End Select
            End Select
        Loop
        OpenTable(NS, Empresa, "Planc")
        If NS.SeekKey(Cuenta) Then
            clave = NS.KField(6)
        End If
        NS.CloseDB()
        Return clave
    End Function

    ''' <summary>
    ''' Returns field 2 of the Planc record untrimmed, or "" when the account is not found. The
    ''' table is closed before returning.
    ''' </summary>
    Function GetTitulo(ByVal Cuenta As String, ByVal Empresa As String) As String
        Dim A As New NSFile("", "", False)
        GetTitulo = ""
        OpenTable(A, Empresa, "Planc")
        If A.SeekKey(Cuenta) Then
            GetTitulo = A.KField(2)
        End If
        A.CloseDB()

    End Function
    ' Obtiene el Titulo de 2 tablas para incorporarlo a las ventanas Moviment y borraBase
    Public Function GetTituloCuenta(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Cuenta As String

        ' Exit Do stops at the first EMPRESA element, so anything after it in the request is never
        ' read. An empty company or account returns "" without touching any table.
        RDR.Read()
        Cuenta = RDR.Value
        Do While RDR.Read
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                            Exit Do
                    End Select
            End Select
        Loop
        If Empresa = "" Or Cuenta = "" Then Return ""

        Return GetTituloCuenta(Cuenta, Empresa)

    End Function
    ''' <summary>
    ''' Builds one record of eight values joined by Sep: the title with ";" turned into ",", the IVA
    ''' type, the bill type, field 6, the plan, the summed Debe, the summed Haber, and the class.
    ''' The success line and the not-found line both go through Encode. An exception instead returns
    ''' its message after a fixed prefix, without Encode.
    ''' </summary>
    Public Function GetTituloCuenta(ByVal Cuenta As String, ByVal Empresa As String, Optional ByVal Sep As String = vbTab) As String
        ' Esta funcion sustituye a las dos de arriba, se le pasa el separador
        Dim Debe As Double = 0
        Dim Haber As Double = 0
        Dim line As String = ""
        ' Clase begins as "x" and keeps it unless a datgl00 lookup or the Datos fallback replaces
        ' it. So an account in no IVA list, or one with no plan, reports "x". The fallback at the
        ' Plan/Clase test runs for Clase only when a datgl00 record gave an empty field 16.
        Dim Clase As String = "x"
        Dim Plan As String = ""

        Try
            Using A As New NSFile(GetDBPath(Empresa, "Planc"), System.Reflection.Assembly.GetExecutingAssembly())
                If A.SeekKey(Cuenta) Then
                    Plan = A.KField(14)
                    Dim CuentasIva(,) As String = GetCuentasIVA()
                    ' Only rows 1 and 4 of the IVA table are examined, as in GetSRTC. Here the
                    ' match uses Like with "*" appended, so it is a prefix test where ?, # and [
                    ' in an entry act as wildcards. Only Nothing entries are skipped.
                    For j = 0 To CuentasIva.GetUpperBound(0)
                        If j = 1 OrElse j = 4 Then
                            For X = 0 To CuentasIva.GetUpperBound(1)
                                If Not IsNothing(CuentasIva(j, X)) AndAlso Cuenta Like CuentasIva(j, X) & "*" Then
                                    ' Plan comes untrimmed from field 14, so the datgl00 lookup
                                    ' runs only when it holds some non-blank text.
                                    If Plan.Trim.Length > 0 Then
                                        Using NS As New NSFile(GlobalDataDir("") & "datgl00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
                                            NS.SeekKey(Plan)
                                            ' The class is taken only when BookMark is positive
                                            ' after the seek; the SeekKey result is not used.
                                            If NS.BookMark > 0 Then
                                                Clase = NS.KField(16)
                                            End If
                                            ' Exit For leaves only the inner X loop, disposing NS
                                            ' on the way out. The outer loop still goes on to row
                                            ' 4, which can repeat the lookup and overwrite Clase.
                                            Exit For
                                        End Using
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Plan = "" is an exact comparison, so a field 14 made only of spaces does not
                    ' trigger the Datos fallback.
                    If Plan = "" Or Clase = "" Then
                        Using DAT As New NSFile(GetDBPath(Empresa, "Datos"), System.Reflection.Assembly.GetExecutingAssembly())
                            ' SeekKey always runs here even when Plan is already known. Plan
                            ' and Clase are read only when that seek lands on this account.
                            Dim Hallada As Boolean = DAT.SeekKey(Cuenta) <> 0 AndAlso DAT.KField(1).Trim = Cuenta
                            If Hallada And Plan = "" Then
                                Plan = DAT.KField(3).Trim
                            End If
                            If Clase = "" AndAlso Hallada Then
                                Clase = DAT.KField(16)
                            End If
                        End Using
                    End If
                    ' Adds slots 0 to 14 of fields 12 and 13 through CDbl. A slot that cannot
                    ' convert throws, and the outer Catch turns that into the error return.
                    For i As Integer = 0 To 14
                        Debe += CDbl(A.KField(12, i))
                        Haber += CDbl(A.KField(13, i))
                    Next
                    Dim strPlan As String = ""
                    For i As Integer = 1 To Len(Plan)
                        strPlan &= Asc(Mid(Plan, i, 1)) & "-"
                    Next
                    ' Debe and Haber are turned into text by implicit conversion in the current
                    ' culture. A title such as "Caja; euros" is sent as "Caja, euros".
                    line = A.KField(2).Trim.Replace(";", ",") & Sep &
                                GetTipoIvaCta(Cuenta) & Sep &
                                GetEfectos(Cuenta) & Sep &
                                A.KField(6) & Sep &
                                Plan & Sep &
                                Debe & Sep & Haber & Sep & Clase
                Else
                    line = "ERROR Cuenta inexistente" & " (" & Cuenta & ")"
                End If
            End Using
            Dim Ret As String = Encode(line)

            Return Ret
        Catch ex As Exception
            Return "ERROR:ZZZZZ" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Looks up an analytic account in the Costo table, reading only up to the first EMPRESA
    ''' element. It returns the trimmed title with ";" replaced by ",", or the literal "Cuenta
    ''' inexistente".
    ''' </summary>
    Public Function GetTituloANALI(ByVal RDR As XmlTextReader) As String
        ' Obtiene el Titulo de una cuenta analitica para incorporarlo a Moviment
        Dim Empresa As String = ""
        Dim Cuenta As String
        Dim Titulo As String
        Dim A As New NSFile("", "", False)

        RDR.Read()
        Cuenta = RDR.Value
        Do While RDR.Read
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                            Exit Do
                    End Select
            End Select
        Loop
        OpenTable(A, Empresa, "Costo")
        If A.SeekKey(Cuenta) Then
            Titulo = A.KField(2).Trim.Replace(";", ",")
        Else
            Titulo = "Cuenta inexistente"
        End If
        A.CloseDB()
        Return Titulo
    End Function

    ''' <summary>
    ''' Returns "x" as soon as any trimmed, non-empty item of the comma list is a prefix of Cuenta,
    ''' otherwise "". For example, Ti "472, 477" with Cuenta "4770003" matches on "477". A blank or
    ''' whitespace-only list returns "" at once.
    ''' </summary>
    Private Function GTI(ByVal Cuenta As String, ByVal Ti As String) As String
        GTI = ""
        If Ti.Trim().Length = 0 Then Exit Function
        Dim i As Integer
        Dim Ss() As String = Split(Ti, ",")
        For i = 0 To UBound(Ss)
            Ss(i) = Ss(i).Trim()
            If Ss(i).Length > 0 Then
                If Left(Cuenta, Ss(i).Length) = Ss(i) Then
                    GTI = "x"
                    Exit Function
                End If
            End If
        Next i
    End Function
    ''' <summary>
    ''' Same scheme as GetTipoIvaCta, using the EFECTOS1 and EFECTOS2 lists. The first list takes
    ''' precedence.
    ''' </summary>
    Private Function GetEfectos(ByVal Cuenta As String) As String
        If GEf(Cuenta, GetTotal("EFECTOS1", "")) <> "" Then
            GetEfectos = "1"
        ElseIf GEf(Cuenta, GetTotal("EFECTOS2", "")) <> "" Then
            GetEfectos = "2"
        Else
            GetEfectos = ""
        End If
    End Function
    ''' <summary>
    ''' Same prefix test as GTI: comma split, trim, ignore empty items, and return "x" on the first
    ''' match.
    ''' </summary>
    Private Function GEf(ByVal Cuenta As String, ByVal Ti As String) As String
        GEf = ""
        If Ti.Trim().Length = 0 Then Exit Function
        Dim i As Integer
        Dim Ss() As String = Split(Ti, ",")
        For i = 0 To UBound(Ss)
            Ss(i) = Ss(i).Trim()
            If Ss(i).Length > 0 Then
                If Left(Cuenta, Ss(i).Length) = Ss(i) Then
                    GEf = "x"
                    Exit Function
                End If
            End If
        Next i
    End Function


    ''' <summary>
    ''' Has three modes. An account ending in * or ? asks for the next free code. Alphabetic input
    ''' searches titles. Other input lists level-0 accounts that start with it. Every listed row is
    ''' appended as code, space, title, then ";". The Finally block closes the table even if
    ''' conversion or filtering throws.
    ''' </summary>
    Public Function GetCoincidentes(ByVal RDR As XmlTextReader, Optional ByVal Tabla As String = "PLANC") As String
        Dim Empresa As String = ""
        Dim Cuenta As String
        Dim Titulos As New Text.StringBuilder
        Dim A As New NSFile("", "", False)

        RDR.Read()
        Cuenta = RDR.Value
        Do While RDR.Read
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                    End Select
            End Select
        Loop
        OpenTable(A, Empresa, Tabla)
        Try
        ' Every ? becomes *, and the filter keeps level-0 accounts matching the pattern. MoveLast
        ' is used because the last matching account is the base for the suggestion.
        If Cuenta.EndsWith("*") Or Cuenta.EndsWith("?") Then
            Cuenta = Cuenta.Replace("?", "*")
            A.Filter("Cuenta like " & Cuenta & " and nivel = 0")
            A.MoveLast()
            ' With no match, the wildcards are dropped and the prefix is right-padded with zeros
            ' to MaxAux digits. For example, "43*" with MaxAux 10 gives "*4300000000". A prefix
            ' longer than MaxAux makes Left receive a negative length and throw.
            If A.BookMark = 0 Then
                Cuenta = Cuenta.Replace("*", "")
                Cuenta &= Left("0000000000", MaxAux - Cuenta.Length)
                Titulos.Append("*" & Cuenta)
                ' The filter is replaced with a fixed literal account before the shared listing
                ' loop below. That loop therefore runs against that literal, not the wildcard
                ' matches.
                A.Filter("Cuenta = xxxxxxxxxx")
            Else
                ' Suggests the last matching code plus one, read through CLng. For example,
                ' "4300000012" gives "*4300000013". Any leading zeros of the code are lost in the
                ' conversion.
                Titulos.Append("*" & (CLng(A.KField(1)) + 1))
                A.Filter("Cuenta = xxxxxxxxxx")
            End If
        Else
            ' When IsAlfa is True, the text is searched anywhere inside titles. The input is
            ' placed into the filter strings as is.
            If IsAlfa(Cuenta) Then
                A.Filter("Titulo like *" & Cuenta & "* AND NIVEL = 0")
            Else
                A.Filter("Cuenta like " & Cuenta & "* AND NIVEL = 0")
            End If
        End If
        A.MoveFirst()
        Do While Not (A.Eof)
            Titulos.Append(A.KField(1).Trim & " " & CleanSemicolons(A.KField(2).Trim) & ";")
            A.MoveNext(True)
        Loop
        Finally
            A.CloseDB()
        End Try
        Return Titulos.ToString
    End Function

    ''' <summary>
    ''' Analytic variant over COSTO. It has no next-code mode. Title searches are not limited to
    ''' level 0. Empty input lists every level-0 account sorted by code. Codes and titles are
    ''' appended untrimmed.
    ''' </summary>
    Public Function GetCoincidentesanali(ByVal RDR As XmlTextReader) As String
        Dim Empresa As String = ""
        Dim Cuenta As String
        Dim A As New NSFile("", "", False)

        RDR.Read()
        Cuenta = RDR.Value.Trim
        Do While RDR.Read
            Dim type As XmlNodeType = RDR.NodeType
            Select Case type
                Case XmlNodeType.Element
                    Select Case UCase(RDR.Name)
                        Case "EMPRESA"
                            RDR.Read()
                            Empresa = getEmp(RDR)
                    End Select
            End Select
        Loop
        OpenTable(A, Empresa, "COSTO")
        If IsAlfa(Cuenta) Then
            A.Filter("Titulo like *" & Cuenta & "*")
        ElseIf Cuenta = "" Then
            A.Filter("NIVEL = 0")
            A.Sort("Cuenta")
        Else
            A.Filter("Cuenta like " & Cuenta & "* AND NIVEL = 0")
        End If
        A.MoveFirst()
        Dim Titulos As New Text.StringBuilder
        Do While Not (A.Eof)
            Titulos.Append(A.KField(1) & " " & CleanSemicolons(A.KField(2)) & ";")
            A.MoveNext(True)
        Loop
        A.CloseDB()
        Return Titulos.ToString
    End Function
    ''' <summary>
    ''' Sube un nsb que se usa para crear una liquidación de IVA desde archivo
    ''' </summary>
    ''' <param name="M">Argumentos pasados por URL</param>
    ''' <returns>OK o un mensaje de error</returns>
    ''' <remarks></remarks>
    Public Function SubirBalanceEspecial(ByVal M As Menu) As String
        ' GetFileName keeps only the name part of the argument. The empty-name check runs before
        ' the .NSB extension check. The file is then moved by copying into BalDir and deleting the
        ' upload.
        Dim Archivo As String = System.IO.Path.GetFileName(M.GetValue(0))
        Dim Fi As New System.IO.FileInfo(UpLoadDirExcel() & Archivo)
        If Archivo = "" Then Return "ERROR Debe seleccionar un balance"
        If UCase(Fi.Extension) <> ".NSB" Then Return "ERROR Debe seleccionar una archivo de balance"
        Try
            If Not System.IO.Directory.Exists(BalDir()) Then MkDir(BalDir())
            FileCopy(UpLoadDir() & Archivo, BalDir() & Archivo)
            System.IO.File.Delete(UpLoadDir() & Archivo)
        Catch ex As Exception
            ' The full exception text, including the stack trace, is returned to the caller.
            Return "Error: " & ex.ToString
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Sube un nsm que se usa para crear un asiento especial desde archivo
    ''' </summary>
    ''' <param name="M">Argumentos pasados por URL</param>
    ''' <returns>OK o un mensaje de error</returns>
    ''' <remarks></remarks>
    Public Function SubirApunteModelo(ByVal M As Menu) As String
        ' Optional arguments 1 and 2 nest up to two subfolders under ModeloDir, each resolved by
        ' GetSafeChildPath, where a "" result means the path was rejected. Each level is created
        ' if missing and given a trailing separator, so the final concatenation forms a valid file
        ' path. These folders are created before the file name is checked.
        Dim Archivo As String = System.IO.Path.GetFileName(M.GetValue(0))
        Dim fi As New System.IO.FileInfo(UpLoadDir() & Archivo)
        Dim rootDir As String = ModeloDir()

        Dim sPar1 As String = M.GetValue(1)
        If sPar1 <> "" Then
            rootDir = GetSafeChildPath(rootDir, sPar1)
            If rootDir = "" Then
                Return "ERROR: Ruta no válida"
            End If
        End If
        If System.IO.Directory.Exists(rootDir) = False Then
            System.IO.Directory.CreateDirectory(rootDir)
        End If
        If rootDir.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then
            rootDir &= System.IO.Path.DirectorySeparatorChar
        End If

        Dim sPar2 As String = M.GetValue(2)
        If sPar2 <> "" Then
            rootDir = GetSafeChildPath(rootDir, sPar2)
            If rootDir = "" Then
                Return "ERROR: Ruta no válida"
            End If
            If System.IO.Directory.Exists(rootDir) = False Then
                System.IO.Directory.CreateDirectory(rootDir)
            End If
            If rootDir.EndsWith(System.IO.Path.DirectorySeparatorChar) = False Then
                rootDir &= System.IO.Path.DirectorySeparatorChar
            End If
        End If
        If Archivo = "" Then Return "ERROR Debe seleccionar un apunte modelo (extensión .NSM)"
        ' A .ZIP upload is passed to SafeExtractZip into the target folder. A non-empty message
        ' from it is returned as the error, and otherwise "OK" is returned without copying.
        If UCase(fi.Extension) <> ".NSM" Then
            If UCase(fi.Extension) = ".ZIP" Then
                Dim msgErr As String = SafeExtractZip(UpLoadDir() & Archivo, rootDir)
                If msgErr <> "" Then
                    Return msgErr
                Else
                    Return "OK"
                End If
            Else
                Return "ERROR Debe seleccionar una apunte modelo (extensión .NSM)"
            End If
        End If
        Try
            FileCopy(UpLoadDir() & Archivo, rootDir & Archivo)
            System.IO.File.Delete(UpLoadDir() & Archivo)
        Catch ex As Exception
            Return "Error: " & ex.ToString
        End Try
        Return "OK"

    End Function

    ''' <summary>
    ''' Fills a Menu from request XML. ID is passed through Main2.UnKripto. EMPRESA is URL-decoded
    ''' twice, falling back to the raw text if decoding throws, and also sets the class-level
    ''' EmpName. Once an ITEM element is reached, the inner loop consumes the rest of the reader, so
    ''' later top-level elements are not handled.
    ''' </summary>
    Public Function XML2Menu(ByVal RDR As XmlTextReader) As Menu
        Dim FirstItem As Boolean = True
        Dim Tp As NSVars
        Dim Carpeta As String = ""
        Dim M As New Menu
        Dim Descrip As String = ""
        Dim Valor As String = ""
        Dim Clave As String = ""
        Do While RDR.Read
            ' MoveToContent skips whitespace, comments and declarations, so NodeType is checked on
            ' a content node.
            RDR.MoveToContent()
            Dim Tp1 As XmlNodeType = RDR.NodeType
            Select Case Tp1
                Case XmlNodeType.Element
                    Select Case RDR.Name
                        Case "ID"
                            RDR.Read()
                            M.Id = Main2.UnKripto(RDR.Value)
                        Case "EMPRESA"
                            RDR.Read()
                            Try
                                M.Empresa = System.Net.WebUtility.UrlDecode(System.Net.WebUtility.UrlDecode(RDR.Value.Trim))
                            Catch ex As Exception
                                M.Empresa = RDR.Value.Trim
                            End Try
                            EmpName = GetSafeChildPath(DatosDir(""), M.Empresa & ".nst")
                        Case "TITULO"
                            RDR.Read()
                            M.Caption = RDR.Value
                        Case "HIDDEN"
                            RDR.Read()
                            M.HiddenData = RDR.Value
                        Case "FUNCT"
                            RDR.Read()
                            M.Funct = RDR.Value
                        Case "ITEM"
                            Clave = ""
                            Do While RDR.Read
                                Dim Tp2 As XmlNodeType = RDR.NodeType
                                Select Case Tp2
                                    Case XmlNodeType.Element
                                        Select Case RDR.Name
                                            Case "DESCRIPCION"
                                                ' Each DESCRIPCION flushes the item collected so
                                                ' far, and the final item is added after the loop.
                                                ' For items A and B, A is added when B's DESCRIPCION
                                                ' arrives and B at the end. TIPO and VALOR carry
                                                ' over to the next item if it omits them, while
                                                ' Clave is reset.
                                                If Not FirstItem Then
                                                    M.AddItem(Carpeta, Valor, Tp, Clave)
                                                End If
                                                RDR.Read()
                                                Carpeta = RDR.Value
                                                Clave = ""
                                                FirstItem = False
                                            Case "TIPO"
                                                RDR.Read()
                                                ' CInt throws if TIPO is not numeric text, and the
                                                ' exception propagates to the caller.
                                                Tp = CInt(RDR.Value)
                                            Case "VALOR"
                                                RDR.Read()
                                                Valor = RDR.Value
                                            Case "CLAVE"
                                                RDR.Read()
                                                Clave = RDR.Value
                                        End Select
                                End Select
                            Loop
                            M.AddItem(Carpeta, Valor, Tp, Clave)
                    End Select
            End Select
        Loop
        Return M
    End Function

    ''' <summary>
    ''' Returns an XML list with one C1/C2 pair per .nsb file in BalDir. The last four characters
    ''' (the extension) are dropped and the name is XML-escaped. The *.* check only skips the search
    ''' when the folder has no files at all.
    ''' </summary>
    Public Function ListaBalances(ByVal RDR As XmlTextReader) As String
        Dim Result As New Text.StringBuilder
        Dim AFile As String

        Result.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & " ?>" & vbCrLf)
        Result.Append("<CONCEPTO>" & vbCrLf)
        If Len(Dir(BalDir() & "*.*")) <> 0 Then
            AFile = Dir(BalDir() & "*.nsb")
            Do While Len(AFile) > 0
                Result.Append("<C1><C2>")
                Result.Append(System.Security.SecurityElement.Escape(Left(AFile, Len(AFile) - 4)))
                Result.Append("</C2></C1>" & vbCrLf)
                ' Dir() with no argument continues the *.nsb search started above and returns ""
                ' when it is exhausted, which ends the loop.
                AFile = Dir()
            Loop
        End If
        Result.Append("</CONCEPTO>" & vbCrLf)
        Return Result.ToString
    End Function
    ''' <summary>
    ''' Reads fixed 64-byte records in code page 1252: 1 + 22 (name) + 3 + 25 bytes, an Int32, a
    ''' Double (rate) and 1 byte. Only the name and the rate are output. Each REG holds the 1-based
    ''' record number. For example, record 3 named DOLAR with rate 1.1 gives "03 DOLAR 1.1", using
    ''' the current culture's decimal separator.
    ''' </summary>
    Public Function LeerMoneda() As String
        Dim FName As String = ConfigDir() & "moneda1.nsf"
        Dim Coder As Text.Encoding = Text.Encoding.GetEncoding(1252)
        Dim Monedas As New Text.StringBuilder
        Dim Fs As New IO.FileStream(FName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim Br As New IO.BinaryReader(Fs)
        Dim Mon As String
        Dim Camb As Double
        Dim I As Integer

        Monedas.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & " ?>" & vbCrLf)
        Monedas.Append("<CONCEPTO>" & vbCrLf)
        ' A trailing partial record makes ReadInt32 or ReadDouble throw at end of stream. Exit Do
        ' then drops that record and ends the list.
        Do While Br.BaseStream.Position < Br.BaseStream.Length
            Try
                I += 1
                Dim T1 As String = Coder.GetString(Br.ReadBytes(1))
                Mon = Coder.GetString(Br.ReadBytes(22))
                Dim T3 As String = Coder.GetString(Br.ReadBytes(3))
                Dim T4 As String = Coder.GetString(Br.ReadBytes(25))
                Dim T5 As Integer = Br.ReadInt32
                Camb = Br.ReadDouble
                Dim T7 As String = Coder.GetString(Br.ReadBytes(1))
                ' A name whose first byte is NUL is treated as empty.
                If Asc(Mon) = 0 Then
                    Mon = ""
                End If
            Catch ex As Exception
                Exit Do
            End Try

            Monedas.Append("<REGS><REG>")
            Monedas.Append(Format(I, "00 ") & Trim(Mon) & " " & Format(Camb, "##0.0##########"))
            Monedas.Append("</REG></REGS>" & vbCrLf)

        Loop
        Fs.Close()
        Monedas.Append("</CONCEPTO>")
        Return Monedas.ToString
    End Function

    ''' <summary>
    ''' Lists every record of Canal00.nsd in ConfigDir as its channel key, a space and its
    ''' description, each inside REGS/REG. The text is written without escaping.
    ''' </summary>
    Public Function LeerCanalAlfa() As String
        Dim FName As String = ConfigDir() & "Canal00.nsd"
        Dim CanalesAl As New Text.StringBuilder
        Dim Na As New NSFile("", "", False)
        CanalesAl.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & " ?>" & vbCrLf)
        CanalesAl.Append("<CONCEPTO>" & vbCrLf)
        Na.OpenFile(FName, ConfigDir)
        Na.MoveFirst()
        Do Until Na.EOF
            CanalesAl.Append("<REGS><REG>")
            CanalesAl.Append(Na.Fields("Clave Canal") & " " & Na.Fields("Descripcion Canal"))
            CanalesAl.Append("</REG></REGS>" & vbCrLf)
            Na.MoveNext(True)
        Loop
        Na.CloseDB()
        CanalesAl.Append("</CONCEPTO>")
        Return CanalesAl.ToString
    End Function


End Class
