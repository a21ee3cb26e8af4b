Imports System.Text

''' <summary>
''' Serves a cash-flow forecast screen. EjecutaFunction routes pipe-delimited commands to the CRUD
''' methods on the LIQUI file and to GenerarInforme, which projects each bank account's balance
''' month by month. Informe2 renders the same entries as totals or as a list through
''' NSMenus.Present.
''' </summary>
Public Class WsPrevisionLiquidez
    ''' <summary>
    ''' Set only by the first constructor. Informe2 and both Imprime_ methods read options, the
    ''' support id and the hidden data from it.
    ''' </summary>
    Dim M As Menu
    ''' <summary>
    ''' Setup builds the four .NSD paths below together from DatosDir, a fixed prefix and the
    ''' GetComun suffix. Each method that uses them opens its own NSFile handle by path and closes
    ''' it in a Finally block.
    ''' </summary>
    Dim Liqui As String = ""
    Dim Extra1 As String = ""
    Dim Planc1 As String = ""
    Dim Cartera As String = ""
    Dim Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Dim DatosDir As String = ""
    ''' <summary>
    ''' Config folder under the root, holding the suministros.NSG template that CopiarArchivos
    ''' copies into ConfigDir and that LEERSUMINISTROS passes to LeerConcepto2.
    ''' </summary>
    Dim DirConfigOR As String = ""
    ''' <summary>
    ''' ConfigDir is left empty here, so CopiarArchivos then works with a bare 'suministros.NSG'
    ''' file name.
    ''' </summary>
    Sub New(ByVal M1 As Menu, ByVal DatosDir1 As String, Empresa1 As String, Rootdir1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1, Rootdir1)
    End Sub
    ''' <summary>
    ''' M stays Nothing with this constructor. Informe2 and the Imprime_ methods read M, while none
    ''' of the EjecutaFunction targets do.
    ''' </summary>
    Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String, Rootdir1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1, Rootdir1)
    End Sub
    ''' <summary>
    ''' Must run before any file method, since every path field is empty until then. DatosDir and
    ''' Rootdir1 are concatenated directly, so both need to end with a path separator.
    ''' </summary>
    Private Sub Setup(ConfigDir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String, Rootdir1 As String)
        Dim Comun As String

        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1

        ' One suffix serves all four files. ImportarRegistros calls GetComun again with another
        ' company and folder to reach a previous LIQUI file.
        Comun = GetComun(Empresa1, DatosDir)

        Extra1 = DatosDir + "EXTRA" + Comun + ".NSD"
        Liqui = DatosDir + "LIQUI" + Comun + ".NSD"
        Cartera = DatosDir + "EFECT" + Comun + ".NSD"
        Planc1 = DatosDir + "PLANC" + Comun + ".NSD"
        DirConfigOR = Rootdir1 + "Config\"
    End Sub
    ''' <summary>
    ''' Commands arrive as 'NAME|argument'. The name is matched without regard to case, and only the
    ''' second pipe part is passed on, so an argument containing '|' is cut at its first pipe. An
    ''' unknown name returns an empty string.
    ''' </summary>
    Public Function EjecutaFunction(lafunction As String) As String
        Dim laf() As String = lafunction.Split("|")
        Select Case laf(0).ToUpper
            Case "INFORMEPREVISIONLIQUIDEZ"
                Return GenerarInforme(laf(1).ToString)
            Case "LISTADODEREGISTROS"
                Return DatosdeRegistros(laf(1).ToString)
            Case "EDITARREGISTROS"
                Return EditaRegistros(laf(1).ToString)
            Case "GRABARREGISTROS"
                Return GrabarRegistros(laf(1).ToString)
            Case "BORRARREGISTROS"
                Return BorrarRegistros(laf(1).ToString)
            Case "IMPORTARREGISTROS"
                Return ImportarRegistros(laf(1).ToString)
            Case "LEERSUMINISTROS"
                ' This command and REVISARARCHIVOS ignore the argument part.
                Return MainMenu.SharedSubs.LeerConcepto2("SUMINISTROS", ConfigDir, DirConfigOR)
            Case "REVISARARCHIVOS"
                Return CopiarArchivos()

        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Restores ConfigDir's suministros.NSG from the Config template when the file is missing or
    ''' zero bytes long; a non-empty file is left alone. The result is always an empty string, even
    ''' when the copy throws.
    ''' </summary>
    Public Function CopiarArchivos() As String
        Try
            If Not System.IO.File.Exists(ConfigDir & "suministros.NSG") Then
                FileCopy(DirConfigOR + "suministros.NSG", ConfigDir & "suministros.NSG")
            Else
                If FileLen(ConfigDir & "suministros.NSG") = 0 Then
                    FileCopy(DirConfigOR + "suministros.NSG", ConfigDir & "suministros.NSG")
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try

        Return ""
    End Function
    ''' <summary>
    ''' Menu value 0 chooses the report: '1' gives yearly totals and monthly averages, and anything
    ''' else gives the itemised list. An exception from either becomes the returned text.
    ''' </summary>
    Function Informe2() As String
        Try
            If M.GetValue(0) = "1" Then
                Return Imprime_Promedios()
            Else
                Return Imprime_Informes()
            End If

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Reads every LIQUI record without a filter. Each amount is annualised by how often its
    ''' periodicity code occurs in a year, and the report shows yearly totals and the same totals
    ''' divided by 12.
    ''' </summary>
    Private Function Imprime_Promedios() As String

        Dim Texto As New System.Text.StringBuilder
        Dim Supportid$ = M.GetValue(2).ToString
        Dim nfL As New NSFileControl4.NSFile("", "", False)
        Dim CostoTotal, totalIngresos As Double

        Try

            With nfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                Dim Veces As Double
                Dim Totalapunte As Double
                While Not .Eof
                    ' Periodicity code to occurrences per year: 1 gives 12, 2 gives 6, 3 gives 4,
                    ' 4 gives 2, 5 gives 1, and 6 gives one half. Code 7 or any other code counts
                    ' once. An amount of 150 with code 3 adds 600 to the year.
                    Select Case CInt(.KField(11, 0))
                        Case 1
                            Veces = 12
                        Case 2
                            Veces = 6
                        Case 3
                            Veces = 4
                        Case 4
                            Veces = 2
                        Case 5
                            Veces = 1
                        Case 6
                            Veces = 1 / 2
                        Case 7
                            Veces = 1
                        Case Else
                            Veces = 1

                    End Select
                    Totalapunte = CDbl(.KField(6, 0)) * Veces
                    ' Type 1 accumulates into expenses and type 2 into income. Records of any
                    ' other type, such as 3, are read but left out of both totals.
                    Select Case CInt(.KField(1, 0))
                        Case 1
                            CostoTotal += Totalapunte
                        Case 2
                            totalIngresos += Totalapunte
                    End Select

                    Totalapunte = 0
                    .MoveNext(True)
                End While

                Texto.Append("_Total Año " & vbCrLf)
                Texto.Append("Total Gastos: " & vbTab & CostoTotal.ToString & vbCrLf)
                Texto.Append("Total Ingresos: " & vbTab & totalIngresos.ToString & vbCrLf)
                Texto.Append("Diferencia: " & vbTab & (totalIngresos - CostoTotal).ToString & vbCrLf)
                Texto.Append(vbCrLf)
                Texto.Append("_Promedio Mensual " & vbCrLf)
                ' Averages always divide by 12, whatever the periodicity mix. With 600 of expenses
                ' and 1200 of income, the monthly lines show 50, 100 and a difference of 50.
                Texto.Append("Total Gastos: " & vbTab & (CostoTotal / 12).ToString & vbCrLf)
                Texto.Append("Total Ingresos: " & vbTab & (totalIngresos / 12).ToString & vbCrLf)
                Texto.Append("Diferencia: " & vbTab & ((totalIngresos - CostoTotal) / 12).ToString & vbCrLf)
                Texto.Append(vbCrLf)

                Dim bd As String = ""
                ' The titles argument is passed empty, and a fixed string stands where
                ' Imprime_Informes passes its size list.
                Dim parms As String = "0,3"
                Return NSMenus.Present("Totales y promedios", Empresa, "Promedios", bd, Texto.ToString, parms, ConfigDir, "000000", Supportid$, "00")

            End With
        Catch ex As Exception
        Finally
            ' Runs on every exit, including the Return inside the With. An exception in the Try is
            ' swallowed, and the method falls through to return an empty string.
            nfL.CloseDB()
        End Try
        Return ""

    End Function
    ''' <summary>
    ''' Lists the LIQUI records of one forecast type, chosen by the menu's hidden data and sorted by
    ''' Gasto. A running row number comes first, then a fixed subset of columns, with codes
    ''' translated to names.
    ''' </summary>
    Private Function Imprime_Informes() As String

        Dim Texto As New System.Text.StringBuilder
        Dim ResultadoT As New System.Text.StringBuilder
        Dim Resultado As New System.Text.StringBuilder
        Dim Tamaños As String = ""
        Dim Titulos As String = ""
        Dim Supportid$ = M.GetValue(2).ToString
        Dim HiddenData As String = M.HiddenData
        Dim i% = 1
        Dim Campo%
        Dim nfL As New NSFileControl4.NSFile("", "", False)
        ' Code-to-name tables indexed by the stored numeric code, with index 0 as the empty name
        ' for an unset code. GrabarRegistros stores these indexes, so the same tables in
        ' GrabarRegistros and DatosdeRegistros must keep this order.
        Dim MesesIniFin() As String = {"", "Mensual", "Bimensual", "Trimestral", "Semestral", "Anual", "Bianual", "Puntual"}
        Dim formadepago() As String = {"", "Efectivo", "Recibo", "Domiciliación", "Transferencia"}
        Dim Tipo() As String = {"", "Gastos", "Ingresos", "Pólizas"}

        Try

            With nfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()

                ' HiddenData is concatenated straight into the filter, so it must be the bare type
                ' code. It also indexes Tipo below, where '1', '2' and '3' give Gastos, Ingresos
                ' and Pólizas.
                .Filter("Tipo Prevision =" & HiddenData, 0, 2000000000, "", "")
                .MoveFirst()
                .Sort("Gasto")
                .MoveFirst()
                ' Builds the title and size lists from the names and types of the same fields the
                ' row loop prints. Field 19 ends both lists, so it is the only one appended
                ' without a trailing comma.
                Dim maxF% = .FieldCount - 1
                For Campo = 1 To maxF%
                    Select Case Campo
                        Case 4, 6, 7, 12, 14, 15, 16, 18
                            Resultado.Append(.FieldName(Campo).ToString)
                            Resultado.Append(",")
                            ' The field type value is what goes into the size list sent to
                            ' Present.
                            ResultadoT.Append(.FieldType(Campo).ToString)

                            ResultadoT.Append(",")
                        Case 19
                            Resultado.Append(.FieldName(Campo).ToString)
                            ResultadoT.Append(.FieldType(Campo).ToString)

                    End Select
                Next

                While Not .Eof
                    Texto.Append(i)
                    Texto.Append(vbTab)
                    Dim MaxField% = .FieldCount
                    ' Row columns follow field order, matching the header lists. Field 19 ends the
                    ' row with a line break instead of a tab.
                    For Campo = 1 To MaxField%
                        Select Case Campo
                            Case 4, 6, 7, 14, 15, 18
                                Texto.Append(.Fields(Campo).ToString)
                                Texto.Append(vbTab)
                            Case 12
                                ' Stored codes convert implicitly to array indexes. A value
                                ' outside 0 to 7 here, or outside 0 to 4 for field 16, throws, and
                                ' the report comes back empty.
                                Texto.Append(MesesIniFin(.Fields(Campo)))
                                Texto.Append(vbTab)
                            Case 16
                                Texto.Append(formadepago(.Fields(Campo)))
                                Texto.Append(vbTab)
                            Case 19
                                Texto.Append(.Fields(Campo).ToString)
                                Texto.Append(vbCrLf)

                        End Select
                    Next
                    i = i + 1

                    .MoveNext(True)
                End While
            End With
            ' 'N' titles the row-number column, and the replacements shorten field names; a name
            ' 'FORMA DE PAGO' would be shown as 'PAGO'.
            Titulos = "N," & Resultado.ToString
            Titulos = Titulos.Replace("FECHA ", "")
            Titulos = Titulos.Replace("FORMA DE ", "")
            Titulos = Titulos.Replace(" SIN IMPUESTO", "")
            Titulos = Titulos.Replace(" OPERACION", "")
            ' The row-number column gets size 8, ahead of one size per listed field.
            Tamaños = "8," & ResultadoT.ToString
            ' For support id '3', every '20' inside the size string becomes '0', so '8,20,10' is
            ' sent as '8,0,10'.
            If Supportid$ = "3" Then
                Tamaños = Tamaños.Replace("20", "0")
            End If
            Return NSMenus.Present("Informe Previsión Liquidez ", Empresa, Tipo(HiddenData), Titulos, Texto.ToString, Tamaños, ConfigDir, "000000", Supportid$, "00")

        Catch ex As Exception
        Finally
            nfL.CloseDB()
        End Try
        Return ""

    End Function
    ''' <summary>
    ''' Copies every record of the previous company's LIQUI file into the current one, unless its
    ''' ControlId is already present, so a second run adds nothing. The argument is not used.
    ''' </summary>
    Public Function ImportarRegistros(ByVal LosDatos As String) As String
        Dim NsfL As New NSFileControl4.NSFile("", "", False)
        Dim NsfaL As New NSFileControl4.NSFile("", "", False)
        Dim empresaanterior$ = GetTotal("EMPRESA ANTERIOR", DatosDir, Empresa)
        If Trim(empresaanterior$) = "" Then
            Return "No hay empresa anterior"
        End If
        Dim dirComun As String = ""
        Dim Comun As String
        Dim i%
        ' A value containing '/' carries its own folder, which LgVarios.m_Separate extracts into
        ' dirComun. Otherwise, or when that comes back empty, the current DatosDir is used.
        If InStr(empresaanterior$, "/") <> 0 Then
            LgVarios.m_Separate((empresaanterior$), dirComun, "", "")
        Else
            dirComun = Datosdir
        End If
        If dirComun = "" Then dirComun = Datosdir
        Comun = GetComun(empresaanterior$, dirComun)

        ' This open sits outside the Try, so a missing or unreadable previous file raises to the
        ' caller instead of returning the error text.
        NsfaL.OpenFile(dirComun & "LIQUI" & Comun & ".NSD", System.Reflection.Assembly.GetExecutingAssembly)
        NsfaL.MoveFirst()
        Try
            With NsfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                While Not NsfaL.Eof

                    ' Re-filtering the current file by each source ControlId is what keeps the
                    ' import from duplicating records.
                    .Filter("ControlId =" & NsfaL.KField(19, 0), 0, 2000000000, "", "")
                    .MoveFirst()
                    If .RecordCount = 0 Then
                        .AddNew()
                        ' Fields are copied by position from 1 to FieldCount - 1 of the current
                        ' file, so both files need the same layout. Values are trimmed on the way.
                        For I = 1 To .FieldCount - 1
                            .Fields(I) = NsfaL.Fields(I).Trim
                        Next
                        .Update()

                    End If
                    NsfaL.MoveNext(True)
                End While

            End With
            Return ""
        Catch
            Return "Error al importar de año anterior"
        Finally
            NsfL.CloseDB()
            NsfaL.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the records whose ControlId equals the argument. When nothing matches, nothing is
    ''' deleted and the result is still an empty string, the same as on success.
    ''' </summary>
    Public Function BorrarRegistros(ByVal LosDatos As String) As String
        Dim NsfL As New NSFileControl4.NSFile("", "", False)
        Try

            With NsfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter("ControlId =" & LosDatos, 0, 2000000000, "", "")
                .MoveFirst()
                If .RecordCount <> 0 Then
                    .Delete(-1, False)
                End If

            End With
            Return ""
        Catch
            Return "Error al borrar el registro"
        Finally
            NsfL.CloseDB()

        End Try


    End Function
    ''' <summary>
    ''' Saves one entry from twelve '~'-separated values. Value 0 is the ControlId or a
    ''' two-character type code, value 4 is the periodicity name and value 7 the payment-method
    ''' name; the rest are stored as trimmed text. Fewer than twelve parts throws inside the Try and
    ''' returns the error message.
    ''' </summary>
    Public Function GrabarRegistros(LosDatos As String) As String
        Dim NsfL As New NSFileControl4.NSFile("", "", False)
        Dim Datos$() = Split(LosDatos, "~")
        Dim MesesIniFin() As String = {"", "Mensual", "Bimensual", "Trimestral", "Semestral", "Anual", "Bianual", "Puntual"}
        Dim formadepago() As String = {"", "Efectivo", "Recibo", "Domiciliación", "Transferencia"}
        Dim TipoOperacion As String = ""
        ' A 17-digit timestamp to the millisecond, such as 20240305143015123, used as the
        ' ControlId of a new record.
        Dim Nuevo As String = Datetime.Now.ToString("yyyyMMddHHmmssfff")


        ' A two-character first value marks a new entry. It becomes the type written to field 1,
        ' and the timestamp replaces it so the ControlId filter finds no match. A value of any
        ' other length is looked up as an existing ControlId.
        If Datos$(0).Length = 2 Then
            TipoOperacion = Datos$(0)

            Datos$(0) = Nuevo
        End If

        Try

            With NsfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter("ControlId =" & Datos$(0), 0, 2000000000, "", "")
                .MoveFirst()
                ' With no match, a new record is added, always with the fresh timestamp as
                ' ControlId. If the first value was an unknown id rather than a type code, the new
                ' record's type is left empty.
                If .RecordCount = 0 Then
                    .AddNew()
                    .KField(19, 0) = Nuevo
                    .KField(1, 0) = TipoOperacion
                Else
                    .Edit()

                End If
                .KField(3, 0) = Datos$(1).Trim
                .KField(5, 0) = Datos$(2).Trim
                .KField(6, 0) = Datos$(3).Trim

                ' Names are matched against MesesIniFin without regard to case and stored as a
                ' three-digit index: 'trimestral' is index 3 and is saved as '003'. A name not in
                ' the table leaves the field as it was, and an empty name stores '0'.
                If Datos$(4).Trim <> "" Then
                    For I = 0 To UBound(MesesIniFin)
                        If UCase(MesesIniFin(I)) = Datos$(4).Trim.ToUpper Then
                            .KField(11, 0) = Microsoft.VisualBasic.Right("000" & I.ToString, 3)
                            Exit For
                        End If
                    Next
                Else
                    .KField(11, 0) = "0"

                End If

                .KField(13, 0) = Datos$(5).Trim
                .KField(14, 0) = Datos$(6).Trim
                ' Same scheme for the payment method: 'Recibo' is index 2 and is saved as '002'.
                If Trim(Datos$(7)) <> "" Then
                    For I = 0 To UBound(formadepago)
                        If UCase(formadepago(I)) = Datos$(7).Trim.ToUpper Then
                            .KField(15, 0) = Microsoft.VisualBasic.Right("000" & I.ToString, 3)
                            Exit For
                        End If
                    Next
                Else
                    .KField(15, 0) = "0"
                End If
                .KField(20, 0) = Datos$(8).Trim
                .KField(17, 0) = Datos$(9).Trim
                .KField(18, 0) = Datos$(10).Trim
                ' An empty last value is saved as '0'. GenerarInforme projects only entries whose
                ' field 21 evaluates to 0.
                If Datos$(11).Trim = "" Then Datos$(11) = "0"
                .KField(21, 0) = Datos$(11).Trim
                .Update()

            End With
            Return ""
        Catch
            Return "Error al grabar el registro"
        Finally
            NsfL.CloseDB()

        End Try

    End Function
    ''' <summary>
    ''' Returns one record's editing data as three '~'-separated parts: the names of fields 1 to 21,
    ''' their types, and the matching rows, each row starting with an 'xx' column. With no match,
    ''' the first two parts still come back and the third is empty; any exception gives an empty
    ''' string.
    ''' </summary>
    Public Function EditaRegistros(losdatos$) As String

        Dim NsfL As New NSFileControl4.NSFile("", "", False)
        Dim Datos As New System.Text.StringBuilder
        Try

            With NsfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter("ControlId =" & losdatos, 0, 2000000000, "", "")
                .MoveFirst()
                Dim i%
                For i = 1 To 20
                    Datos.Append(.FieldName(i))
                    Datos.Append(vbTab)
                Next
                Datos.Append(.FieldName(21))
                Datos.Append("~")
                For i = 1 To 20
                    Datos.Append(.FieldType(i))
                    Datos.Append(vbTab)
                Next
                Datos.Append(.FieldType(21))
                Datos.Append("~")
                ' Rows end with line breaks, while the name and type parts end with '~', so a
                ' caller splits on '~' first and then on line breaks inside the third part.
                While Not .Eof
                    Datos.Append("xx")
                    Datos.Append(vbTab)
                    For i = 1 To 20
                        Datos.Append(.Fields(i))
                        Datos.Append(vbTab)
                    Next
                    Datos.Append(.Fields(21))
                    Datos.Append(vbCrLf)
                    .MoveNext(True)
                End While

            End With
            Return Datos.ToString
        Catch
            Return ""
        Finally
            NsfL.CloseDB()

        End Try
    End Function
    ''' <summary>
    ''' The argument goes to Filter unchanged, so the caller supplies a full filter expression. Each
    ''' matching row, sorted by Gasto, lists fields 1 to 21 tab-separated, followed by an icon path
    ''' as the last column.
    ''' </summary>
    Public Function DatosdeRegistros(losdatos$) As String
        Dim NsfL As New NSFileControl4.NSFile("", "", False)
        Dim Datos As New System.Text.StringBuilder
        Dim i%
        Dim MesesIniFin() As String = {"", "Mensual", "Bimensual", "Trimestral", "Semestral", "Anual", "Bianual", "Puntual"}
        Dim formadepago() As String = {"", "Efectivo", "Recibo", "Domiciliación", "Transferencia"}
        Dim Tipo() As String = {"", "Gastos", "Ingresos", "Pólizas"}

        Try

            With NsfL
                .OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                .Filter(losdatos, 0, 2000000000, "", "")
                .MoveFirst()
                .Sort("Gasto")
                .MoveFirst()
                While Not .Eof
                    For i = 1 To 21

                        Select Case i
                            Case 12
                                ' Periodicity and payment-method codes are shown by name. A code
                                ' outside the tables throws, and the whole list comes back empty.
                                Datos.Append(MesesIniFin(.Fields(i)))
                            Case 16
                                Datos.Append(formadepago(.Fields(i)))

                            Case 4
                                ' A blank field 4 is shown as 'Sin gasto', so that column is never
                                ' empty.
                                If Trim(.Fields(i)) = "" Then
                                    Datos.Append("Sin gasto")
                                Else
                                    Datos.Append(.Fields(i).ToString)
                                End If
                            Case Else
                                Datos.Append(.Fields(i).ToString)
                        End Select
                        Datos.Append(vbTab)
                    Next
                    Datos.Append("images/bt2/Trash.png")
                    Datos.Append(vbCrLf)
                    .MoveNext(True)
                End While

            End With
            Return Datos.ToString
        Catch
            Return ""
        Finally
            NsfL.CloseDB()

        End Try
    End Function
    ''' <summary>
    ''' Projects a running balance from today to a limit date for each bank account under the
    ''' configured prefixes. It starts from the account's EXTRA total for the year so far, places
    ''' each LIQUI entry with field 21 at 0 on its due day in every month it falls due, then adds
    ''' portfolio effects due in the window. Output is tab-separated rows, with a '*_' row heading
    ''' each account and a blank line closing it.
    ''' </summary>
    Public Function GenerarInforme(losdatos As String) As String
        Dim Vadatos$() = Split(losdatos, "~")
        ' Only the last part is used, as the limit date. It must parse with CDate, and its year
        ' and month decide how far the projection runs.
        Dim FechaLimite$ = Vadatos(Vadatos.Length - 1)
        Dim MesFin% = 12
        Dim MesInicio% = 1
        Dim nfL As New NSFileControl4.NSFile("", "", False)
        Dim nfLe As New NSFileControl4.NSFile("", "", False)
        Dim nfLEFE As New NSFileControl4.NSFile("", "", False)
        Dim nfLExtra As New NSFileControl4.NSFile("", "", False)
        Dim nfLPlan As New NSFileControl4.NSFile("", "", False)
        Dim ResultadoT As New System.Text.StringBuilder

        Dim SaldoAcumulado As Double
        Dim Resultado As New System.Text.StringBuilder
        Dim Pasadas% = 1
        ' A two-digit year. anntr prefixes '20' so it can be compared with four-digit years; for
        ' example, '24' stands for 2024.
        Dim Ejercicio As String = GetTotal("año", DatosDir, Empresa)
        Dim anntr$ = "20" & Ejercicio
        Dim numm1%, numm2%
        Dim Fdesde0 As String = ""
        Dim Fdesde As String = ""
        Dim Fdesde1 As String = ""
        Dim Fhasta1 As String = ""
        Dim Fhasta As String = ""
        Dim gasto, ingreso As Double
        ' Indexed by portfolio number from 0 to 99. Each slot receives the account that the
        ' CARTERA configuration assigns to that number.
        Dim Dia_operacion() As String = New String(99) {}
        Dim Esteban() As String
        Dim Radek%
        ' Comma-separated account prefixes; blank items are skipped in the loop below.
        Dim NivelSupremo = Split(GetTotal("CtasBancos", DatosDir, Empresa), ",")
        Dim lacuenta As String = ""
        Dim MesAnalisis As String = ""

        Try

            nfL.OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
            nfL.MoveFirst()


            Dim Cabecera = Split(MainMenu.SharedSubs.LeerConceptoSimplificado("CARTERA", ConfigDir, ""), vbCrLf)

            ' Only the first 99 lines are read, so the split result must have at least that many
            ' elements. Column 0 is the portfolio number and column 2 the account.
            For Radek% = 0 To 98
                If Trim(Cabecera(Radek%)) <> "" Then
                    Esteban = Split(Cabecera(Radek%), vbTab)
                    Dia_operacion(Val(Esteban(0))) = Esteban(2)


                End If
            Next
            With nfL
                While Not .Eof

                    ' Before projecting, every LIQUI record gets field 16 rewritten with the
                    ' account of the portfolio number in its field 17. This way, changes to the
                    ' CARTERA configuration reach the entries on each run.
                    MesAnalisis = Dia_operacion(.KField(17, 0))

                    .Edit()
                    .KField(16, 0) = MesAnalisis.Trim
                    .Update()

                    .MoveNext(True)
                End While
            End With


            ' A second handle on the same LIQUI file, opened after the rewrite above and used for
            ' the per-account filters.
            nfLe.OpenFile(Liqui, System.Reflection.Assembly.GetExecutingAssembly)
            nfLe.MoveFirst()

            nfLEFE.OpenFile(Cartera, System.Reflection.Assembly.GetExecutingAssembly)
            nfLEFE.MoveFirst()

            nfLExtra.OpenFile(Extra1, System.Reflection.Assembly.GetExecutingAssembly)
            nfLExtra.MoveFirst()
            nfLPlan.OpenFile(Planc1, System.Reflection.Assembly.GetExecutingAssembly)
            nfLPlan.MoveFirst()
            ' The projection starts in the current month and ends in the limit date's month, which
            ' may fall in the next year.
            MesInicio = Month(Now.Date)
            MesFin = Month(CDate(FechaLimite$))
            For asat = 0 To NivelSupremo.Length - 1
                If Trim(NivelSupremo(asat)) <> "" Then
                    With nfLPlan
                        ' Level-0 plan accounts whose code starts with the prefix; each becomes
                        ' one section of the report.
                        .Filter("CUENTA =" & NivelSupremo(asat) & "*" & " and nivel =0", 0, 2000000000, "", "")
                        .MoveFirst()
                        While Not .Eof
                            lacuenta = .KField(1, 0)
                            ' ResultadoT collects handled accounts separated by '|' and is
                            ' searched as plain text. An account is skipped if its code appears
                            ' anywhere in that text, for instance after being reached through
                            ' another prefix.
                            If InStr(ResultadoT.ToString, lacuenta) = 0 Then
                                ResultadoT.Append(lacuenta)
                                ResultadoT.Append("|")


                                With nfLe
                                    .Filter("cta pago =" & Trim(lacuenta), 0, 2000000000, "", "")
                                    .MoveFirst()
                                    Dim CuantosC = .RecordCount

                                    ' An account with no entries jumps to Siguiente, which writes
                                    ' only its heading row with the current balance.
                                    If CuantosC = 0 Then

                                        GoTo Siguiente
                                    End If
                                    ' Sorting by operation day keeps each month's rows in day
                                    ' order, since every month below rescans the sorted set from
                                    ' the start.
                                    .Sort("Dia Operacion")

                                    .MoveFirst()


                                    ' The starting balance is the sum of the account's EXTRA
                                    ' amounts from 1 January of the exercise year to today.
                                    SaldoAcumulado = SaldoCtaT(nfLExtra, lacuenta)
                                    ' Heading row marked '*_': account, title, today's day and the
                                    ' starting balance, padded with empty columns to the ten
                                    ' columns of a detail row.
                                    Resultado.Append("*_")
                                    Resultado.Append(vbTab)
                                    Resultado.Append(Trim(lacuenta))
                                    Resultado.Append(vbTab)
                                    Resultado.Append("")
                                    Resultado.Append(vbTab)
                                    Resultado.Append("")
                                    Resultado.Append(vbTab)
                                    Resultado.Append(GetTitulo(lacuenta, DatosDir, Empresa))
                                    Resultado.Append(vbTab)
                                    Resultado.Append(Now.Day)
                                    Resultado.Append(vbTab)
                                    Resultado.Append("")
                                    Resultado.Append(vbTab)
                                    Resultado.Append("")
                                    Resultado.Append(vbTab)
                                    Resultado.Append(SaldoAcumulado)
                                    Resultado.Append(vbTab)
                                    Resultado.Append("")
                                    Resultado.Append(vbCrLf)
                                    ' Two passes are needed when the limit falls in a later
                                    ' calendar year than the exercise. With exercise '24', today
                                    ' in October and a limit of 15/02/2025, pass one covers months
                                    ' 10 to 12 of '24' and pass two covers months 1 to 2 of '25'.
                                    If Year(CDate(FechaLimite$)) > Val(anntr$) Then
                                        Pasadas% = 2
                                    Else
                                        Pasadas% = 1

                                    End If
                                    For numm = 1 To Pasadas%
                                        If numm <> 2 Then

                                            ' Today's date within the exercise year, written
                                            ' day/month/year with an unpadded day, such as
                                            ' '5/10/24'. It is built only in the first pass and
                                            ' remains the lower bound for both passes.
                                            Fdesde0 = Now.Day & "/" & Microsoft.VisualBasic.Right("00" & CStr(MesInicio), 2) & "/" & Ejercicio

                                        Else
                                            ' The second pass runs from January of the next year.
                                            Ejercicio = Format(Val(Ejercicio) + 1, "00")
                                        End If
                                        ' The first pass ends at December only when a second pass
                                        ' follows; otherwise it ends at the limit month. The
                                        ' second pass always starts in January.
                                        For numm1 = If(numm = 2, 1, MesInicio) To If(numm < Pasadas%, 12, MesFin)

                                            .MoveFirst()
                                            ' Fdesde changes only when Fdesde0 parses. It is
                                            ' compared with each entry's end date so that expired
                                            ' entries drop out.
                                            If IsDate(Fdesde0) Then
                                                Fdesde = Fdesde0
                                            End If


                                            Do Until .Eof = True
                                                ' Entries with a non-zero field 21 are never
                                                ' projected.
                                                If Val(.KField(21, 0)) = 0 Then

                                                    ' A missing start date defaults to 1 January of the
                                                    ' exercise year. A missing end date defaults to 31
                                                    ' December of the following year, so open-ended
                                                    ' entries stay active across both passes.
                                                    If Trim(.KField(13, 0)) <> "" Then
                                                        Fdesde1 = .KField(13, 0)
                                                    Else
                                                        Fdesde1 = "01/01/" & Ejercicio
                                                    End If
                                                    If Trim(.KField(14, 0)) <> "" Then
                                                        Fhasta1 = .KField(14, 0)
                                                    Else
                                                        Fhasta1 = "31/12/" & CStr(Val(Ejercicio) + 1)
                                                    End If
                                                    ' The due date in this month uses the day in field
                                                    ' 20, or day 1 when field 20 is blank or zero.
                                                    If Trim(.KField(20, 0)) = "" Or Val(.KField(20, 0)) = 0 Then
                                                        Fhasta = "01/" & Format(numm1, "00") & "/" & Ejercicio
                                                    Else
                                                        If IsDate(.KField(20, 0) & "/" & numm1 & "/" & Ejercicio) Then
                                                            Fhasta = .KField(20, 0) & "/" & Format(numm1, "00") & "/" & Ejercicio

                                                        Else
                                                            ' A day the month does not have is walked back until
                                                            ' the date parses. Day 31 in April gives '30/04/24',
                                                            ' and day 31 in February 2024 ends at '29/02/24'.
                                                            ' All these strings are day-first, and IsDate and
                                                            ' CDate parse them with the current culture.
                                                            Fhasta = (Val(.KField(20, 0)) - 1) & "/" & Format(numm1, "00") & "/" & Ejercicio
                                                            While Not IsDate(Fhasta)
                                                                Fhasta = (Val(Mid(Fhasta, 1, 2)) - 1) & "/" & Format(numm1, "00") & "/" & Ejercicio

                                                            End While
                                                        End If
                                                    End If


                                                    ' An occurrence is listed only when today is not
                                                    ' past the entry's end date, the due date is neither
                                                    ' before today nor after the limit, and IsOkApunte
                                                    ' finds the month on the entry's periodicity.
                                                    If CDate(Fdesde) <= CDate(Fhasta1) Then
                                                        If CDate(Fdesde0) <= CDate(Fhasta) Then
                                                            If CDate(Fhasta) <= CDate(FechaLimite$) Then
                                                                If IsOkApunte(Fdesde1, Fhasta, .KField(11, 0)) Then
                                                                    gasto = 0
                                                                    ingreso = 0
                                                                    ' A type 1 entry goes into the income column and
                                                                    ' lowers the running balance; any other type goes
                                                                    ' into the expense column and raises it.
                                                                    If Val(.KField(1, 0)) = 1 Then
                                                                        ingreso = .KField(6, 0)
                                                                    Else
                                                                        gasto = .KField(6, 0)
                                                                    End If
                                                                    SaldoAcumulado += gasto - ingreso
                                                                    ' Detail row: ControlId, month name, fields 4, 5 and
                                                                    ' 3, due day, expense, income, running balance and
                                                                    ' due date.
                                                                    Resultado.Append(.KField(19, 0))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(MES(numm1))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(.KField(4, 0))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(.KField(5, 0))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(.KField(3, 0))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(.KField(20, 0))
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(gasto.ToString)
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(ingreso.ToString)
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(SaldoAcumulado.ToString)
                                                                    Resultado.Append(vbTab)
                                                                    Resultado.Append(Fhasta)
                                                                    Resultado.Append(vbCrLf)



                                                                End If

                                                            End If

                                                        End If
                                                    End If


                                                End If

                                                .MoveNext(True)
                                            Loop


                                        Next
                                    Next
                                    ' Restores the exercise year after a second pass, so the next
                                    ' account starts from the same year.
                                    If Pasadas% = 2 Then Ejercicio = Format(Val(Ejercicio) - 1, "00")
                                    Dim NeedNewTese As Boolean = False
                                    Dim SaldoTese As Double = RoundD(SaldoCtaT(nfLExtra, lacuenta, Now.Date.AddDays(1).ToString, FechaLimite$), 2)
                                    NeedNewTese = False
                                    If SaldoTese <> 0 Then NeedNewTese = True

                                    Dim NuevoSaldoTese2 As String = ""
                                    ' Collects every portfolio number whose CARTERA account is
                                    ' this account, as a comma list such as '3,12,'. The trailing
                                    ' empty item is skipped below.
                                    For tt% = 1 To 99
                                        If Trim(Dia_operacion(tt%)) = Trim(lacuenta) Then
                                            NuevoSaldoTese2 = NuevoSaldoTese2 & tt% & ","
                                        End If
                                    Next
                                    Dim Carteras() As String = Split(NuevoSaldoTese2, ",")
                                    For tt% = 0 To Carteras.Length - 1
                                        If Trim(Carteras(tt%)) <> "" Then
                                            With nfLEFE
                                                ' Portfolio numbers are padded to two digits, so '3'
                                                ' becomes '03'. Only effects due from today to the
                                                ' limit are taken, with both dates written as
                                                ' dd/MM/yy.
                                                .Filter("CARTERA/BANCO =" & Microsoft.VisualBasic.Right("0" & Carteras(tt%), 2) & " and fecha vencimiento >= " & Now.ToString("dd/MM/yy") & " and fecha vencimiento <=" & CDate(FechaLimite$).ToString("dd/MM/yy"), 0, 2000000000, "", "")
                                                .MoveFirst()



                                                While Not .Eof
                                                    ' An effect whose field 2 starts with '43' goes into
                                                    ' the expense column and raises the running balance;
                                                    ' any other goes into income and lowers it. The
                                                    ' balance carries on from the LIQUI rows above.
                                                    If Mid(Trim(.KField(2, 0)), 1, 2) = "43" Then
                                                        gasto = .KField(6, 0)
                                                        ingreso = 0
                                                    Else
                                                        gasto = 0
                                                        ingreso = .KField(6, 0)
                                                    End If

                                                    SaldoAcumulado = SaldoAcumulado + gasto - ingreso
                                                    Resultado.Append("")
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(MES(Month(.KField(1, 0))))
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(.KField(2, 0))
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append("Movimientos de Cartera")
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append("Cartera: " & Trim(.KField(3, 0)))
                                                    Resultado.Append(vbTab)
                                                    ' The day of field 1's date, padded to two digits to
                                                    ' match the due-day column of the LIQUI rows.
                                                    Resultado.Append(Microsoft.VisualBasic.Right("0" & CDate(.KField(1, 0)).Day, 2))
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(gasto.ToString)
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(ingreso.ToString)
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(SaldoAcumulado)
                                                    Resultado.Append(vbTab)
                                                    Resultado.Append(.KField(1, 0))
                                                    Resultado.Append(vbCrLf)

                                                    .MoveNext(True)
                                                End While
                                            End With
                                        End If
                                    Next

                                    ' Blank line closing the account's section.
                                    Resultado.Append(vbCrLf)


                                End With
                                ' Jumps past the no-entries branch; sig then moves on to the next
                                ' plan account.
                                GoTo sig
Siguiente:
                                ' Reached only through the GoTo for an account without entries. It
                                ' writes the heading row and a closing blank line, with no detail
                                ' rows.
                                SaldoAcumulado = SaldoCtaT(nfLExtra, lacuenta)
                                Resultado.Append("*_")
                                Resultado.Append(vbTab)
                                Resultado.Append(Trim(lacuenta))
                                Resultado.Append(vbTab)
                                Resultado.Append("")
                                Resultado.Append(vbTab)
                                Resultado.Append("")
                                Resultado.Append(vbTab)
                                Resultado.Append(GetTitulo(lacuenta, DatosDir, Empresa))
                                Resultado.Append(vbTab)
                                Resultado.Append(Now.Day)
                                Resultado.Append(vbTab)
                                Resultado.Append("")
                                Resultado.Append(vbTab)
                                Resultado.Append("")
                                Resultado.Append(vbTab)
                                Resultado.Append(SaldoAcumulado)
                                Resultado.Append(vbTab)
                                Resultado.Append("")
                                Resultado.Append(vbCrLf)
                                Resultado.Append(vbCrLf)

                            End If
sig:

                            .MoveNext(True)
                        End While


                    End With


                End If
            Next


            Return Resultado.ToString

        Catch ex As Exception
            ' Any failure returns the exception text instead of the report. The Finally block
            ' closes all five handles.
            Return ex.Message
        Finally
            nfL.CloseDB()
            nfLe.CloseDB()
            nfLEFE.CloseDB()
            nfLExtra.CloseDB()
            nfLPlan.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Decides whether an entry's periodicity lands on the due month by stepping from its start
    ''' month. With a start of 15/01/24 and quarterly code 3, the steps run 24289, 24292, 24295, so
    ''' July (24295) gives True and June (24294) gives False. A start after the due month never
    ''' enters the loop and returns False.
    ''' </summary>
    Private Function IsOkApunte(ByVal FechaInicio As String, ByVal Fechaapunte As String, ByVal TipoApunte As String) As Boolean
        ' Months are counted with their year, so a start in an earlier year still steps on to the
        ' entry's month.
        Dim mesinicio = Year(CDate(FechaInicio)) * 12 + Month(CDate(FechaInicio))

        Dim MesFin = Year(CDate(Fechaapunte)) * 12 + Month(CDate(Fechaapunte))
        Dim velocidad As Integer
        Dim mues As Integer
        ' A code holding a NUL character is treated as '007'.
        If InStr(TipoApunte, Chr(0)) Then
            TipoApunte = "007"
        End If
        ' Month steps per code: 0, 1 and 7 step one month, so those entries fall due every month
        ' from their start. Code 2 steps two months, 3 steps three, 4 steps six and 5 steps
        ' twelve; code 6 never falls due.
        Select Case Val(TipoApunte)
            Case 0, 1, 7
                velocidad = 1
            Case 2
                velocidad = 2
            Case 3
                velocidad = 3
            Case 4
                velocidad = 6
            Case 5
                velocidad = 12
            Case 6
                Return False
        End Select

        For mues = mesinicio To mesfin Step velocidad
            If mues = mesfin Then

                Return True


            End If

        Next

    End Function

    ''' <summary>
    ''' Sums 'importe' over the account's entries in the given EXTRA handle between two dates. Blank
    ''' bounds default to 1 January of the exercise year and to today in dd/MM/yy.
    ''' </summary>
    Private Function SaldoCtaT(ByVal NsfD As NSFileControl4.NSFile, ByVal lacuenta As String, Optional ByVal Dfecha As String = "", Optional ByVal Hfecha As String = "") As Double
        If Trim(DFEcha) = "" Then
            Dfecha = "01/01/" & GetTotal("año", DatosDir, Empresa)
        End If
        If Trim(Hfecha) = "" Then
            Hfecha = Now.Date.ToString("dd/MM/yy")
        End If

        NsfD.Filter("cuenta =" & lacuenta & " and Fecha >=" & Dfecha & " and fecha <=" & Hfecha, 0, 2000000000, "", "")
        NsfD.MoveFirst()
        Return NSfD.sum("importe")
    End Function

End Class
