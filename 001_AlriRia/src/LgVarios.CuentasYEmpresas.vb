' Provides per-company account lookups and bulk maintenance routines over NSFileControl4 tables,
' plus a capacity report of the company files on disk. Every function that opens a table does so
' through MainMenu.SharedSubs.OpenTable or NSFile.OpenFile and closes it in a Finally block.
' DatosCliente sits on top of the account helpers: it finds the entry's matching account, then
' fills party data through GetDatosCuentaPlan, CompruebaEnDatosGLOBALES and GetTitulo.
' CambiarMayMin, AjustarTamanoCuentas and PasarAReferencia take their parameters from a Menu
' object, walk records and write each change back with Edit/Update. Most functions turn an
' exception into a returned string such as "", "ERROR" or the exception message instead of
' throwing.
Partial Module LgVarios
    
    ''' <summary>
    ''' Fills the ByRef outputs (invoice type, account title, tax id, country, identification type)
    ''' for one entry number. Extra01 must already be open, and Ctaiva must have at least five rows
    ''' and ten columns. On no matching account, and on any exception, it returns the same fixed
    ''' defaults: "F1", empty title and id, "ES" and "02".
    ''' </summary>
    Private Sub DatosCliente(ByVal Asiento As String, ByRef TipoFra As String, ByRef TITULOCUENTA As String, ByRef NifCl As String, ByRef CodigoPais As String, ByRef Tipoidentificacion As String, ByVal Datgl2 As NSFileControl4.NSFile, ByVal Extra01 As NSFileControl4.NSFile, ByVal Ctaiva(,) As String, ByVal DAtosdir As String, ByVal EmpresaCn As String, Globaldatadir As String)
        Dim Esfactura As Integer
        Dim Linea(10) As String
        Dim k As Integer
        Dim cuenta As String = ""
        Dim ctaaut As String = ""

        Try

            ' Restricts Extra01 to the rows of this entry, so the scan below only sees that
            ' entry's lines.
            Extra01.Filter("asiento =" & Asiento)
            Extra01.MoveFirst()
            While Not Extra01.EOF
                ' Field 2 is the account that is tested. It is trimmed here for the prefix test,
                ' but the untrimmed value is what gets stored in cuenta.
                ctaaut = Trim(Extra01.KField(2, 0))
                For k = 0 To 9
                    ' Rows 1 and 4 of Ctaiva hold prefixes, and blank cells are skipped. Example:
                    ' prefix "4770" matches account "47700012" because Mid(ctaaut,1,4) = "4770".
                    If Trim(Ctaiva(1, k)) <> "" Then
                        If Mid(ctaaut, 1, Len(Trim(Ctaiva(1, k)))) = Trim(Ctaiva(1, k)) Then
                            cuenta = Extra01.KField(2, 0)
                            ' The GoTo leaves both the For and the While at the first match, so
                            ' the first matching line of the entry decides the account.
                            GoTo buscafradat
                        End If
                    End If
                    If Trim(Ctaiva(4, k)) <> "" Then
                        If Mid(ctaaut, 1, Len(Trim(Ctaiva(4, k)))) = Trim(Ctaiva(4, k)) Then
                            cuenta = Extra01.KField(2, 0)
                            GoTo buscafradat
                        End If
                    End If

                Next k
                ' Cleared so a row that did not match leaves nothing behind. cuenta stays ""
                ' unless a match jumped out.
                ctaaut = ""
                Extra01.MoveNext()
            End While
