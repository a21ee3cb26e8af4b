' Takes the name of an uploaded .xls workbook, checks that it sits directly in the upload folder,
' opens it with Syncfusion XlsIO and replaces each CN( call found in its cells with totals read
' from per-company account tables. SubirExcelVBA first opens three NSFile tables (Planc, Costo and
' Presu) for each of up to nine companies listed by GetExcelEmpresas. It then walks every sheet
' cell by cell, parses each CN call's arguments (account, company, value type, month range, source
' table) and sums monthly fields over the matching records. It writes the result back into the
' cell. ArchivoEnCarpeta is the path check run before the file is opened. When at least one CN
' call was seen, the workbook is saved beside the upload with a _vba.xls suffix; the result is a
' status string starting with OK or ERROR, or an empty string for a zero-length file.
Imports System.Web
Imports System.IO.Directory
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Xml.XPath
Imports System.Web.uiCapaDeacceso
Partial Class H_varios

    ''' <summary>
    ''' Value 1 of m supplies the file name and value 2 decides whether the original upload is kept.
    ''' UpLoadDirExcel is joined to the name by plain concatenation, so it must end with a path
    ''' separator.
    ''' </summary>
    Public Function SubirExcelVBA(ByVal m As Menu, ByVal UpLoadDirExcel As String) As String

        Dim ArchivoXLS As String 'variable que lleva el nombre del archivo para excel
        ArchivoXLS = m.GetValue(1)
        ' Built before the empty-name check; only its Extension is read below.
        Dim sFileinfo As New System.IO.FileInfo(UpLoadDirExcel & ArchivoXLS)
        ' An empty name is rejected before any path or file test.
        If ArchivoXLS = "" Then
            Return "ERROR Debe seleccionar una hoja de cálculo"
        End If
        ' Names that resolve outside the upload folder or into a subfolder of it, such as ones
        ' with ..\ or sub\ parts, are rejected before the file is opened or deleted.
        If Not ArchivoEnCarpeta(UpLoadDirExcel, ArchivoXLS) Then
            Return "ERROR Debe seleccionar una hoja de cálculo"
        End If
        ' Only the .xls extension is accepted, compared case-insensitively; any other uploaded
        ' file is deleted so it does not remain in the upload folder.
        If UCase(sFileinfo.Extension) <> ".XLS" Then
            If File.Exists(UpLoadDirExcel & ArchivoXLS) Then Kill(UpLoadDirExcel & ArchivoXLS)
            Return "ERROR Debe seleccionar una hoja de cálculo"
        End If
        ' Holds the GetTotal2 result for the chosen company. It is used as the starting month when
        ' a CN call asks for month 0, and it is compared with 01 to decide whether a from-month
        ' above the to-month may wrap around the year end.
        Dim XlEmp As String = ""
        'Inicio proceso 
        Dim NoHayError As Boolean = False
        ' Set only for CN calls with an unsupported argument count; it blocks the final write so
        ' the error text stays in the cell.
        Dim bErrorFormula As Boolean = False
        ' True when the cell holds exactly one CN call after its first character, so the total is
        ' written as a number instead of as rewritten text.
        Dim bExisteC As Boolean = False
        ' Cleared for value types 5 and 6, whose result is text, so the record summing is skipped.
        Dim bContinua As Boolean = True
        Dim ValorEvaluado As String
        Dim iEmp, i As Integer
        Dim Total As Double
        Dim TotalAcumulado As Double
        Dim TotalDebe As Double
        ' Slots 1 to 9 hold one company's tables: ConCodigosEmp is Costo, ProxPer is Planc and
        ' ConCodigosPre is Presu. The arrays are sized 16, but only those nine slots are filled.
        Dim ConCodigosEmp(15) As NSFileControl4.NSFile
        Dim ProxPer(15) As NSFileControl4.NSFile
        Dim ConCodigosPre(15) As NSFileControl4.NSFile
        Dim objXLS As New Syncfusion.XlsIO.ExcelEngine
        Dim XlApp As Syncfusion.XlsIO.IApplication = objXLS.Excel
        ' Set for companies whose three tables opened; the value type 5 lookups read a table only
        ' when this flag is set.
        Dim HayConexionEmp(15) As Boolean
        Dim lcHojaWork As Syncfusion.XlsIO.IWorksheet
        ' The workbook is opened here, before the length check, and stays open until one of the
        ' returns below closes it.
        Dim lcLibro As Syncfusion.XlsIO.IWorkbook = XlApp.Workbooks.Open(UpLoadDirExcel & ArchivoXLS)
        Dim CodCuenta, TipoTotal, CodMesDesde, CodMesHasta As String
        Dim NroEmp, CodReg As Integer
        Dim NroHojas As Integer = lcLibro.Worksheets.Count
        Dim vValores As String
        Dim Largo As Double
        Dim Col1 As Integer
        Dim Col2 As Integer
        Dim ColumnaCelda As String
        Dim r, c As Integer
        Dim iHoja As Integer
        Dim arrayForm As String()
        ' Zero-based string index of each CN( in the cell text, stored from slot 1 onward; slot 0
        ' is not filled.
        Dim PosLlave() As Integer

        ' Lets the engine be disposed while the workbook has unsaved changes without raising an
        ' exception.
        objXLS.ThrowNotSavedOnDestroy = False

        ' ArrayExcel(1) to ArrayExcel(9) name the companies that a CN call selects by number 1 to
        ' 9. An empty entry means no tables are opened for that slot.
        Dim ArrayExcel() As String = GetExcelEmpresas()
        ' Set once any cell contains a CN call; it decides between saving the processed copy and
        ' rejecting the workbook.
        Dim bEscribooFmto As Boolean = False
        Try

            ' A zero-length file leaves NoHayError False, which leads to the empty-string result
            ' at the end.
            If FileLen(UpLoadDirExcel & ArchivoXLS) <> 0 Then
                ' Repeats the extension check on the last four characters of the full path.
                If UCase(Microsoft.VisualBasic.Right(UpLoadDirExcel & ArchivoXLS, 4)) <> ".XLS" Then
                    If File.Exists(UpLoadDirExcel & ArchivoXLS) Then Kill(UpLoadDirExcel & ArchivoXLS)
                    Return "ERROR Se debe elegir un documento de Excel"
                End If
                NoHayError = True
            End If

        Catch e As Exception
            ' A failure while reading the file length returns here, before any table is opened.
            Return "ERROR Hubo un error al intentar subir el archivo"
        End Try

        If NoHayError Then
            'En principio abro las tablas que voy a usar 
            For iEmp = 1 To 9
                ' All three table objects are created for every slot, even one without a company,
                ' so the closing loops can call CloseDB on slots 1 to 9 without meeting Nothing.
                ProxPer(iEmp) = New NSFileControl4.NSFile("", "", False)
                ConCodigosEmp(iEmp) = New NSFileControl4.NSFile("", "", False)
                ConCodigosPre(iEmp) = New NSFileControl4.NSFile("", "", False)
                If ArrayExcel(iEmp) <> "" Then

                    Try
                        ' Opens the Planc, Costo and Presu tables of this company from DatosDir;
                        ' any failure is reported as a company that does not exist.
                        MainMenu.SharedSubs.OpenTable(ProxPer(iEmp), ArrayExcel(iEmp), "Planc", DatosDir)
                        MainMenu.SharedSubs.OpenTable(ConCodigosEmp(iEmp), ArrayExcel(iEmp), "Costo", DatosDir)
                        MainMenu.SharedSubs.OpenTable(ConCodigosPre(iEmp), ArrayExcel(iEmp), "Presu", DatosDir)
                        HayConexionEmp(iEmp) = True
                    Catch
                        ' Closes every slot up to the failing one, including slots with no
                        ' company, then releases the workbook and engine before returning.
                        For i = 1 To iEmp
                            ProxPer(i).CloseDB()
                            ConCodigosEmp(i).CloseDB()
                            ConCodigosPre(i).CloseDB()
                        Next
                        lcLibro.Close()
                        objXLS.Dispose()
                        Return "ERROR La empresa " & ArrayExcel(iEmp) & " No existe"
                    End Try

                End If
            Next
            NoHayError = True
            'Recorro las hojas
            For iHoja = 0 To NroHojas - 1
                ' Col1 and Col2 end one past the used row and column counts, because a VB For
                ' counter is left at end + 1 when the loop finishes. The loops have no body; they
                ' only leave that value. Example: 20 used rows give Col1 = 21, so rows 1 to 31 are
                ' scanned.
                Col1 = 0
                Col2 = 0
                lcHojaWork = lcLibro.Worksheets.Item(iHoja)
                Largo = lcHojaWork.UsedRange.Count
                ' A blank A1 gets a non-breaking space so the used range starts at A1 and its
                ' counts reach the last used row and column. ChrW(160) is treated as empty later,
                ' when a company or value-type cell is read.
                If lcHojaWork.Range(1, 1).Value.ToString = "" Then
                    Try
                        lcHojaWork.Range(1, 1).Value = ChrW(160)
                    Catch exc As Exception
                    End Try

                End If

                ' An exception while reading the used range skips the sheet's cell scan.
                NoHayError = True
                Try
                    For Col1 = 1 To lcHojaWork.UsedRange.Rows.Length
                    Next
                Catch ex As Exception
                    NoHayError = False
                End Try
                Try
                    For Col2 = 1 To lcHojaWork.UsedRange.Columns.Length
                    Next
                Catch ex As Exception
                    NoHayError = False
                End Try
                If NoHayError Then
                    ' The scan also covers ten rows and ten columns past the used area; cells
                    ' whose formula text is blank are skipped.
                    For r = 1 To Col1 + 10
                        For c = 1 To Col2 + 10
                            If Trim(lcHojaWork.Range(r, c).Formula) <> "" Then
                                ColumnaCelda = lcHojaWork.Range(r, c).Formula
                                ValorEvaluado = ColumnaCelda
                                bErrorFormula = False
                                Dim PosCN As Integer = 0
                                ReDim Preserve PosLlave(0)
                                Dim PosicionParentesis As Integer = 0
                                ' The CNLLaves result is both the text searched for calls and the
                                ' starting value of ValorEvaluado, in which each call is later
                                ' replaced by its total.
                                ColumnaCelda = CNLLaves(ValorEvaluado)
                                ValorEvaluado = ColumnaCelda
                                ' Collects the index of every CN( occurrence. The case-sensitive
                                ' search restarts one character after the last hit and stops when
                                ' IndexOf returns -1. A hit at index 0 becomes 1, so the loop goes
                                ' on. For =CN("1")+CN("2") it stores 1 and 9, and
                                ' PosicionParentesis ends at 2.
                                Do
                                    PosCN = ColumnaCelda.IndexOf("CN(", PosCN)
                                    If PosCN >= 0 Then
                                        PosicionParentesis += 1
                                        ReDim Preserve PosLlave(PosicionParentesis)
                                        PosLlave(PosicionParentesis) = PosCN
                                        PosCN += 1
                                    End If
                                Loop While PosCN > 0
                                Dim Pesos(PosicionParentesis) As Double
                                ' Cells without a CN call are left unchanged.
                                If PosicionParentesis > 0 Then
                                    Total = 0
                                    TotalAcumulado = 0
                                    TotalDebe = 0
                                    bEscribooFmto = True
                                    ' Each pass evaluates one CN call in the order the calls
                                    ' appear; an Exit For below abandons the remaining calls of
                                    ' this cell.
                                    For iEmp = 1 To PosicionParentesis
                                        bContinua = True
                                        ' The flags choose which argument groups are read:
                                        ' bGastitos the company (argument 2), bSaldo the value
                                        ' type (argument 3) and bCodEmp the months (arguments 4
                                        ' and 5). Cases 4 and 5 leave bGastitos at this True start
                                        ' value.
                                        Dim bGastitos As Boolean = True
                                        Dim bSaldo As Boolean = True
                                        Dim bCodEmp As Boolean = True
                                        ' Cuts the call text from the C of CN( up to the first ),
                                        ' so arguments cannot contain a closing parenthesis. Mid
                                        ' is one-based, hence the +1 on the zero-based index.
                                        vValores = Mid(ColumnaCelda, PosLlave(iEmp) + 1, Len(ColumnaCelda))
                                        vValores = Mid(vValores, 1, InStr(vValores, ")"))
                                        ' Commas and semicolons both separate arguments. The first
                                        ' piece still carries CN( and the last piece carries the
                                        ' closing ), and each case strips these.
                                        arrayForm = vValores.Split(","c, ";"c)
                                        CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                        ' Defaults for a bare call: company 1, value type 0 (plain
                                        ' total), months 0 to 12 and source table Planc.
                                        NroEmp = 1
                                        CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                        CodReg = 0
                                        CodMesDesde = "0"
                                        CodMesHasta = "12"
                                        TipoTotal = "Planc"
                                        ' The argument count decides the format. Example:
                                        ' CN("101") is one piece of length 9; Mid from 4 with
                                        ' length 9 - 4 gives "101" with its quotes, and the next
                                        ' line strips them to 101.
                                        Select Case arrayForm.Length
                                            Case 1     'una sola formula de cuenta "CN(""101"")" solo columna 0
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)) - 4)
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                bGastitos = False
                                                bSaldo = False
                                                bCodEmp = False
                                            Case 2 'cn(101,2) cuentan con columna
                                                ' Drops the trailing ) from the company argument, so
                                                ' 2) becomes 2.
                                                arrayForm(1) = Mid(arrayForm(1), 1, Len(arrayForm(1)) - 1)
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                bGastitos = True
                                                bSaldo = False
                                                bCodEmp = False
                                            Case 3 'cn(101,2,3)
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                ' Drops the trailing ) from the value-type argument.
                                                arrayForm(2) = Mid(arrayForm(2), 1, Len(arrayForm(2)) - 1)
                                                bGastitos = True
                                                bSaldo = True
                                                bCodEmp = False
                                            ' Four arguments: the fourth is a single month, and
                                            ' its ) is stripped in the month block below.
                                            Case 4
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                bSaldo = True
                                                bCodEmp = True
                                            ' Five arguments: a month range whose last value loses
                                            ' its ) in the month block.
                                            Case 5
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                bSaldo = True
                                                bCodEmp = True
                                            Case 6
                                                CodCuenta = Mid(arrayForm(0), 4, Len(arrayForm(0)))
                                                If Left(CodCuenta, 1) = """" Then CodCuenta = Mid(CodCuenta, 2, Len(CodCuenta) - 2)
                                                bGastitos = True
                                                bSaldo = True
                                                bCodEmp = True
                                                'Cual es el archivo del cual saco datos.
                                                If Left(arrayForm(5), 1) = "6" Then TipoTotal = "Presu"
                                                If Left(arrayForm(5), 1) = "8" Then TipoTotal = "Costo"
                                            Case Else
                                                ' Seven or more arguments: error text replaces the
                                                ' cell, and bErrorFormula keeps it from being
                                                ' overwritten at the end.
                                                CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: No se puede evaluar la fórmula :" & vValores
                                                bErrorFormula = True
                                                Exit For
                                        End Select

                                        ' An account that is not numeric is read as a cell address
                                        ' on the same sheet, such as B4, and that cell's value
                                        ' becomes the account; an empty cell produces an error.
                                        If Not IsNumeric(CodCuenta) Then 'Si el codigo de la cuenta es una direccion de otra celda busco el valor
                                            If Len(Trim(lcHojaWork.Range(CodCuenta).Value)) = 0 Then
                                                CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: Cuenta no definida en  :" & CodCuenta & "   Fórmula :" & vValores
                                                Exit For
                                            End If
                                            CodCuenta = lcHojaWork.Range(CodCuenta).Value
                                        End If
                                        'La empresa
                                        If bGastitos Then
                                            ' The company is either a literal from 1 to 9 or a
                                            ' cell address whose value must be numeric and from 1
                                            ' to 9; blank cells and ChrW(160) cells count as
                                            ' empty.
                                            If IsNumeric(arrayForm(1)) Then
                                                NroEmp = CInt(arrayForm(1))
                                                If NroEmp < 1 Or NroEmp > 9 Then
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: Empresa  debe estar entre 1 y 9  (" & Trim(NroEmp) & ")  Fórmula :" & vValores
                                                    Exit For
                                                End If
                                                ' Fetches XlEmp for the chosen company's ArrayExcel
                                                ' entry.
                                                XlEmp = GetTotal2("Apertura", ArrayExcel(NroEmp))
                                            Else
                                                '¿La celda está vacia?
                                                If Trim(lcHojaWork.Range(arrayForm(1)).Value) = ChrW(160) Or Trim(lcHojaWork.Range(arrayForm(1)).Value) = Nothing Then
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: No hay empresa en :" & arrayForm(1) & "   Fórmula :" & vValores
                                                    Exit For
                                                End If
                                                If IsNumeric(lcHojaWork.Range(arrayForm(1)).Value) Then
                                                    If CInt(lcHojaWork.Range(arrayForm(1)).Value) <= 0 Or CInt(lcHojaWork.Range(arrayForm(1)).Value) > 9 Then
                                                        'La celda podría contener un valor no válido
                                                        CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: La Empresa  debe estar entre 1 y 9 en la Celda " & arrayForm(1) & "   Fórmula :" & vValores
                                                        Exit For
                                                    End If
                                                Else
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: La Empresa  debe estar entre 1 y 9 en la Celda " & arrayForm(1) & "   Fórmula :" & vValores
                                                    Exit For
                                                End If
                                                ' The cell value, already checked as numeric and in
                                                ' range, becomes the company index.
                                                NroEmp = lcHojaWork.Range(arrayForm(1)).Value
                                                XlEmp = GetTotal2("Apertura", ArrayExcel(NroEmp))
                                            End If
                                        End If
                                        ' Value types: 0 plain total, 1 sum of field 12 only, 2
                                        ' negated sum of field 13, 3 total clipped at zero, 4
                                        ' negative total made positive and positive total made
                                        ' zero, 5 the account's text from field 2, 6 the company's
                                        ' ArrayExcel entry. Example: a total of -250 gives 0 with
                                        ' type 3 and 250 with type 4.
                                        If bSaldo Then
                                            bContinua = True
                                            'Veo si la td tiene un valor valido
                                            If IsNumeric(arrayForm(2)) Then
                                                CodReg = CInt(arrayForm(2))
                                                If CodReg < 0 Or CodReg > 6 Then
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: El valor debe estar entre 0 y 6 (" & Trim(CodReg) & ")  Fórmula :" & vValores
                                                    Exit For
                                                Else
                                                    ' Types 6 and 5 produce text and stop the summing;
                                                    ' ValorEvaluado becomes that text instead of having
                                                    ' the call replaced.
                                                    If CodReg = 6 Then
                                                        bContinua = False
                                                        ValorEvaluado = ArrayExcel(NroEmp)
                                                    End If
                                                    If CodReg = 5 Then
                                                        bContinua = False
                                                        ValorEvaluado = ""

                                                        ' Looks up the account by key in the table chosen by
                                                        ' TipoTotal. If the company has no open tables or
                                                        ' the key is missing, the result stays empty.
                                                        If HayConexionEmp(NroEmp) Then
                                                            Select Case TipoTotal
                                                                Case "Planc"
                                                                    If ProxPer(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                        ValorEvaluado = Trim(ProxPer(NroEmp).KField(2, 0))
                                                                    End If
                                                                Case "Costo"
                                                                    If ConCodigosEmp(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                        ValorEvaluado = Trim(ConCodigosEmp(NroEmp).KField(2, 0))
                                                                    End If
                                                                Case "Presu"
                                                                    If ConCodigosPre(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                        ValorEvaluado = Trim(ConCodigosPre(NroEmp).KField(2, 0))
                                                                    End If
                                                            End Select
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' Same rules as the literal branch, but the value
                                                ' type is read from a cell; a blank cell or
                                                ' ChrW(160) cell is an error.
                                                If Trim(lcHojaWork.Range(arrayForm(2)).Text) = ChrW(160) Or Trim(lcHojaWork.Range(arrayForm(2)).Text) = Nothing Then
                                                    CodReg = 0
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: No hay Valores :" & arrayForm(2) & "   Fórmula :" & vValores
                                                    Exit For
                                                End If

                                                If IsNumeric(lcHojaWork.Range(arrayForm(2)).Value) Then
                                                    If CInt(lcHojaWork.Range(arrayForm(2)).Value) < 0 Or CInt(lcHojaWork.Range(arrayForm(2)).Value) > 6 Then
                                                        'La celda podría contener un valor no válido
                                                        CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR: El valor debe estar entre 0 y 6 en la Celda " & arrayForm(2) & "   Fórmula :" & vValores
                                                        Exit For
                                                    Else
                                                        CodReg = CInt(lcHojaWork.Range(arrayForm(2)).Value)
                                                        If CInt(lcHojaWork.Range(arrayForm(2)).Value) = 5 Then
                                                            bContinua = False
                                                            ValorEvaluado = ""

                                                            If HayConexionEmp(NroEmp) Then
                                                                Select Case TipoTotal
                                                                    Case "Planc"
                                                                        If ProxPer(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                            ValorEvaluado = Trim(ProxPer(NroEmp).KField(2, 0))
                                                                        End If
                                                                    Case "Costo"
                                                                        If ConCodigosEmp(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                            ValorEvaluado = Trim(ConCodigosEmp(NroEmp).KField(2, 0))
                                                                        End If
                                                                    Case "Presu"
                                                                        If ConCodigosPre(NroEmp).SeekKey(CodCuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                                                            ValorEvaluado = Trim(ConCodigosPre(NroEmp).KField(2, 0))
                                                                        End If
                                                                End Select
                                                            End If
                                                        End If
                                                        If CInt(lcHojaWork.Range(arrayForm(2)).Value) = 6 Then
                                                            bContinua = False
                                                            ValorEvaluado = ArrayExcel(NroEmp)
                                                        End If
                                                    End If
                                                End If
                                            End If


                                        End If
                                        ' Month arguments may be literals or cell addresses read
                                        ' through DisplayText. Four arguments give one month for
                                        ' both ends, five give from and to, and six give from and
                                        ' to followed by the table selector.
                                        If bCodEmp Then
                                            If arrayForm.Length = 4 Then
                                                ' Strips the ) of the final argument, so 3) becomes
                                                ' 3.
                                                CodMesDesde = Mid(arrayForm(3), 1, Len(arrayForm(3)) - 1)
                                                CodMesHasta = CodMesDesde
                                                If Not IsNumeric(CodMesDesde) Then
                                                    CodMesDesde = lcHojaWork.Range(CodMesDesde).DisplayText
                                                    CodMesHasta = CodMesDesde
                                                End If
                                            ElseIf arrayForm.Length = 5 Then
                                                CodMesDesde = arrayForm(3)
                                                CodMesHasta = Mid(arrayForm(4), 1, Len(arrayForm(4)) - 1)

                                                If Not IsNumeric(arrayForm(3)) Then
                                                    CodMesDesde = lcHojaWork.Range(arrayForm(3)).DisplayText
                                                End If
                                                If Not IsNumeric(CodMesHasta) Then
                                                    CodMesHasta = lcHojaWork.Range(CodMesHasta).DisplayText
                                                End If
                                            Else
                                                If IsNumeric(arrayForm(3)) Then
                                                    CodMesDesde = arrayForm(3)
                                                Else
                                                    CodMesDesde = lcHojaWork.Range(arrayForm(3)).DisplayText
                                                End If

                                                If IsNumeric(arrayForm(4)) Then
                                                    CodMesHasta = arrayForm(4)
                                                Else
                                                    CodMesHasta = lcHojaWork.Range(arrayForm(4)).DisplayText
                                                End If
                                            End If
                                            ' An empty month, for example an empty referenced
                                            ' cell, writes an error and abandons the cell's
                                            ' remaining calls.
                                            If Len(CodMesDesde) = 0 Then 'Mes desde vacio
                                                CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR:  en consulta de fechas " & arrayForm(3) & " sin datos Fórmula :" & vValores
                                                Exit For
                                            End If
                                            If Len(CodMesHasta) = 0 Then 'Mes hasta vacio
                                                CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR:  en consulta de fechas " & arrayForm(4) & " sin datos Fórmula :" & vValores
                                                Exit For
                                            End If
                                            ' A from-month above the to-month is an error only
                                            ' when XlEmp is 01; otherwise it is a range across the
                                            ' year end and is handled in the summing below.
                                            If CInt(CodMesDesde) > CInt(CodMesHasta) Then
                                                If XlEmp = "01" Then
                                                    CType(lcHojaWork.Range(r, c), Syncfusion.XlsIO.IRange).Text = "ERROR:  en consulta de fechas    Fórmula :" & vValores
                                                    Exit For
                                                End If
                                            End If

                                        End If
                                        If bContinua Then
                                            ' Without a company argument XlEmp is still empty, so
                                            ' it is fetched for the default company 1.
                                            If XlEmp = "" Then
                                                XlEmp = GetTotal2("Apertura", ArrayExcel(NroEmp))
                                            End If
                                            bExisteC = False
                                            Dim CuentaUsada As New NSFileControl4.NSFile("", "", False)
                                            Dim bLeer As Boolean = False
                                            ' Planc and Costo share the monthly-field summing;
                                            ' Presu is handled in the Else branch.
                                            If TipoTotal = "Planc" Or TipoTotal = "Costo" Then
                                                If TipoTotal = "Planc" Then
                                                    CuentaUsada = ProxPer(NroEmp)
                                                Else
                                                    CuentaUsada = ConCodigosEmp(NroEmp)
                                                End If


                                                Total = 0
                                                TotalAcumulado = 0
                                                TotalDebe = 0
                                                ' Scans every record from the start instead of
                                                ' seeking, so each record whose field 1 equals the
                                                ' account adds to the totals.
                                                CuentaUsada.MoveFirst()


                                                Do While Not CuentaUsada.Eof
                                                    bLeer = False
                                                    If Trim(CuentaUsada.KField(1, 0)) = Trim(CodCuenta) Then
                                                        ' Months 0 to 0 take only index 0 of fields 12 and
                                                        ' 13; a from-month with a to-month of 0 gives zero.
                                                        If CodMesDesde = "0" And CodMesHasta = "0" Then
                                                            'caso de "cn("0101",,,)
                                                            Total += Math.Round(CDbl(CuentaUsada.KField(12, 0)) + CDbl(CuentaUsada.KField(13, 0)), 2)
                                                            bLeer = True
                                                        End If
                                                        If CodMesDesde <> "0" And CodMesHasta = "0" Then
                                                            Total = 0
                                                            bLeer = True
                                                        End If
                                                        If Not bLeer Then
                                                            ' A start month of 0 adds index 0 and then starts
                                                            ' the range at XlEmp. CodMesDesde keeps that value,
                                                            ' so later matching records in the scan skip index
                                                            ' 0.
                                                            If CodMesDesde = "0" Then
                                                                Total += CDbl(CuentaUsada.KField(12, 0)) + CDbl(CuentaUsada.KField(13, 0))
                                                                TotalAcumulado += CDbl(CuentaUsada.KField(12, 0))
                                                                TotalDebe += CDbl(CuentaUsada.KField(13, 0))
                                                                CodMesDesde = XlEmp

                                                            End If
                                                            ' Equal months sum that one index, an ascending
                                                            ' range sums from-month to to-month, and a
                                                            ' descending range (allowed when XlEmp is not 01)
                                                            ' sums from-month to 12 and then 1 to to-month.
                                                            ' Example: 10 to 3 sums indexes 10, 11, 12, 1, 2 and
                                                            ' 3.
                                                            If CInt(CodMesDesde) = CInt(CodMesHasta) Then
                                                                For i = CodMesDesde To CodMesHasta
                                                                    Total += CDbl(CuentaUsada.KField(12, i)) + CDbl(CuentaUsada.KField(13, i))
                                                                    TotalAcumulado += CDbl(CuentaUsada.KField(12, i))
                                                                    TotalDebe += CDbl(CuentaUsada.KField(13, i))
                                                                Next
                                                            End If

                                                            If CInt(CodMesDesde) > CInt(CodMesHasta) And XlEmp <> "01" Then
                                                                For i = CodMesDesde To 12
                                                                    Total += CDbl(CuentaUsada.KField(12, i)) + CDbl(CuentaUsada.KField(13, i))
                                                                    TotalAcumulado += CDbl(CuentaUsada.KField(12, i))
                                                                    TotalDebe += CDbl(CuentaUsada.KField(13, i))

                                                                Next
                                                                For i = 1 To CodMesHasta
                                                                    Total += CDbl(CuentaUsada.KField(12, i)) + CDbl(CuentaUsada.KField(13, i))
                                                                    TotalAcumulado += CDbl(CuentaUsada.KField(12, i))
                                                                    TotalDebe += CDbl(CuentaUsada.KField(13, i))
                                                                Next

                                                            End If
                                                            If CInt(CodMesDesde) < CInt(CodMesHasta) Then
                                                                For i = CodMesDesde To CodMesHasta
                                                                    Total += CDbl(CuentaUsada.KField(12, i)) + CDbl(CuentaUsada.KField(13, i))
                                                                    TotalAcumulado += CDbl(CuentaUsada.KField(12, i))
                                                                    TotalDebe += CDbl(CuentaUsada.KField(13, i))
                                                                Next
                                                            End If
                                                        End If
                                                        ' Rounding to two decimals and the value-type
                                                        ' mapping run after each matching record, on the
                                                        ' running totals.
                                                        Total = Math.Round(Total, 2)
                                                        TotalAcumulado = Math.Round(TotalAcumulado, 2)
                                                        TotalDebe = Math.Round(TotalDebe, 2)
                                                        If CodReg = 1 Then Total = TotalAcumulado
                                                        If CodReg = 2 Then
                                                            Total = TotalDebe
                                                            Total = -Total
                                                        End If
                                                        If CodReg = 3 Then
                                                            If Total < 0 Then Total = 0
                                                        End If
                                                        If CodReg = 4 Then
                                                            If Total > 0 Then
                                                                Total = 0
                                                            Else
                                                                Total = -Total
                                                            End If
                                                        End If
                                                    End If
                                                    CuentaUsada.MoveNext(True)

                                                Loop

                                                Pesos(iEmp) = Total
                                                bExisteC = False
                                                ' Matches a cell that is just one call after its
                                                ' first character, such as =CN("101"); then the
                                                ' numeric total is written directly.
                                                If PosicionParentesis = 1 AndAlso Mid(ColumnaCelda, 2, Len(ColumnaCelda)) = vValores Then
                                                    bExisteC = True
                                                End If
                                                ' This replaces only the call's text with the total,
                                                ' so the rest of the cell's formula text stays part
                                                ' of the value written at the end.
                                                If Not bExisteC Then
                                                    ' Str always uses a period as the decimal separator
                                                    ' and leaves a leading space for positive numbers,
                                                    ' which Trim removes. A total of 1500.5 turns the
                                                    ' call into "1500.5" with quotes.
                                                    ValorEvaluado = ValorEvaluado.Replace(vValores, """" & (Trim(Str(Math.Round(Total, 2)))) & """")
                                                End If
                                            Else
                                                ' Presu totals are computed only for value type 0;
                                                ' any other type gives 0.
                                                If CodReg = 0 Then
                                                    Total = 0
                                                    TotalAcumulado = 0
                                                    TotalDebe = 0
                                                    bExisteC = False
                                                    ' Month 0 becomes XlEmp, and months 13 and 14 map to
                                                    ' 12 for the end and 01 for the start.
                                                    If CodMesDesde = "0" Then CodMesDesde = XlEmp
                                                    If CodMesHasta = "0" Then CodMesHasta = XlEmp
                                                    If CodMesHasta = "13" Or CodMesHasta = "14" Then CodMesHasta = "12"
                                                    If CodMesDesde = "13" Or CodMesDesde = "14" Then CodMesDesde = "01"
                                                    ConCodigosPre(NroEmp).MoveFirst()
                                                    Do While Not ConCodigosPre(NroEmp).Eof
                                                        If Trim(ConCodigosPre(NroEmp).KField(1, 0)) = Trim(CodCuenta) Then
                                                            If CInt(CodMesDesde) = CInt(CodMesHasta) Or CInt(CodMesDesde) < CInt(CodMesHasta) Then
                                                                ' Field 3 is indexed from zero, so month m is index
                                                                ' m - 1; months 3 to 5 read indexes 2, 3 and 4. A
                                                                ' descending range reads from-month to December and
                                                                ' then January to to-month.
                                                                For i = CInt(CodMesDesde) - 1 To CInt(CodMesHasta) - 1
                                                                    Total += ConCodigosPre(NroEmp).KField(3, i)
                                                                Next
                                                            End If
                                                            If CInt(CodMesDesde) > CInt(CodMesHasta) And XlEmp <> "01" Then
                                                                For i = CInt(CodMesDesde) - 1 To 11
                                                                    Total += ConCodigosPre(NroEmp).KField(3, i)
                                                                Next
                                                                For i = 0 To CInt(CodMesHasta) - 1
                                                                    Total += ConCodigosPre(NroEmp).KField(3, i)
                                                                Next
                                                            End If
                                                        End If
                                                        ConCodigosPre(NroEmp).MoveNext(True)

                                                    Loop
                                                Else
                                                    Total = 0
                                                End If


                                                If PosicionParentesis = 1 AndAlso Mid(ColumnaCelda, 2, Len(ColumnaCelda)) = vValores Then
                                                    bExisteC = True
                                                End If


                                                If Not bExisteC Then
                                                    ValorEvaluado = ValorEvaluado.Replace(vValores, """" & (Trim(Str(Math.Round(Total, 2)))) & """")
                                                End If


                                            End If


                                        End If

                                    Next
                                    ' A lone call stores the numeric total; otherwise the
                                    ' rewritten text in ValorEvaluado is written through Value.
                                    If bExisteC And Not bErrorFormula Then
                                        lcHojaWork.Range(r, c).Number = Total
                                    End If
                                    If Not bErrorFormula And Not bExisteC Then
                                        lcHojaWork.Range(r, c).Value = ValorEvaluado.ToString
                                    End If
                                End If

                            End If

                        Next
                    Next
                End If

            Next
            ' Runs CloseDB on all nine slots, whether or not a company was opened there.
            For iEmp = 1 To 9
                ProxPer(iEmp).CloseDB()
                ConCodigosEmp(iEmp).CloseDB()
                ConCodigosPre(iEmp).CloseDB()
            Next
            ' Without any CN call, the upload is deleted and the workbook is rejected.
            If bEscribooFmto Then
                Try
                    ' The copy is named after the upload with its last .XLS part removed, so
                    ' Report.xls is saved as Report_vba.xls in the same folder.
                    lcLibro.SaveAs(UpLoadDirExcel & Mid(ArchivoXLS, 1, InStrRev(UCase(ArchivoXLS), ".XLS") - 1) & "_vba.xls")
                    lcLibro.Close()
                    ' A value 2 of 1 keeps the original upload; any other value deletes it after
                    ' the copy is saved.
                    If m.GetValue(2) <> "1" Then If File.Exists(UpLoadDirExcel & ArchivoXLS) Then Kill(UpLoadDirExcel & ArchivoXLS)
                    objXLS.ThrowNotSavedOnDestroy = False
                    objXLS.Dispose()
                    Return "OK Documento  """ & Mid(ArchivoXLS, 1, InStrRev(UCase(ArchivoXLS), ".XLS") - 1) & "_vba.xls""  Procesado Correctamente"
                Catch ex As Exception
                    ' When the save fails, the original upload is deleted whatever value 2 holds.
                    lcLibro.Close()
                    If File.Exists(UpLoadDirExcel & ArchivoXLS) Then Kill(UpLoadDirExcel & ArchivoXLS)
                    objXLS.ThrowNotSavedOnDestroy = False
                    objXLS.Dispose()
                    Return "ERROR No se pudo guardar la hoja : " & Mid(UCase(ArchivoXLS), 1, InStrRev(UCase(ArchivoXLS), ".XLS") - 1) & "_VBA.XLS"
                End Try

            Else
                lcLibro.Close()
                If File.Exists(UpLoadDirExcel & ArchivoXLS) Then Kill(UpLoadDirExcel & ArchivoXLS)
                objXLS.ThrowNotSavedOnDestroy = False
                objXLS.Dispose()
                Return "ERROR No contiene fórmulas de Selvorio VBA"
            End If
        Else
            ' Reached only when the file has zero length.
            Return ""
        End If


    End Function

    'Comprueba que el archivo quede directamente en la carpeta de subida
    Private Function ArchivoEnCarpeta(ByVal Carpeta As String, ByVal Archivo As String) As Boolean
        Try
            ' Both paths are resolved to absolute form, which collapses .. parts; the name _
            ' joined to the folder gives the directory that a file with no path parts would have.
            Dim rutaArchivo As String = Path.GetFullPath(Carpeta & Archivo)
            Dim rutaReferencia As String = Path.GetFullPath(Carpeta & "_")
            Return String.Equals(Path.GetDirectoryName(rutaArchivo), Path.GetDirectoryName(rutaReferencia), StringComparison.OrdinalIgnoreCase)
        Catch
            ' Invalid path characters or any other resolution error count as outside the folder.
            Return False
        End Try
    End Function

End Class
