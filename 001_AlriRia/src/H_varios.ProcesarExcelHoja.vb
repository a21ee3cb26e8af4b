' Copies an uploaded workbook into the download directory under a name stamped with the company
' and the current time, then opens that copy with XlsIO. If the copy has a "Datos" sheet with rows
' in column A, it returns those rows as a menu text instead. Otherwise it opens five company
' tables for each of the nine slots from GetExcelEmpresas, rewrites formula cells through GetCN,
' CnMes and CNAño, closes the tables and saves the copy. It returns the saved path when any CN(
' cell was written, an "ERROR ..." text on failure, or "" when the uploaded file was not found in
' VBADir.
Imports System.IO
Imports Syncfusion.XlsIO
Imports Syncfusion.XlsIO.Parser.Biff_Records
Imports Syncfusion.XlsIO.Implementation.XmlSerialization
Imports System.Data.SqlClient
Imports AlriRia.MainMenu
Imports Newtonsoft.Json

Partial Friend Class H_varios

    ''' <summary>
    ''' The optional m, when given, is written into column C of the "Datos" sheet instead of reading
    ''' a menu from it.
    ''' </summary>
    Public Function ProcesarExcelHoja(ByVal Empresa As String, ByVal Archivo As String, ByVal DownLoadDirExcel As String, ByVal xFormula() As String, Optional ByVal m As Menu = Nothing) As String

        Dim Hoja As Syncfusion.XlsIO.IWorksheet

        Dim c As Integer
        Dim r As Integer
        Dim s As Integer
        Dim LaFormula As String = ""
        Dim Hoja_ As String = ""
        Dim Hojas As Integer
        Dim xEmpresa() As String
        Dim I As Integer
        Dim CambioValor As Boolean = False
        ' Only indexes 1 to 9 are used, and each index is the company slot shared with xEmpresa
        ' and Escribir.
        Dim Ta(15) As NSFileControl4.NSFile
        Dim Cn_(15) As NSFileControl4.NSFile
        Dim P_(15) As NSFileControl4.NSFile
        Dim H_(15) As NSFileControl4.NSFile
        Dim An_(15) As NSFileControl4.NSFile

        Dim xRows As Integer
        Dim xCols As Integer

        ' The name is upper-cased and ".XLS" is replaced, so "libro.xls" with company E1 becomes
        ' "LIBRO E1 (<timestamp>).xls", while "LIBRO.XLSX" keeps its trailing X after the new
        ' ".xls".
        Dim DownEx As String = DownLoadDirExcel & Replace(Archivo.ToUpper, ".XLS", " " & Empresa & " (" & Format(Now, "dd-MM-yy hh mm ss") & ").xls")

        IsIPad()

        Try
            Dim FilePath As System.IO.FileInfo = New System.IO.FileInfo(VBADir & Archivo)

            If Archivo = "" Then
                Return "ERROR Debe seleccionar una hoja de cálculo"
            End If

            ' The name must resolve inside both VBADir and DownLoadDirExcel, so names that climb
            ' out with ".." or are absolute paths are refused.
            If Not EstaDentroDe(VBADir, Archivo) OrElse Not EstaDentroDe(DownLoadDirExcel, Archivo) Then
                Return "ERROR Debe seleccionar una hoja de cálculo"
            End If

            Select Case FilePath.Extension.ToUpper
                Case ".XLS", ".XLSX"
                Case Else
                    ' A file with any other extension is removed from VBADir before the error is
                    ' returned.
                    If System.IO.File.Exists(VBADir & Archivo) Then Kill(VBADir & Archivo)
                    Return "ERROR Debe seleccionar una hoja de cálculo"
            End Select

            Dim BError1 As Boolean = False
            Dim ExcelEngine As ExcelEngine

            ExcelEngine = New ExcelEngine()
            Dim Aplicacion As IApplication

            Aplicacion = ExcelEngine.Excel

            Dim WorkBook As IWorkbook

            Try
                ' All changes are made on the timestamped copy, and the copy is deleted again if
                ' the open fails.
                FileCopy(VBADir & Archivo, DownEx)
                WorkBook = ExcelEngine.Excel.Workbooks.Open(DownEx, ExcelOpenType.Automatic)

            Catch ex As Exception
                Dim NumErr As Integer = Err.Number
                ExcelEngine.Dispose()
                If System.IO.File.Exists(DownEx) Then Kill(DownEx)
                ' The code treats error number 57 as the book being locked by another user, and
                ' any other error as an incompatible workbook.
                If NumErr = 57 Then
                    Return "ERROR El libro de EXCEL <b><i>'" & Archivo & "'</i></b> está abierto por otro usuario.<br>Vuelva a intentarlo más tarde..."
                Else
                    Return "ERROR El libro de EXCEL <b><i>'" & Archivo & "'</i></b> tiene alguna incompatibilIdad con SelvoRio, intente modificarlo</b><BR>Error: " & ex.Message
                End If
            End Try

            Dim Escribir() As Boolean

            Hojas = WorkBook.Worksheets.Count

            ReDim Escribir(15)

            ' Lets the engine be disposed with an unsaved workbook without raising an error, which
            ' the early returns rely on.
            ExcelEngine.ThrowNotSavedOnDestroy = False
            xEmpresa = GetExcelEmpresas()

            Dim vrmConAsientos As String = ""

            Try

                ' BError1 becomes True only when the upload exists in VBADir with an Excel
                ' extension, and it gates all formula processing below.
                If System.IO.File.Exists(VBADir & Archivo) Then
                    If Archivo.ToUpper.EndsWith(".XLS") Or Archivo.ToUpper.EndsWith(".XLSX") Then
                        BError1 = True
                    Else
                        If System.IO.File.Exists(VBADir & Archivo) Then Kill(VBADir & Archivo)
                        Return "ERROR Se debe elegir un documento de Excel"
                    End If
                End If

            Catch ex As Exception
                Return "ERROR Hubo un error al intentar subir el archivo"

            End Try

            Try
                Dim ConfigClavier As Boolean = False

                Dim Menu As String = "MENU:"
                ' Any exception in this block, including a missing "Datos" sheet, is swallowed and
                ' processing simply continues.
                Dim HojaConfig As Syncfusion.XlsIO.IWorksheet = WorkBook.Worksheets("Datos")
                If Not IsNothing(HojaConfig) Then
                    Dim KK As Integer
                    If m Is Nothing Then
                        ' Reads rows 1 to 100 until an empty cell or an exception in column A,
                        ' appending columns A to C tab-separated with CRLF; a row "X","Y","Z"
                        ' gives "MENU:X<tab>Y<tab>Z<CR><LF>".
                        For KK = 1 To 100
                            Try

                                If IsNothing(HojaConfig.Range(KK, 1).Value.ToString) Then Exit For
                                If HojaConfig.Range(KK, 1).Value.ToString <> "" Then
                                    ConfigClavier = True
                                    For K1 = 1 To 3
                                        Menu += HojaConfig.Range(KK, K1).Value.ToString
                                        If K1 = 3 Then
                                            Menu += vbCr & vbLf
                                        Else
                                            Menu += vbTab
                                        End If

                                    Next
                                Else
                                    Exit For
                                End If
                            Catch ex As Exception
                                Exit For
                            End Try
                        Next

                        ' With no menu rows the workbook is processed normally; with at least one,
                        ' the copy is discarded and only the menu is returned.
                        If ConfigClavier = False Then Exit Try
                        WorkBook.Close()
                        ExcelEngine.Dispose()
                        If System.IO.File.Exists(DownEx) Then Kill(DownEx)
                        Return Menu
                    Else
                        ' Row KK+1 receives item KK+2 of m, so the first row takes index 2.
                        For KK = 0 To m.Count - 1
                            HojaConfig.Range(KK + 1, 3).Value = m.GetValue(KK + 2)
                        Next
                    End If
                End If
            Catch ex As Exception

            End Try

            If BError1 Then
                ' Every slot gets an NSFile even when its company is empty, so the closing loops
                ' can call CloseDB on all nine.
                For I = 1 To 9
                    Ta(I) = New NSFileControl4.NSFile("", "", False)
                    Cn_(I) = New NSFileControl4.NSFile("", "", False)
                    P_(I) = New NSFileControl4.NSFile("", "", False)
                    H_(I) = New NSFileControl4.NSFile("", "", False)
                    An_(I) = New NSFileControl4.NSFile("", "", False)
                    If xEmpresa(I) <> "" Then

                        Try
                            ' Abrimos todas las empresas que están registradas en XEmpresa
                            OpenTable(Ta(I), xEmpresa(I), "Planc", DatosDir)
                            OpenTable(Cn_(I), xEmpresa(I), "Costo", DatosDir)
                            OpenTable(P_(I), xEmpresa(I), "Presu", DatosDir)
                            OpenTable(H_(I), xEmpresa(I), "Extra", DatosDir)
                            OpenTable(An_(I), xEmpresa(I), "Anali", DatosDir)

                            ' Escribir(I) marks slots with open tables and is checked before a
                            ' slot's data is used.
                            Escribir(I) = True ' no se cierra hasta que se termine el archivo de excel

                        Catch ex As Exception
                            For K = 1 To I
                                Ta(K).CloseDB()
                                Cn_(K).CloseDB()
                                P_(K).CloseDB()
                                H_(K).CloseDB()
                                An_(K).CloseDB()
                            Next

                            WorkBook.Close()
                            ExcelEngine.Dispose()
                            If System.IO.File.Exists(DownEx) Then Kill(DownEx)
                            Return "ERROR La empresa '" & xEmpresa(I) & "' No existe<br>Mensaje de error: " & ex.Message

                        End Try
                    End If
                Next
                BError1 = True
                vrmConAsientos = ""

                For s = 0 To Hojas - 1
                    vrmConAsientos = vrmConAsientos & WorkBook.Worksheets(s).Name.ToUpper & "¬"
                Next

                ' Row and column extents come per sheet from GetRowsAndCols, and the column scan
                ' below reaches 10 columns past that extent.
                Dim rc As RowsCols = GetRowsAndCols(WorkBook)

                For s = 0 To Hojas - 1
                    Hoja = WorkBook.Worksheets(s) ' la hoja activa
                    Hoja_ = Hoja.Name
                    Hoja.EnableSheetCalculations()

                    xRows = rc.Rows(s)
                    xCols = rc.Cols(s)

                    For r = 1 To xRows

                        For c = 1 To xCols + 10

                            LaFormula = Hoja.Range(r, c).Formula
                            Select Case LaFormula
                                Case ""
                                    ' se ignora
                                Case Else

                                    ' Only the first matching branch applies, so a formula
                                    ' containing both NOW() and CN( only gets its date fixed;
                                    ' NOW() becomes DATE(year,month,day) of the current day.
                                    If LaFormula.ToUpper.Contains("NOW()") Then
                                        Hoja.Range(r, c).Formula = LaFormula.Replace("NOW()", "DATE(" & Now.Year & "," & Now.Month & "," & Now.Day & ")")
                                    ElseIf LaFormula.ToUpper.Contains("CNMES(") Then
                                        Hoja.Range(r, c).Text = CnMes(Hoja, LaFormula)
                                    ElseIf LaFormula.ToUpper.Contains("CNAÑO(") Then
                                        ' CNAño gives the company slot, and the cell is left empty
                                        ' when that slot has no open tables.
                                        I = CNAño(Hoja, LaFormula)
                                        If Escribir(I) Then
                                            Hoja.Range(r, c).Text = "20" & GetTotal2("AÑO", xEmpresa(I))
                                        Else
                                            Hoja.Range(r, c).Text = ""
                                        End If
                                    ElseIf LaFormula.ToUpper.Contains("CN(") Then


                                        ' GetCN reads the slot tables passed in; numeric results
                                        ' are stored as numbers, other results as value and text.
                                        LaFormula = GetCN(WorkBook, Hoja, LaFormula, xEmpresa, Escribir, Ta, Cn_, P_, H_, An_)
                                        If LaFormula.ToUpper.StartsWith("ERROR") Then
                                            Hoja.Range(r, c).Text = LaFormula
                                        Else
                                            If IsNumeric(LaFormula) Then
                                                Hoja.Range(r, c).Number = LaFormula
                                            Else
                                                Hoja.Range(r, c).Value = LaFormula
                                                Hoja.Range(r, c).Text = LaFormula
                                            End If
                                        End If
                                        ' Set even when GetCN returned an error text, so such a
                                        ' sheet is still saved and returned.
                                        CambioValor = True


                                    End If
                            End Select
                        Next
                    Next
                Next

                ' Tables stay open until every sheet is scanned because any CN( cell may refer to
                ' any slot.
                For I = 1 To 9
                    Ta(I).CloseDB()
                    Cn_(I).CloseDB()
                    P_(I).CloseDB()
                    H_(I).CloseDB()
                    An_(I).CloseDB()
                Next


                If CambioValor Then
                    ' Recalculation on save lets formulas that depend on the written cells be
                    ' recomputed in the saved file.
                    WorkBook.CalculationOptions.CalculationMode = ExcelCalculationMode.Automatic
                    WorkBook.CalculationOptions.RecalcOnSave = True

                    Try
                        ' The copy is always saved in XLS format, whatever the uploaded extension.
                        WorkBook.SaveAs(DownEx, ExcelSaveType.SaveAsXLS)
                        WorkBook.Close()
                        ExcelEngine.ThrowNotSavedOnDestroy = False
                        ExcelEngine.Dispose()

                        If LocalIp Then
                            ' For local access the download directory prefix is swapped for
                            ' "LOCALIP/".
                            Return DownEx.Replace(DownLoadDirExcel, "LOCALIP/")
                        Else
                            Return DownEx
                        End If

                    Catch ex2 As Exception
                        WorkBook.Close()

                        If System.IO.File.Exists(DownEx) Then Kill(DownEx)

                        ExcelEngine.ThrowNotSavedOnDestroy = False
                        ExcelEngine.Dispose()

                        ' The reported name is the upper-cased upload cut before its last ".XLS"
                        ' plus "_VBA.XLS", so "Libro.xlsx" is reported as "LIBRO_VBA.XLS".
                        Return "ERROR No se pudo guardar la hoja : " & Mid(UCase(Archivo), 1, InStrRev(UCase(Archivo), ".XLS") - 1) & "_VBA.XLS"
                    End Try
                End If


                WorkBook.Close()
                If System.IO.File.Exists(DownEx) Then Kill(DownEx)
                ExcelEngine.ThrowNotSavedOnDestroy = False
                ExcelEngine.Dispose()

                ' Reached when no CN( cell was written; the copy is deleted.
                Return "ERROR No contiene fórmulas de Selvorio VBA"

            End If

        Catch ex As Exception
            ' Only slots whose NSFile was created are closed, since the failure may come before
            ' the slots are set up.
            For I = 1 To 9
                If Not IsNothing(Ta(I)) Then Ta(I).CloseDB()
                If Not IsNothing(Cn_(I)) Then Cn_(I).CloseDB()
                If Not IsNothing(P_(I)) Then P_(I).CloseDB()
                If Not IsNothing(H_(I)) Then H_(I).CloseDB()
                If Not IsNothing(An_(I)) Then An_(I).CloseDB()
            Next
            ' Sheet name, sheet index, row, column and formula are the values from the last cell
            ' reached, which locates the failing cell.
            Return "ERROR " & ex.Message & " (Hoja: " & Hoja_ & " Numero " & s & " Fila: " & r & " Columna: " & c & ") Formula: " & LaFormula
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Appending "a" before GetDirectoryName yields the full base directory whether or not Base
    ''' ends in a separator, and the added separator keeps a sibling such as "datos2" from matching
    ''' "datos". The length test refuses a name that resolves to the base directory itself, and any
    ''' path exception gives False.
    ''' </summary>
    Private Function EstaDentroDe(ByVal Base As String, ByVal Nombre As String) As Boolean
        Try
            Dim Raiz As String = Path.GetDirectoryName(Path.GetFullPath(Base & "a"))
            Raiz = Raiz.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim Completo As String = Path.GetFullPath(Base & Nombre)
            Return Completo.StartsWith(Raiz, StringComparison.OrdinalIgnoreCase) AndAlso Completo.Length > Raiz.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