buscafradat:
            'comprobamos si existe cliente dado de alta
            If Trim(cuenta) = "" Then
                TipoFra = "F1"
                TITULOCUENTA = ""
                NifCl = ""
                CodigoPais = "ES"
                Tipoidentificacion = "02"
                Exit Sub
            End If
            'comprobamos si es factura de cliente
            GetDatosCuentaPlan(Trim(cuenta), NifCl, TITULOCUENTA, DAtosdir, EmpresaCn, 0, 0, Esfactura)
            CodigoPais = "ES"
            Tipoidentificacion = ""
            If Trim(NifCl) <> "" Then
                ' Only a non-blank tax id is looked up in the global data. That lookup may
                ' overwrite CodigoPais, TITULOCUENTA and Tipoidentificacion.
                CompruebaEnDatosGLOBALES(NifCl, "", "", "", CodigoPais, Globaldatadir, Datgl2, TITULOCUENTA, "", "", 0, "", Tipoidentificacion, False)
            End If
            If Trim(TITULOCUENTA) = "" Then
                ' Falls back to the chart-of-accounts title when neither lookup produced one.
                TITULOCUENTA = GetTitulo(cuenta, DAtosdir, EmpresaCn)
            End If
            If Tipoidentificacion = "" Then Tipoidentificacion = "02"
            'end of comprobamos si es factura de cliente

            If Esfactura = 1 Then
                TipoFra = "F2"
            Else
                TipoFra = "F1"
            End If

        Catch ex As Exception
            TipoFra = "F1"
            TITULOCUENTA = ""
            NifCl = ""
            CodigoPais = "ES"
            Tipoidentificacion = "02"
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the trimmed field 2 of the first Planc record whose cuenta equals the given account.
    ''' Returns "" when no record matches or an error occurs.
    ''' </summary>
    Public Function GetTitulo(ByVal cuenta As String, ByVal Datosdir As String,
         ByVal Empresacn As String) As String

        Dim ArchPlan As New NSFileControl4.NSFile("")
        Dim resul As String
        Dim mipla As NSFileControl4.NSFile

        Try
            ' A company value with no backslash is a name joined to Datosdir. A value containing a
            ' backslash is passed to OpenTable as it stands.
            If InStr(Empresacn, "\") = 0 Then
                MainMenu.SharedSubs.OpenTable(ArchPlan, Datosdir & Empresacn, "Planc", Datosdir)
            Else
                MainMenu.SharedSubs.OpenTable(ArchPlan, Empresacn, "Planc", Datosdir)
            End If
            mipla = ArchPlan
            ' The account is concatenated into the filter expression unquoted, so it must already
            ' be in the form the filter expects.
            mipla.Filter("cuenta =" & cuenta)
            mipla.MoveFirst()
            If mipla.RecordCount > 0 Then
                resul = Trim(mipla.KField(2, 0))
            Else
                resul = ""
            End If
            Return resul
        Catch ex As Exception
            resul = ""
            Return resul
        Finally
            ArchPlan.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetTitulo but returns trimmed field 14. It always builds the path as Datosdir
    ''' &amp; Empresacn, even when Empresacn contains a backslash.
    ''' </summary>
    Public Function GetNif(ByVal cuenta As String, ByVal Datosdir As String,
     ByVal Empresacn As String) As String

        Dim ArchPlan As New NSFileControl4.NSFile("")
        Dim resul As String
        Dim mipla As NSFileControl4.NSFile


        Try
            MainMenu.SharedSubs.OpenTable(ArchPlan, Datosdir & Empresacn, "Planc", Datosdir)
            mipla = ArchPlan
            mipla.Filter("cuenta =" & cuenta)
            mipla.MoveFirst()
            If mipla.RecordCount > 0 Then
                resul = Trim(mipla.KField(14, 0))
            Else
                resul = ""
            End If
            Return resul
        Catch ex As Exception
            resul = ""
            Return resul
        Finally
            ArchPlan.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Looks in ret01 for the record matching both the accounting date and the entry number, and
    ''' returns its field 38 untrimmed. Returns "" when nothing matches or on error.
    ''' </summary>
    Public Function GetPeriodoRetenciones(ByVal Asiento As String, ByVal Fecha As String, ByVal Datosdir As String, ByVal empresacn As String) As String
        Dim tabla As New NSFileControl4.NSFile("")
        Dim resul As String

        Try
            MainMenu.SharedSubs.OpenTable(tabla, Datosdir & empresacn, "ret01", Datosdir)
            tabla.Filter("FECHA CONTABLE =" & Fecha & " and ASIENTO (DOC) CONTABLE =" & Asiento)
            tabla.MoveFirst()
            If tabla.RecordCount <> 0 Then
                resul = tabla.KField(38, 0)
            Else
                resul = ""
            End If
            Return resul
        Catch ex As Exception
            resul = ""
            Return resul
        Finally
            tabla.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Builds a tab-separated report with one line per *.nst file found in Direc, plus a totals
    ''' line. Each line holds the company code, the file name without extension, the Planc count,
    ''' the extra count and the total size in bytes. Any exception makes the whole result "ERROR".
    ''' </summary>
    Public Function InformeCapacidadEmpresas(ByVal Direc As String) As String
        Dim resultado As String
        Dim SumNtnt As Long
        Dim SumNtwf As Long
        Dim SumTamano As Long
        Dim Arch As String
        Dim Miempresa As String
        Dim Numtnt As Long
        Dim NumWf As Long
        Dim Globaldataitemp As Integer
        Dim tnt1 As String = "  "
        'Leemos la lista de ficheros de empresa con los datos de capacidad
        Dim coleccion As New Collection
        Dim FicheroNst As String
        Dim Contador As Long
        Dim tabla As New NSFileControl4.NSFile("")
        Try

            Miempresa = Space(2)
            ' Every .nst name is collected before processing because Dir is stateful. The Dir call
            ' inside the loop below starts a new search, which would break an enumeration still in
            ' progress.
            FicheroNst = FileSystem.Dir(Direc & "*.nst", FileAttribute.Normal)

            While Len(FicheroNst) > 0

                coleccion.Add(FicheroNst)
                FicheroNst = FileSystem.Dir()


            End While
            Dim sb As New System.Text.StringBuilder



            For Each Arch In coleccion
                Globaldataitemp = FileSystem.FreeFile()
                ' In binary mode FileGet fills a string to its current length, so presetting tnt1
                ' to two spaces reads exactly the first two bytes as the company code.
                FileSystem.FileOpen(Globaldataitemp, Direc & Arch, OpenMode.Binary, OpenAccess.Read,
                 OpenShare.Shared, -1)
                tnt1 = "  "
                FileSystem.FileGet(Globaldataitemp, tnt1, -1, False)
                FileSystem.FileClose(Globaldataitemp)
                Miempresa = tnt1
                'Atenzio que en los ficheros de empresa no coincide la longitud del Nombre Empresa
                Numtnt = 0
                NumWf = 0
                ' Record counts come from opening extra<code>.nsd and Planc<code>.nsd in turn on
                ' the same NSFile object, closing each before the next open.
                tabla.OpenFile(Direc & "extra" & Miempresa & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
                tabla.MoveFirst()
                Numtnt = tabla.RecordCount
                tabla.CloseDB()
                tabla.OpenFile(Direc & "Planc" & Miempresa & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
                tabla.MoveFirst()
                NumWf = tabla.RecordCount
                tabla.CloseDB()
                'Contador
                FicheroNst = FileSystem.Dir(Direc & "?????" & Miempresa & ".*", FileAttribute.Normal)

                Contador = FileSystem.FileLen(Direc & Arch)
                While Len(FicheroNst) <> 0
                    Contador = Contador + FileSystem.FileLen(Direc & FicheroNst)
                    FicheroNst = FileSystem.Dir()
                End While

                SumTamano = SumTamano + Contador
                SumNtnt = SumNtnt + Numtnt
                SumNtwf = SumNtwf + NumWf
                ' Left(Arch, Len(Arch) - 4) strips ".nst". Note that the Planc count (NumWf) is
                ' written before the extra count (Numtnt).
                sb.Append(Miempresa & vbTab & Left(Arch, Len(Arch) - 4) & vbTab & NumWf & vbTab & Numtnt & vbTab & Contador & vbCrLf)
            Next
            sb.Append("Totales" & vbTab & vbTab & SumNtwf & vbTab & SumNtnt & vbTab & SumTamano & vbCrLf)
            resultado = sb.ToString
            Return resultado
        Catch ex As Exception
            Return "ERROR"
        Finally
            tabla.CloseDB()
        End Try

    End Function
    Public Function ActualizarAPModelo(ByVal Direc As String) As String

        Return ""

    End Function

    ''' <summary>
    ''' HiddenData must be "table~fieldIndex". It is split before the Try, so a missing part or a
    ''' non-numeric index throws to the caller instead of returning "ERROR".
    ''' </summary>
    Public Function CambiarMayMin(ByVal m As Menu, ByVal Datosdir As String) As String
        Dim campo As Integer = 0
        Dim tabla As New NSFileControl4.NSFile("")
        Dim ptabla As String = ""
        Dim empresa As String = m.Empresa
        Dim parametros As String() = Split(m.HiddenData, "~")
        Dim dato As String = ""

        ptabla = parametros(0)
        campo = CInt(parametros(1))

        Try

            MainMenu.SharedSubs.OpenTable(tabla, Datosdir & empresa, ptabla, Datosdir)
            tabla.MoveFirst()

            While Not tabla.EOF
                ' Option 1 converts to upper case, 2 to lower case and 3 to proper case. Any other
                ' option only trims. Every record is rewritten either way.
                Select Case m.GetOption
                    Case 1
                        dato = StrConv(Trim(tabla.Fields(campo)), vbUpperCase)
                    Case 2
                        dato = StrConv(Trim(tabla.Fields(campo)), vbLowerCase)
                    Case 3
                        dato = StrConv(Trim(tabla.Fields(campo)), vbProperCase)
                    Case Else
                        dato = Trim(tabla.Fields(campo))
                End Select
                tabla.Edit()
                tabla.Fields(campo) = dato
                tabla.Update()
                tabla.MoveNext()
            End While
            Return "OK"
        Catch ex As Exception
            Return "ERROR"
        Finally
            tabla.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Lists each entry number from 1 up to the highest one found that has no rows in extra, one
    ''' "asiento =NNNNNN" line each. On error it returns the exception message instead.
    ''' </summary>
    Public Function ComprobarAsientosVacios(ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim extra As New NSFileControl4.NSFile("")

        Dim nummax As Integer

        Dim resultado As New System.Text.StringBuilder()
        Dim TamAsto As Integer = Val(Main1.GetTotal("asiento", Datosdir, EmpresaCn))


        Try
            MainMenu.SharedSubs.OpenTable(extra, Datosdir & EmpresaCn, "extra", Datosdir)
            ' After sorting by Asiento, the last record carries the highest entry number, and
            ' field 3 of that record is taken as that number.
            extra.Sort("Asiento")
            extra.MoveLast()

            nummax = CInt(extra.KField(3, 0))

            For i As Integer = 1 To nummax
                ' Numbers are zero-padded to six digits to match the stored form. Example: i = 42
                ' gives "000042". This costs one filter per number, so the time grows with the
                ' highest entry number.
                extra.Filter("asiento =" & Right("000000" & i, 6))

                extra.MoveFirst()
                If extra.RecordCount = 0 Then
                    resultado.Append("asiento =" & Right("000000" & i, 6))
                    resultado.Append(vbLf)
                End If
            Next
            Return resultado.ToString
        Catch ex As Exception
            Return ex.Message
        Finally
            extra.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Inserts or removes one character at position tama in every account held in tables of field
    ''' type 20, then renames the matching PDFs. Menu values 4 to 7 give the position, the account
    ''' range and the character to insert. Option 1 inserts and option 2 removes.
    ''' </summary>
    Public Function AjustarTamanoCuentas(ByVal m As Menu, ByVal Datosdir As String) As String
        Dim mes As String = ""
        Dim tama As Integer
        Dim i As Integer
        Dim tabla As New NSFileControl4.NSFile("")
        Dim j As Integer
        Dim Esfecha As Boolean
        Dim totjcol As Integer
        Dim jcol() As Integer
        Dim numregis As Long
        Dim Empresacn As String = ""
        Dim plan(10) As String
        Dim l As Integer
        Dim cta1 As String = ""
        Dim cta2 As String = ""
        Dim text As String = ""
        Dim ctapdf As String = ""
        Dim refger As String = ""
        Dim TampDf As Integer

        ' Only accounts whose trimmed length equals the last two characters of the "aux" total,
        ' read as a number, are changed. This keeps already-adjusted accounts from being changed a
        ' second time.
        TampDf = CInt(Microsoft.VisualBasic.Right(Main1.GetTotal("aux", Datosdir, m.Empresa), 2))

        Try

            plan(1) = "PLANC"

            plan(2) = "EXTRA"

            plan(3) = "DATOS"

            plan(4) = "IVA01"

            plan(5) = "EFECT"

            plan(6) = "PRESU"

            plan(7) = "INMO3"

            plan(8) = "COSTO"

            plan(9) = "PLANA"

            plan(10) = "ANALI"

            tama = CInt(m.GetValue(4))
            cta1 = m.GetValue(5)
            cta2 = m.GetValue(6)
            refger = m.GetValue(7)

            ' A position of 0 is refused before any table is opened, since Left(text, -1) would
            ' fail.
            If tama = 0 Then
                Return "No se puede modificar las cuentas"
            End If

            For l = 1 To 10


                MainMenu.SharedSubs.OpenTable(tabla, Datosdir & m.Empresa, plan(l), Datosdir)
                Esfecha = False
                totjcol = 0



                ' COSTO is opened and closed but never scanned. Every other table is scanned for
                ' fields whose FieldType is 20.
                If UCase(plan(l)) <> "COSTO" Then
                    totjcol = 0
                    ' jcol(0) is never used. Matching field numbers are stored from index 1, which
                    ' is why the inner loop runs from 1 to UBound.
                    ReDim jcol(totjcol)
                    For j = 1 To tabla.FieldCount


                        If tabla.FieldType(j) = 20 Then
                            Esfecha = True
                            totjcol = totjcol + 1
                            ReDim Preserve jcol(totjcol)
                            jcol(totjcol) = j
                        End If
                    Next j

                    If Esfecha = True Then
                        numregis = tabla.RecordCount

                        While Not tabla.EOF
                            For i = 1 To UBound(jcol)
                                text = tabla.Fields(jcol(i))
                                ' The range test compares strings, not numbers. Example: "5" falls
                                ' between "43" and "57" as text.
                                If text >= cta1 And text <= cta2 Then

                                    If Len(Trim(text)) = TampDf Then
                                        If m.GetOption() = 1 Then
                                            ' Example with tama = 3 and refger "0": option 1 turns
                                            ' "43000001" into "43" & "0" & "000001" = "430000001".
                                            ' Option 2 turns it into "43" & "00001" = "4300001".
                                            mes = Left(text, tama - 1) & refger & Mid(text, tama)
                                        ElseIf m.GetOption() = 2 Then
                                            mes = Left(text, tama - 1) & Mid(text, tama + 1)
                                        End If
                                        tabla.Edit()
                                        tabla.Fields(jcol(i)) = Trim(mes)
                                        tabla.Update()
                                    End If

                                End If

                            Next i

                            tabla.MoveNext()
                        End While
                    End If
                End If
                tabla.CloseDB()
            Next l

            Empresacn = m.Empresa


            If FileSystem.Dir(Datosdir & Empresacn & "\" & "*.pdf") <> "" Then

                ctapdf = FileSystem.Dir(Datosdir & Empresacn & "\" & "*.pdf")
                While ctapdf <> ""
                    ' PDF names hold a 12-character prefix followed by the account, which runs up
                    ' to the first dot. Example: a 12-character prefix followed by "43000001
                    ' .pdf" yields "43000001".
                    text = Trim(Mid(ctapdf, 13, InStr(1, ctapdf, ".") - 13))
                    If text >= cta1 And text <= cta2 Then
                        If m.GetOption() = 1 Then
                            mes = Left(text, tama - 1) & refger & Mid(text, tama)
                        Else
                            mes = Left(text, tama - 1) & Mid(text, tama + 1)
                        End If
                        ' The new account is padded to 10 characters so the rebuilt name keeps the
                        ' fixed-width layout.
                        If Len(mes) < 10 Then mes = mes & Space(10 - Len(mes))
                        text = Left(ctapdf, 12) & mes & ".pdf"
                        ' The rename is done as a copy followed by a delete. Copy throws if the
                        ' target name already exists, and the error then ends the whole run with
                        ' its message.
                        System.IO.File.Copy(Datosdir & Empresacn & "\" & ctapdf, Datosdir & Empresacn & "\" & text)
                        System.IO.File.Delete(Datosdir & Empresacn & "\" & ctapdf)
                    End If
                    ctapdf = FileSystem.Dir()
                End While
            End If
            Return "OK"

        Catch ex As Exception
            Return ex.Message
        Finally
            tabla.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites field 22 of every Extra record. HiddenData selects mode 0 or 1, and Menu value 1
    ''' equal to "1" turns on renumbering. In mode 0, Menu value 0 supplies the text that GetRef
    ''' searches for.
    ''' </summary>
    Public Function PasarAReferencia(ByVal m As Menu, ByVal Datosdir As String) As String
        Dim numrenum As Long
        Dim tabla As New NSFileControl4.NSFile("")
        Dim empresa As String = m.Empresa
        Dim opcion As Integer = CInt(m.HiddenData)
        Dim referencia As String = ""
        Dim facdes As String = ""
        Dim renumerar As Boolean = False
        Dim numref As Long
        Dim descoriginal As String = ""
        Try

            MainMenu.SharedSubs.OpenTable(tabla, Datosdir & empresa, "Extra", Datosdir)

            Select Case opcion
                Case 0
                    facdes = m.GetValue(0)
                    If m.GetValue(1) = "1" Then renumerar = True
                Case 1
                    facdes = ""
                    If m.GetValue(1) = "1" Then renumerar = True
            End Select

            numref = 1
            tabla.MoveFirst()
            While Not tabla.EOF

                referencia = tabla.KField(22, 0)
                numref = numref + 1
                Select Case opcion
                    Case 0


                        If renumerar Then
                            numrenum = numrenum + 1
                            ' Str puts a leading space before positive numbers. The Trim on write
                            ' removes it, so the field gets "1", "2" and so on.
                            referencia = Str(numrenum)
                        Else
                            descoriginal = tabla.KField(22, 0)
                            referencia = descoriginal
                            ' OrElse matters here. Asc throws on an empty string, so the blank
                            ' test must run first. A value starting with a control character is
                            ' treated the same as a blank one.
                            If Len(Trim(descoriginal)) = 0 OrElse Asc(descoriginal) < 32 Then
                                ' A blank reference is derived from field 4 by GetRef. If that
                                ' also yields nothing, the original value is written back.
                                referencia = GetRef(tabla.KField(4, 0), facdes)
                                If Trim(referencia) = "" Then referencia = descoriginal
                            End If
                        End If

                    Case 1

                        If renumerar Then
                            ' In mode 1, renumbering copies the trimmed field 3. Without
                            ' renumbering, field 3 is used only to fill blank references.
                            referencia = Trim(tabla.KField(3, 0))
                        Else
                            descoriginal = tabla.KField(22, 0)
                            referencia = descoriginal
                            If Len(Trim(descoriginal)) = 0 OrElse Asc(descoriginal) < 32 Then
                                referencia = tabla.KField(3, 0)
                            End If
                        End If
                End Select

                tabla.Edit()
                tabla.KField(22, 0) = Trim(referencia)
                tabla.Update()
                tabla.MoveNext()
            End While
            Return "OK"

        Catch ex As Exception
            Return "ERROR"
        Finally
            tabla.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the spaces and digits from a starting point in Desc onward, then trims the
    ''' result. Example: Desc "FRA 123/45" with FacDes "FRA" starts at 1 and returns "12345".
    ''' </summary>
    Public Function GetRef(ByVal Desc As String, ByVal FacDes As String) As String
        Dim resul As String = ""
        Dim i As Integer
        Dim posini As Integer

        Try
            resul = ""
            ' If FacDes is found, scanning starts at its position. An empty FacDes makes InStr
            ' return 1, so the whole description is scanned.
            posini = InStr(Desc, FacDes)
            If posini = 0 Then
                If Left(Desc, 3) = "J. " Or Left(Desc, 2) = "J " Then
                    ' For descriptions starting "J. " or "J ", scanning starts at the first space
                    ' found from position 5 onward. If there is no such space, it starts at 1.
                    posini = InStr(5, Desc, " ")
                    If posini = 0 Then posini = 1

                Else
                    posini = 1
                End If

            End If

            For i = posini To Len(Desc)
                Select Case Asc(Mid(Desc, i, 1))
                    Case 32, 48 To 57
                        resul = resul & Mid(Desc, i, 1)
                End Select
            Next i

            Return Trim(resul)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function RecalcularEuros(ByVal m As Menu, ByVal Datosdir As String) As String
        Return "OK"
    End Function

    Public Function ImprimirPlanContable(ByVal m As Menu, ByVal Datosdir As String) As String

        Return ""

    End Function

#Region "utilidades de usuario cliente"
    ''' <summary>
    ''' Gathers helpers whose tables are opened with EmpresaCn passed as given, not joined to
    ''' Datosdir.
    ''' </summary>
    Public Class UtilidadesLg
        ''' <summary>
        ''' Uses the part of Losdatos before the first "|" as the account filter on EXTRA. Returns
        ''' the first character of the trimmed field 27 of the first match, or "" when nothing
        ''' matches or on error.
        ''' </summary>
        Public Function TieneHash(ByVal Losdatos As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
            Dim ArchExtra As New NSFileControl4.NSFile("")
            Dim datos As String()
            datos = Split(Losdatos, "|")
            Dim resultado As String
            Dim info As String
            Dim extra As NSFileControl4.NSFile
            Try
                MainMenu.SharedSubs.OpenTable(ArchExtra, EmpresaCn, "EXTRA", Datosdir)
                extra = ArchExtra
                extra.Filter("cuenta =" & datos(0))
                extra.MoveFirst()
                If extra.RecordCount <> 0 Then
                    info = extra.KField(27, 0).Trim
                    resultado = Mid(info, 1, 1)
                Else
                    resultado = ""
                End If
                Return resultado
            Catch ex As Exception
                Return ""
            Finally
                ArchExtra.CloseDB()
            End Try

        End Function
        Public Function ModificarImagen(ByVal parametros As String, ByVal datosdir As String, ByVal configdir As String) As String
            Stop
            Return ""
        End Function

        ''' <summary>
        ''' Despite its name, encodes the UTF-16 bytes of the string as Base64.
        ''' StringFromHexadecimal reverses it only when both sides use the same Unicode encoding.
        ''' </summary>
        Public Function ConvertStringBytehexadecimal(ByVal InfoPDF As String) As String

            Dim bytearray As String = Convert.ToBase64String(Text.Encoding.Unicode.GetBytes(InfoPDF))

            Return bytearray

        End Function

        Public Function StringFromHexadecimal(ByVal HexString As String) As String

            Try
                Dim bytearray() As Byte
                ' Malformed Base64 does not throw to the caller. It comes back as "ERROR: "
                ' followed by the exception text, which callers must tell apart from decoded data.
                bytearray = Convert.FromBase64String(HexString)
                Return Text.Encoding.Unicode.GetString(bytearray)
            Catch ex As Exception
                Return "ERROR: " & ex.ToString
            End Try


        End Function

        Public Function DoContaSec(ByVal Nregistros As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
            Dim extra As New NSFileControl4.NSFile("")

            Dim vreg As String()
            vreg = Split(Nregistros, "#")


            Try
                MainMenu.SharedSubs.OpenTable(extra, EmpresaCn, "EXTRA", Datosdir)
                Return ""
            Catch ex As Exception
                Return "ERROR" & ex.Message
            Finally
                extra.CloseDB()
            End Try

        End Function
    End Class
#End Region

End Module
