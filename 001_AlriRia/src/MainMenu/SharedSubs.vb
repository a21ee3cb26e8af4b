' Shared helpers for the company-data web menus. They load embedded language and text resources,
' read and write fixed-offset settings in per-user GLOBAL files and per-company ".nst" files, and
' open company tables through NSFile. Every table opener first reads the two-character company
' number from the start of the ".nst" file and uses it to build the ".nsd" table name. Settings
' with no fixed offset are kept as KEY=VALUE lines after byte 1024 of the company file. The
' Leer*Enlace readers filter a table by the date and number taken from a "date|number" string, sum
' an amount column, build tab-separated rows with editor links and pass them to NSMenus.DoHTML.
Imports System.IO
Imports System.Text
Imports System.Web
Imports NSFileControl4
Imports AlriRia.MainMenu.Main1
Imports Microsoft.Win32

Namespace MainMenu
    Public Module SharedSubs
        ''' <summary>
        ''' A 1-based byte position and a length for one fixed-width setting. GetOffsets leaves both
        ''' at 0 for an unknown name, and callers treat that as "no such setting".
        ''' </summary>
        Public Class FileOffsets
            Public Offset As Integer
            Public Length As Integer
        End Class
        ''' <summary>
        ''' Returns the lines of the embedded language file named by the IDIOMA setting of user
        ''' "00". The resource lookup matches the end of the name and ignores case, so the setting
        ''' must hold the file name with its extension. Element 0 is overwritten with a fixed
        ''' literal, and a leading "&amp;" is removed from every line.
        ''' </summary>
        Public Function LoadK(ByVal ConfigDir As String) As String()

            ' GlobalConfig maps user "00" to "00000", so the name is read from GLOBAL00000.NSF in
            ' ConfigDir. NUL bytes are stripped and the value is trimmed, so an unwritten field
            ' comes back blank and takes the default.
            Dim Lenguaje = GlobalConfig("IDIOMA", ConfigDir, "00")

            If Trim(Lenguaje) = "" Then
                Lenguaje = "Español.nsi"
            End If

            ' Upper-casing does not change the match, because both resource searches below ignore
            ' case.
            Lenguaje = Lenguaje.ToUpper()

            Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
            Dim resources = asm.GetManifestResourceNames()

            Dim selectedResource = ""
            For Each r In resources
                If r.EndsWith(Lenguaje, StringComparison.OrdinalIgnoreCase) Then
                    selectedResource = r
                    Exit For
                End If
            Next

            ' Fallback: si no se encontró el idioma pedido, intentar cargar el primer recurso que contenga "ESPA" y .NSI
            If selectedResource = "" Then
                ' This second pass runs only when the configured file is not embedded. It takes
                ' the first ".NSI" resource whose name contains "ESPA", in the order the assembly
                ' lists its resources.
                For Each r In resources
                    If r.EndsWith(".NSI", StringComparison.OrdinalIgnoreCase) AndAlso r.IndexOf("ESPA", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        selectedResource = r
                        Exit For
                    End If
                Next
            End If

            ' Reached only when neither pass found a resource, so a missing language file fails
            ' loudly and never yields an empty list.
            If selectedResource = "" Then
                Throw New InvalidOperationException("No se encontró ningún recurso de idioma español .nsi.")
            End If

            Using s = asm.GetManifestResourceStream(selectedResource)
                If s Is Nothing Then
                    Throw New InvalidOperationException("No se pudo abrir el recurso de idioma " & selectedResource & ".")
                End If
                ' The language files are decoded as code page 1252. Decoding them as UTF-8 would
                ' garble their accented characters.
                Using rdr As StreamReader = New StreamReader(s, System.Text.Encoding.GetEncoding(1252))
                    Lenguaje = rdr.ReadToEnd()
                End Using
            End Using

            ' Text before the first "@" is dropped. If the text has no "@", IndexOf returns -1 and
            ' Substring throws.
            Lenguaje = Lenguaje.Substring(Lenguaje.IndexOf("@"))
            ' Carriage returns are removed first, so splitting on LF alone works the same for CRLF
            ' and LF files.
            Lenguaje = Lenguaje.Replace(Chr(13), "")
            Dim aLgWeb = Lenguaje.Split(Chr(10))
            aLgWeb(0) = "SelvoRio"
            For I = 0 To aLgWeb.Length - 1
                If aLgWeb(I).StartsWith("&") Then
                    aLgWeb(I) = aLgWeb(I).Substring(1)
                End If
            Next
            Return aLgWeb
        End Function

        ''' <summary>
        ''' Finds the resource through GetResourceName's case-insensitive substring match and reads
        ''' it as code page 1252 text, or as UTF-8 when EsUTF8 is set. Any failure returns "ERROR
        ''' &lt;name&gt; NOT AVAILABLE" instead of throwing. This includes a name that matches
        ''' nothing, because GetManifestResourceStream then yields Nothing and the StreamReader
        ''' constructor throws. Callers must therefore check the returned text.
        ''' </summary>
        Public Function LoadResource(ByVal ResourceName As String, Optional ByVal EsUTF8 As Boolean = False) As String
            Try
                Dim ASM As System.Reflection.Assembly
                ASM = System.Reflection.Assembly.GetExecutingAssembly
                Dim Encoding = System.Text.Encoding.GetEncoding(1252)
                If EsUTF8 Then
                    Encoding = System.Text.Encoding.UTF8
                End If
                ResourceName = GetResourceName(ASM, ResourceName)
                Dim SR = New System.IO.StreamReader(ASM.GetManifestResourceStream(ResourceName), Encoding)
                Return SR.ReadToEnd()

            Catch EX As Exception
                Return "ERROR " & ResourceName & " NOT AVAILABLE"
            End Try
        End Function

        ''' <summary>
        ''' Reads at most 10,000,000 bytes of the matching resource, so a longer resource comes back
        ''' truncated. Any failure, including an unmatched name, returns an empty array.
        ''' </summary>
        Public Function LoadBinaryResource(ByVal ResourceName As String) As Byte()
            Try
                Dim asm = System.Reflection.Assembly.GetExecutingAssembly
                ResourceName = GetResourceName(asm, ResourceName)
                Dim BR = New System.IO.BinaryReader(asm.GetManifestResourceStream(ResourceName))

                Return BR.ReadBytes(10000000)
            Catch ex As Exception
                Dim b() As Byte = {}
                Return b
            End Try
        End Function
        ''' <summary>
        ''' Returns the first manifest name that contains the upper-cased ResourceName anywhere. The
        ''' search follows the order of GetManifestResourceNames, so a short name can match a
        ''' longer, unintended resource. When nothing matches, the upper-cased input comes back
        ''' unchanged, and the stream lookup then finds nothing.
        ''' </summary>
        Public Function GetResourceName(ByVal Assembly As System.Reflection.Assembly, ByVal ResourceName As String) As String
            ResourceName = ResourceName.ToUpper

            For Each F As String In Assembly.GetManifestResourceNames
                If F.ToUpper.Contains(ResourceName) Then
                    ResourceName = F
                    Exit For
                End If
            Next
            Return ResourceName
        End Function

        ''' <summary>
        ''' Fecha is read as dd/mm/yy: characters 4 and 5 give the month and the last two characters
        ''' the year. The result is True when those last two characters equal, as text, the year
        ''' string that RightYear returns for that month. Any exception, such as a short Fecha or a
        ''' non-numeric month, gives False.
        ''' </summary>
        Public Function IsRightYear(ByVal Datosdir As String, ByVal Empresa As String, ByVal Fecha As String) As Boolean
            Try
                If Right(Fecha, 2) = RightYear(Datosdir, Empresa, Fecha.Substring(3, 2)) Then
                    Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Month "0" returns the stored Año unchanged. A month below the Apertura value belongs to
        ''' the following calendar year: with Apertura 7 and Año 2024, month 03 gives 2025 and month
        ''' 09 gives 2024. The Integer sum is converted back to String on return.
        ''' </summary>
        Public Function RightYear(ByVal Datosdir As String, ByVal Empresa As String, Optional ByVal Month As String = "0") As String
            Dim cMes = CInt(Month)
            Dim CAsto As Integer = CInt(GetTotal("Apertura", Datosdir, Empresa))
            Dim cAno As String = GetTotal("Año", Datosdir, Empresa)
            If cMes = 0 Then
                Return cAno
            ElseIf cMes < CAsto Then
                Return CInt(cAno) + 1
            End If
            Return cAno

        End Function
        ''' <summary>
        ''' Another name for GetFInicio, with the same arguments and result.
        ''' </summary>
        Function FechaInicio(ByVal Datosdir As String, ByVal Empresa As String) As String
            Return GetFInicio(Datosdir, Empresa)
        End Function

        ''' <summary>
        ''' Builds "01/MM/YYYY" from the Apertura and Año totals. The test is a string comparison,
        ''' so any value that sorts at or above "01", such as "07", is used as the month as it
        ''' stands. An empty value or "00" falls back to January.
        ''' </summary>
        Public Function GetFInicio(ByVal DatosDir As String, ByVal Empresa As String) As String

            Dim MesI As String = GetTotal("Apertura", DatosDir, Empresa)

            If MesI >= "01" Then
                GetFInicio = "01/" & MesI & "/" & GetTotal("Año", DatosDir, Empresa)
            Else
                GetFInicio = "01/01/" & GetTotal("Año", DatosDir, Empresa)
            End If

        End Function

        ''' <summary>
        ''' Returns the next order number for TIPO in IVA01. It seeks on index 3 to TIPO followed by
        ''' ten nines, which positions on the highest existing order for that type, and adds one to
        ''' field 12. When no record is found, or the record found belongs to another type,
        ''' numbering starts at "0000000001".
        ''' </summary>
        Public Function GetOrden(ByVal Empresa As String, ByVal TIPO As String, ByVal Datosdir As String) As String

            GetOrden = ""
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            OpenTable(NSF, Empresa, "IVA01", Datosdir)
            NSF.Index = 3
            ' A BookMark above 0 is taken to mean a record was found. Field 10 is then checked
            ' because the record found may belong to a lower type.
            NSF.SeekKey(TIPO & "9999999999", NSFileControl4.NSFile.SeekEnum.adSeekBeforeEQ)
            If NSF.BookMark > 0 Then
                If NSF.KField(10, 0) = TIPO Then
                    ' Format pads the number to ten digits, so 41 becomes "0000000042" after the
                    ' increment.
                    GetOrden = Format(CInt(NSF.KField(12, 0)) + 1, "0000000000")
                End If
            End If
            If GetOrden = "" Then GetOrden = "0000000001"

            NSF.CloseDB()
        End Function
        ''' <summary>
        ''' Sorts RET01 by "NUMERO DE ORDEN", takes field 12 of the last record plus one, and
        ''' left-pads the result with zeros to ten characters. Any exception returns "0000000000",
        ''' and the Finally block closes the table on both paths.
        ''' </summary>
        Public Function GetordenRet(ByVal Empresa As String, ByVal Datosdir As String) As String
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Try
                OpenTable(NSF, Empresa, "RET01", Datosdir)
                NSF.Sort("NUMERO DE ORDEN")
                NSF.MoveLast()

                ' Val reads only the leading digits of the field and gives 0 when there are none,
                ' so a blank field yields "1".
                Dim cOrden = Format(Val(NSF.KField(12, 0)) + 1, "")
                ' With nine zeros prefixed, Right keeps the last ten characters: "42" becomes
                ' "0000000042".
                cOrden = Right("000000000" & cOrden, 10)
                GetordenRet = cOrden

                NSF.CloseDB()
                Return GetordenRet
            Catch ex As Exception
                GetordenRet = "0000000000"
            Finally
                NSF.CloseDB()
            End Try
        End Function
        ''' <summary>
        ''' Adds one to a counter stored at a fixed position of the company file and returns the
        ''' result as text. GetTvalues supplies the offset, length and type. Type 3 (Double) and the
        ''' text types in the Else branch are incremented and written back, while types 2, 4 and 9
        ''' are only read and returned unchanged. Empresa must be the full path of an existing file.
        ''' </summary>
        Public Function SumarTotal(ByVal Clave As String, ByVal Empresa As String) As String
            If Empresa = "" Then Err.Raise(50500, , "El nombre de la empresa no está asignada")
            If Not File.Exists(Empresa) Then Err.Raise(50500, , "La empresa no existe")

            Dim Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim R As String

            ' Of is a bracketed identifier because Of is a reserved word in VB.
            Dim [Of] = GetTvalues(Clave)

            Dim FX = New FileStream(Empresa, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim BR = New BinaryReader(FX)
            Dim BW = New BinaryWriter(FX)
            Try
            ' Offsets are 1-based, so skipping Offset-1 bytes leaves the reader at the first byte
            ' of the field.
            BR.ReadBytes([Of].Offset - 1)

            Select Case [Of].Type
                Case 2 : R = CStr(BR.ReadSingle())
                Case 3
                    Dim D = BR.ReadDouble() + 1
                    ' The reader and the writer share FX, and the read moved past the field.
                    ' Seeking back to the field start makes the write replace the old value in
                    ' place.
                    BW.Seek([Of].Offset - 1, SeekOrigin.Begin)
                    BW.Write(CDbl(D))
                    R = CStr(D)
                ' A 2-byte field is read as Int16, any other length as Int32.
                Case 4 : If [Of].Length = 2 Then R = CStr(BR.ReadInt16()) Else R = CStr(BR.ReadInt32())
                Case 9 : R = CStr(BR.ReadByte())
                Case Else
                    'Tipos de datos enteros y con decimales
                    Dim V = Val(Encoding.GetString(BR.ReadBytes([Of].Length))) + 1
                    ' The format mask has Length zeros, so a 6-byte field "000041" is rewritten as
                    ' "000042". A value that needs more digits than the field gives a longer
                    ' string, and the write then runs into the following bytes.
                    R = Format(V, New String("0"c, [Of].Length))
                    Dim B() As Byte = Encoding.GetBytes(R)
                    BW.Seek([Of].Offset - 1, SeekOrigin.Begin)
                    BW.Write(B)
            End Select
            Finally
                ' Closing in Finally releases the file even when a read past the end throws; the
                ' exception still reaches the caller.
                FX.Close()
            End Try
            Return R
        End Function
        ''' <summary>
        ''' Active may be a company name or a path. A name is prefixed with DatosDir, and ".nst" is
        ''' added when absent; DatosDir must end in a separator.
        ''' </summary>
        Public Sub OpenTable(ByVal NSF As NSFileControl4.NSFile, ByVal Active As String, ByVal Table As String, ByVal DatosDir As String)

            ' FileGet fills a fixed-length string with as many bytes as it holds, so these Space
            ' buffers fix the read sizes: two bytes for the company number and four for the
            ' status.
            Dim NumEmpresa As String = Space(2)
            Dim DirDatos As String
            Dim ExtraestatusEmpresa As String = Space(4)

            ' FreeFile gives an unused VB file number for the short open and close below.
            Dim FX = FreeFile()
            ' A blank name or a bare ".nst" names no company, so it is rejected before any path is
            ' built.
            If Active = "" Or Trim(UCase(Active)) = ".NST" Then
                Err.Raise(50500, , "Empresa no existe ")
            End If
            DirDatos = DatosDir

            'Controlamos que la empresa sea el nombre y no el patch
            If InStr(Active, "\") = 0 Then Active = DirDatos & Active
            ' The extension test searches the whole upper-cased path, so any path that already
            ' contains ".NST" is left unchanged.
            If InStr(UCase(Active), ".NST") = 0 Then Active = Active & ".nst"
            If Not File.Exists(Active) Then
                Err.Raise(50500, , "Empresa no existe ")
            End If


            FileSystem.FileOpen(FX, Active, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
            FileGet(FX, NumEmpresa, 1)
            ' Reads four bytes from position 31 of the company file into the status buffer.
            FileGet(FX, ExtraestatusEmpresa, 31)
            FileClose(FX)
            ' A blank company number cannot form a table file name, so the open is refused with
            ' its own error number.
            If NumEmpresa.Trim = "" Then
                Err.Raise(50501, , "La empresa " & Active & " no tiene numero de empresa")
            End If
            ' The table file is DatosDir + table + company number + ".nsd": table "IVA01" with
            ' company "03" gives "IVA0103.nsd". DatosDir is used even when Active was passed as a
            ' full path.
            NSF.OpenFile(DirDatos & Table.Trim() & NumEmpresa & ".nsd", System.Reflection.Assembly.GetExecutingAssembly)
            ' Callers receive the table already positioned on its first record.
            NSF.MoveFirst()
        End Sub
        ''' <summary>
        ''' Writes Valor to the company-file setting Clave and returns "" on success. A setting with
        ''' a fixed offset is written in place in the binary form of its type. A setting with offset
        ''' 0 goes to the KEY=VALUE area through PUT_TOTAL. A blank or missing EmpName raises an
        ''' error before the Try block; any later failure returns the exception text instead.
        ''' </summary>
        Public Function PutTotal1(ByVal Clave As String, ByVal Valor As String, ByVal EmpName As String) As String

            If EmpName = "" Then Err.Raise(50500, , "El nombre de la empresa no está asignada")
            If Not File.Exists(EmpName) Then Err.Raise(50500, , "La empresa no existe")

            Try

                Dim Encoding = System.Text.Encoding.GetEncoding(1252)
                Dim [Of] = GetTvalues(Clave)

                'Si el campo no es fijo hay que salvarlo en un a relación clave valor
                If [Of].Offset = 0 Then
                    PUT_TOTAL(Clave, Valor, EmpName)
                Else
                    Dim FX = New FileStream(EmpName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim BW = New BinaryWriter(FX)
                    Try
                    ' Seek is 0-based while the stored offsets are 1-based, hence the minus one.
                    BW.Seek([Of].Offset - 1, SeekOrigin.Begin)

                    Dim B() As Byte
                    Select Case [Of].Type
                        Case 5
                            'TIPO FECHA
                            B = Encoding.GetBytes(CFECHA(Valor))
                            BW.Write(B)
                        Case 21 ' Password
                            B = Encoding.GetBytes(PutPass(Valor))
                            BW.Write(B)
                        Case 0 'TIPO LITERAL
                            ' The value is padded with spaces or cut to exactly Length characters.
                            ' Code page 1252 is one byte per character, so "AB" in a 5-byte field
                            ' is written as "AB   " and the next field is untouched.
                            B = Encoding.GetBytes(Left(Valor.PadRight([Of].Length), [Of].Length))
                            BW.Write(B)
                        Case 8 'TIPO long
                            Dim N1 As String = New String("0"c, [Of].Length)
                            ' Type 8 stores digits as text with zero padding, so 42 in a 6-byte
                            ' field is written as "000042". A non-numeric Valor makes CInt throw,
                            ' and the Catch returns the message.
                            Valor = Format(CInt(Valor), N1)
                            B = Encoding.GetBytes(Valor)
                            BW.Write(B)
                        Case 9 'numero de 1 bytes
                            ' CByte throws for values outside 0 to 255, and that failure reaches
                            ' the Catch.
                            BW.Write(CByte(Valor))
                        Case 2 'Single
                            BW.Write(CSng(Valor))
                        Case 3  'double
                            BW.Write(CDbl(Valor))
                        Case 4 'Tipo Entero)
                            ' A 2-byte field takes a Short; the 4-byte counters keep the whole Integer.
                            If [Of].Length = 2 Then BW.Write(CShort(Valor)) Else BW.Write(CInt(Valor))
                        Case 1 'Numeros
                            ' Type 1 always writes a 2-byte Short, whatever Length says.
                            BW.Write(CShort(Valor))

                        ' Types 6 and 7 write nothing.
                        Case 6
                        Case 7
                    End Select
                    Finally
                        ' The inner Finally closes the stream even when a conversion above throws,
                        ' before the outer Catch turns the exception into the return text.
                        FX.Close()
                    End Try
                End If
            Catch ex As Exception

                Return ex.ToString()
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Keeps the KEY=VALUE list stored after the first 1024 bytes of the company file, which
        ''' ends with a Chr(26) marker. It reads every line, replaces the first line for Clave1 and
        ''' drops any later ones, appends the key if it was absent, then writes the whole list back
        ''' from byte 1025 followed by Chr(26). A non-empty Empresa overrides EmpName as the file to
        ''' use.
        ''' </summary>
        Public Sub PUT_TOTAL(ByVal Clave1 As String, ByVal Variable As String, ByVal EmpName As String, Optional ByRef Empresa As String = "")
            Dim TemXX As String, TemStr As String, MiFX As Integer, F3 As String
            If Empresa <> "" Then
                MiFX = FreeFile()
                FileOpen(MiFX, Empresa, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
            Else
                MiFX = FreeFile()
                FileOpen(MiFX, EmpName, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
            End If

            ' CRLF pairs in the value become "#" so a multi-line value stays on one stored line. A
            ' lone CR or LF is not replaced.
            Variable = Replace(Variable, vbCrLf, "#", 1)
            ' The lock spans the whole read-modify-write, so two writers cannot merge their lists
            ' from the same stale copy.
            Lock(MiFX)
            ' A file shorter than 1025 bytes is padded with spaces to exactly 1025, so the list
            ' area always has a start to seek to.
            If LOF(MiFX) < 1025 Then
                F3 = Space(1025 - LOF(MiFX))
                FilePut(MiFX, F3, LOF(MiFX) + 1)
            End If
            ' Position 1025 is the first byte after the 1024-byte fixed area.
            Seek(MiFX, 1025)

            Dim Cuantos As Integer = 0
            Dim i As Integer
            Dim Temx1(0) As String
            Dim Vx3 As Boolean = False
            While Not EOF(MiFX)
                TemStr = LineInput(MiFX)
                If Len(TemStr) = 0 Then Continue While

                ' The Chr(26) end marker ends the read, so text left after it is not copied
                ' back. Lines starting with another control character are skipped.
                If Asc(TemStr) = 26 Then Exit While
                If Asc(TemStr) < 32 Then
                    Continue While
                End If

                ' The array grows only for a line that may be kept. The slot Temx1(0) exists from
                ' the start, so an empty list still has room for the new key.
                ReDim Preserve Temx1(Cuantos)

                ' Matching is case-insensitive on the key and its "=". The first line of Clave1 is
                ' replaced and every later one is dropped; "IVATIPO=..." is not a line of "IVA".
                If Left(UCase(TemStr), Len(Clave1) + 1) = UCase(Clave1) & "=" Then
                    If Vx3 = False Then
                        Temx1(Cuantos) = Clave1 & "=" & Variable
                        Cuantos = Cuantos + 1
                        Vx3 = True
                    End If
                Else
                    Temx1(Cuantos) = TemStr
                    Cuantos = Cuantos + 1
                End If

            End While

            ' The key was not found, so it is appended as the last line.
            If Vx3 = False Then
                ReDim Preserve Temx1(Cuantos)
                Temx1(Cuantos) = Clave1 & "=" & Variable
            End If

            ' Writing starts again at 1025. A new list shorter than the old one leaves stale bytes
            ' after the new Chr(26), and the read loop never reaches them.
            Seek(MiFX, 1025)

            For i = 0 To UBound(Temx1)
                TemXX = Temx1(i) & Chr(13) & Chr(10)
                FilePut(MiFX, TemXX)
            Next i
            FilePut(MiFX, ChrW(26))
            Unlock(MiFX)
            FileClose(MiFX)
        End Sub
        ''' <summary>
        ''' Fixed-offset settings in ConfigDir &amp; "GLOBAL" &amp; user &amp; ".NSF", where a user
        ''' of "" or "00" becomes "00000". ConfigDir must end with a separator. Get returns the
        ''' field trimmed and without NULs, or "&lt;Setting&gt; no existe" for an unknown name. Set
        ''' pads the value to the field length and does nothing for an unknown name. A value longer
        ''' than the field is written whole and runs into the next field.
        ''' </summary>
        Public Property GlobalConfig(ByVal Setting As String, ByVal ConfigDir As String, Optional ByVal User As String = "") As String
            Get
                If User = "00" Or User = "" Then
                    User = "00000"
                End If

                Dim GlobalConfigUser = ConfigDir & "GLOBAL" & User & ".NSF" 'Fichero antes por usuario
                Dim GlobalConfigGeneral = ConfigDir & "GLOBAL.NSF" ' Fichero general
                Dim F = GetOffsets(Setting)
                If F.Length = 0 Or F.Offset = 0 Then
                    GlobalConfig = Setting & " no existe"
                Else
                    Dim V = Space(F.Length)
                    Dim FX = FreeFile()
                    FileSystem.FileOpen(FX, GlobalConfigUser, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                    ' FileGet reads exactly Length bytes at the 1-based Offset, because V was
                    ' created with that many spaces.
                    FileGet(FX, V, F.Offset)
                    FileSystem.FileClose(FX)
                    ' Bytes that were never written read back as NUL, so removing them makes an
                    ' unwritten field come back as "".
                    V = V.Replace(Chr(0), "")
                    Return V.Trim
                End If

            End Get
            Set(ByVal value As String)
                If User = "00" Or User = "" Then
                    User = "00000"
                End If

                Dim F = GetOffsets(Setting)
                If F.Length = 0 Or F.Offset = 0 Then Exit Property


                Dim GlobalConfigUser = ConfigDir & "GLOBAL" & User & ".NSF" 'Fichero antes por usuario
                Dim GlobalConfigGeneral = ConfigDir & "GLOBAL.NSF" ' Fichero general


                ' Padding blanks the rest of the field, so a shorter new value fully replaces a
                ' longer old one.
                Dim V = value.PadRight(F.Length)
                Dim FX = FreeFile()
                FileSystem.FileOpen(FX, GlobalConfigUser, OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
                FileSystem.FilePut(FX, V, F.Offset)
                FileSystem.FileClose(FX)

            End Set
        End Property
        ''' <summary>
        ''' Maps a setting name, compared in upper case, to its 1-based offset and length in the
        ''' GLOBAL file. The directory settings use 50-byte slots computed from their last five
        ''' characters: DATOSDIR00003 gives 1000+150=1150, BASEDIR00002 gives 6100 and DATOSDIR00100
        ''' gives 16000. The 00100-and-up ranges for DATOSDIR and BASEDIR do not overlap, and
        ''' ORDENARFECHAASIENTO lies above the last BASEDIR slot, which ends at 55000000. An unknown
        ''' name leaves both values at 0.
        ''' </summary>
        Public Function GetOffsets(ByVal Setting As String) As FileOffsets
            GetOffsets = New FileOffsets
            Select Case UCase(Setting)
                Case "SALIDA" : GetOffsets.Offset = 1 : GetOffsets.Length = 1
                Case "LINEAS" : GetOffsets.Offset = 2 : GetOffsets.Length = 7
                Case "RESTAURACOPIA" : GetOffsets.Offset = 9 : GetOffsets.Length = 1
                Case "BACKGROUNDPANTALLA" : GetOffsets.Offset = 10 : GetOffsets.Length = 50
                Case "COLORPANTALLA" : GetOffsets.Offset = 60 : GetOffsets.Length = 50
                Case "COLORMENU" : GetOffsets.Offset = 110 : GetOffsets.Length = 50
                Case "BORDEMENU" : GetOffsets.Offset = 160 : GetOffsets.Length = 2
                Case "BACKGROUNDMENU" : GetOffsets.Offset = 162 : GetOffsets.Length = 50
                Case "COLORGRID" : GetOffsets.Offset = 212 : GetOffsets.Length = 50
                Case "BACKGROUNDGRID" : GetOffsets.Offset = 262 : GetOffsets.Length = 50
                Case "PDFPAGINA" : GetOffsets.Offset = 312 : GetOffsets.Length = 1
                Case "COLORMENUPRINCIPAL" : GetOffsets.Offset = 313 : GetOffsets.Length = 50
                Case "MENUCONFIG" : GetOffsets.Offset = 363 : GetOffsets.Length = 200
                Case "FUENTEMENUPRINCIPAL" : GetOffsets.Offset = 563 : GetOffsets.Length = 50
                Case "FONTSIZEEMENUPRINCIPAL" : GetOffsets.Offset = 613 : GetOffsets.Length = 12
                Case "CENTRARBACKGROUNDPANTALLA" : GetOffsets.Offset = 625 : GetOffsets.Length = 1
                Case UCase("TipoElementoPorEmpresa") : GetOffsets.Offset = 626 : GetOffsets.Length = 1
                Case UCase("ConfiguracionAmortizacion") : GetOffsets.Offset = 627 : GetOffsets.Length = 1
                Case "SOBREESCRIBIRVBA" : GetOffsets.Offset = 628 : GetOffsets.Length = 1
                Case "IDIOMA" : GetOffsets.Offset = 629 : GetOffsets.Length = 50
                Case "ENLACE" : GetOffsets.Offset = 679 : GetOffsets.Length = 1
                ' These ranges are string comparisons on the upper-cased name. Val then reads the
                ' last five characters as a number to pick the slot.
                Case "DATOSDIR00000" To "DATOSDIR00099" : GetOffsets.Offset = 1000 + 50 * CInt(Val(Right(Setting, 5))) : GetOffsets.Length = 50
                Case "BASEDIR00000" To "BASEDIR00099" : GetOffsets.Offset = 6000 + 50 * CInt(Val(Right(Setting, 5))) : GetOffsets.Length = 50
                Case "DATOSDIR00100" To "DATOSDIR99999" : GetOffsets.Offset = 11000 + 50 * CInt(Val(Right(Setting, 5))) : GetOffsets.Length = 50
                Case "BASEDIR00100" To "BASEDIR99999" : GetOffsets.Offset = 50000000 + 50 * CInt(Val(Right(Setting, 5))) : GetOffsets.Length = 50
                Case "ORDENARFECHAASIENTO" : GetOffsets.Offset = 100000001 : GetOffsets.Length = 1
            End Select
        End Function
        ''' <summary>
        ''' Creates ConfigDir if it is missing. When ConfigFile does not exist, it seeds it from
        ''' ConfigFile2 or, failing that, from OldConfigFile. An existing ConfigFile is never
        ''' replaced.
        ''' </summary>
        Private Sub FixConfig(ByVal ConfigDir As String, ByVal ConfigFile As String, ByVal ConfigFile2 As String, ByVal OldConfigFile As String)

            If Not Directory.Exists(ConfigDir) Then
                Directory.CreateDirectory(ConfigDir)
            End If

            If Not File.Exists(ConfigFile) Then
                If File.Exists(ConfigFile2) Then
                    File.Copy(ConfigFile2, ConfigFile, True)
                ElseIf File.Exists(OldConfigFile) Then
                    File.Copy(OldConfigFile, ConfigFile, True)
                End If
            End If

        End Sub
        ''' <summary>
        ''' Cached result of MaxLineas, shared by every caller of the module whatever User it
        ''' passes. It is reloaded only while it is 0 or when Reset is requested.
        ''' </summary>
        Dim w As Integer

        ''' <summary>
        ''' Returns the "Lineas" setting (7 characters at offset 2 of the GLOBAL file) and caches it
        ''' in w. A blank setting gives 200. Assigning W2 converts the text to Integer, so a
        ''' non-numeric setting throws.
        ''' </summary>
        Public Function MaxLineas(ByVal User As String, ByVal ConfigDr As String, Optional ByVal Reset As Boolean = False) As Integer
            If w = 0 Or Reset Then
                Dim W2 = GlobalConfig("Lineas", ConfigDr, User)
                If W2 = "" Then
                    w = 200
                Else
                    w = W2
                End If
            End If
            Return w
        End Function

        ''' <summary>
        ''' Splits a line into fields on sep. A quoted field runs to the next quote, and reading
        ''' resumes after the separator that follows it. Two adjacent separators give an empty
        ''' field. A leading LF is skipped, and SetData removes a trailing CR. Unquoted fields are
        ''' trimmed only when NOTRIM is True. For example, 'A,"B, C",,D' gives {"A","B, C","","D"}.
        ''' </summary>
        Public Function Parse2(ByVal TemStr As String, Optional ByVal sep As String = ",", Optional ByVal NOTRIM As Boolean = False) As String()
            Dim TemStr3 As String = ""
            Dim TemStr2 As String = ""
            Dim ipos1 As Integer = 1
            Dim ipos2 As Integer = 1
            Dim ipos3 As Integer = 1
            Dim ipos4 As Integer = 1
            Dim Parsed(0) As String
            Dim CountX As Integer = 0

            Do
                TemStr2 = Mid(TemStr, ipos1)
                If Len(TemStr2) = 0 Then Exit Do
                ' Si es un LF ignorarlo
                If Asc(TemStr2) = 10 Then
                    ipos1 = ipos1 + 1
                    'Si es una a tipo DATA entre "" lo buscamos hasta encontrar un nuevo " o LF
                    'Con esto cunetas como Ctos C1,"Cuenta, a de balance"," sobre analitica"' se controlan
                ElseIf Asc(TemStr2) = 34 Then
                    ' ipos3 is the opening quote and ipos4 the closing one, and the field is the
                    ' text between them.
                    ipos3 = InStr(ipos1, TemStr, Chr(34))
                    ipos4 = InStr(ipos3 + 1, TemStr, Chr(34))
                    TemStr3 = Mid(TemStr, ipos3 + 1, ipos4 - ipos3 - 1)
                    ' When no separator follows the closing quote, InStr returns 0 and ipos1
                    ' becomes 1, which ends the loop after this last field.
                    ipos1 = InStr(ipos4, TemStr, sep) + 1
                    SetData(Parsed, CountX, TemStr3)
                    'Si es un separador lo ignoramos y demás línea
                Else
                    ' Only the first character of sep is compared here, so a multi-character
                    ' separator is matched by its first character.
                    If Asc(TemStr2) = Asc(sep) Then
                        TemStr3 = ""
                        SetData(Parsed, CountX, TemStr3)
                        ipos1 = ipos1 + 1
                    Else
                        ipos2 = InStr(ipos1 + 1, TemStr, sep)
                        ' With no separator after the field, it runs to the end of the string.
                        ' ipos1 then points past the end, and the next pass exits on the empty
                        ' remainder.
                        If ipos2 = 0 Then ipos2 = Len(TemStr) + 1
                        If NOTRIM Then
                            TemStr3 = Trim(Mid(TemStr, ipos1, ipos2 - ipos1))
                        Else
                            TemStr3 = Mid(TemStr, ipos1, ipos2 - ipos1)
                        End If
                        ipos1 = ipos2 + 1
                        SetData(Parsed, CountX, TemStr3)
                    End If
                End If
            Loop While ipos1 <> 1
            Return Parsed
        End Function
        ''' <summary>
        ''' Appends Var at index Countx, grows Parsed to fit and advances Countx, so consecutive
        ''' calls fill the array in order. One trailing CR is removed, and because Var is ByRef the
        ''' caller's string is shortened too.
        ''' </summary>
        Public Sub SetData(ByRef Parsed() As String, ByRef Countx As Integer, ByRef Var As String)

            ReDim Preserve Parsed(Countx)
            If Len(Var) > 0 Then
                If Asc(Right(Var, 1)) = 13 Then
                    Var = Left(Var, Len(Var) - 1)
                End If
            End If
            Parsed(Countx) = Var
            Countx = Countx + 1
        End Sub
        ''' <summary>
        ''' Returns the level of an account code from its trimmed length. A length listed in AUX
        ''' gives "0". Otherwise each character of the level string gives the code length of one
        ''' level, taken from NIVEL for PLANC or from the first three characters of NivelesCosto for
        ''' COSTO. The 1-based position of the matching digit is returned, so with "3458" a
        ''' 4-character code gives "2". No match, or any other table, gives "X".
        ''' </summary>
        Public Function GetNivel(ByVal Plan As NSFileControl4.NSFile, ByVal Cuenta As String, ByVal DatosDir As String, ByVal Empresa As String) As String
            If IsAux(Cuenta, DatosDir, Empresa) Then
                Return "0"
            End If

            Dim NIV As String = ""
            Dim NIV1 As Integer
            Dim CHC1 As Integer = Len(Trim(Cuenta))

            Select Case UCase(Plan.TableName)
                Case "PLANC"
                    NIV = GetTotal("NIVEL", DatosDir, Empresa).Trim
                Case "COSTO"
                    NIV = Left(GetTotal("NivelesCosto", DatosDir, Empresa).Trim, 3)
            End Select

            ' Each level is one digit, so a code of 10 or more characters never matches a level.
            For NIV1 = 1 To NIV.Length
                If CHC1 = CInt(Val(NIV.Substring(NIV1 - 1, 1))) Then
                    Return CStr(NIV1)
                End If
            Next NIV1
            Return "X"

        End Function
        ''' <summary>
        ''' True when the text of the trimmed code length appears anywhere in the AUX total. The
        ''' test is a substring match, so a length of 1 also matches an AUX value of "10".
        ''' </summary>
        Public Function IsAux(ByVal Cuenta As String, ByVal DatosDir As String, ByVal Empresa As String) As Boolean
            If InStr(GetTotal("AUX", DatosDir, Empresa), CStr(Cuenta.Trim.Length)) > 0 Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Reads HKLM\Software\TELROLIA\&lt;Program&gt;\&lt;Section&gt;. A 64-bit process goes
        ''' through Wow6432Node so it sees the same keys as a 32-bit one.
        ''' </summary>
        Public Function ReadReg(ByVal Key As String, Optional ByVal Section As String = "Settings", Optional ByVal DefaultValue As String = "", Optional ByVal Program As String = "SelvoRio") As String
            Dim RegKey As RegistryKey
            Dim Wow64 = ""
            If IntPtr.Size = 8 Then
                ' VB strings have no escape sequences, so each "\\" in these literals puts two
                ' backslashes into the key path.
                Wow64 = "\\Wow6432Node"
            End If
            Dim KeyPath = "Software" & Wow64 & "\\TELROLIA\\" & Program & "\\" & Section
            RegKey = Registry.LocalMachine.OpenSubKey(KeyPath, False)
            If Not RegKey Is Nothing Then
                ' A missing value comes back as the default 0 and is stored as "0". DefaultValue
                ' is therefore returned only when the key is missing or the stored value is an
                ' empty string.
                Dim KeyVal As String = RegKey.GetValue(Key, 0)
                RegKey.Close()
                If KeyVal = "" Then
                    ReadReg = DefaultValue

                Else
                    ReadReg = KeyVal
                End If
            Else
                ReadReg = DefaultValue
            End If
        End Function
        ''' <summary>
        ''' Writes KeyVal as a string under the same path ReadReg uses, creating the key when it is
        ''' missing. Opening HKLM for writing or creating a key there throws when the process lacks
        ''' the rights.
        ''' </summary>
        Public Sub WriteReg(ByVal Key As String, ByVal KeyVal As String, Optional ByVal Section As String = "Settings", Optional ByVal Program As String = "SelvoRio")

            Dim Wow64 = ""
            If IntPtr.Size = 8 Then
                Wow64 = "\\Wow6432Node"
            End If
            Dim KeyPath = "Software" & Wow64 & "\\TELROLIA\\" & Program & "\\" & Section
            Dim RegKey = Registry.LocalMachine.OpenSubKey(KeyPath, True)
            If RegKey Is Nothing Then RegKey = Registry.LocalMachine.CreateSubKey(KeyPath)
            RegKey.SetValue(Key, KeyVal)
            RegKey.Close()
        End Sub

        ''' <summary>
        ''' Converts text in which "." marks the decimal point. Only the first "." is replaced with
        ''' DecimalSep's result, and CDbl then parses with the current culture. An empty string or
        ''' any conversion failure gives 0.
        ''' </summary>
        Public Function cCDbl(ByVal Valor As String) As Double
            If Len(Valor) = 0 Then Return 0
            If InStr(Valor, ".") <> 0 Then
                ' The Mid statement overwrites exactly one character in place, so the rest of the
                ' string keeps its positions.
                Mid(Valor, InStr(Valor, "."), 1) = DecimalSep()
            End If
            Try
                Return CDbl(Valor)
            Catch
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Reads the next XML node and uses its Value as the concept name for the overload below.
        ''' </summary>
        Public Function LeerConcepto2(ByVal RDR As System.Xml.XmlTextReader, ByVal ConfigDir As String) As String
            RDR.Read()
            Return LeerConcepto2(RDR.Value, ConfigDir)
        End Function

        ''' <summary>
        ''' Reads fixed-length records from ConfigDir &amp; Concepto &amp; ".nsg" and joins them
        ''' with tabs. Each record is prefixed with its 1-based number formatted by T, so with "00 "
        ''' record 7 reads "07 text". SUMINISTROS records are added as trimmed text with no number.
        ''' Record lengths are 26 by default, 48 for CARTERA, 51 for MARCA and 99 for SUMINISTROS.
        ''' DIARIOS stops after nine records and then appends the fixed A, B and C entries.
        ''' </summary>
        Public Function LeerConcepto2(ByVal Concepto As String, ByVal ConfigDir As String, Optional ByVal RootDirOr As String = "") As String

            Dim Diarios As Boolean, Text As Boolean
            Dim T As String
            Dim Largo As Integer = 26
            Dim TX As New StringBuilder

            If UCase(Concepto) = "DIARIOS" Then
                Diarios = True
                T = "0 " 'Format
            ElseIf UCase(Concepto) = "CANAL" Then
                T = "000 "
            ElseIf UCase(Concepto) = "CARTERA" Then
                T = "00 "
                Largo = 26 + 2 + 10 + 10
            ElseIf UCase(Concepto) = "MARCA" Then
                T = "00 "
                Largo = 12 + 12 + 27
            ElseIf UCase(Concepto) = "SUMINISTROS" Then
                Text = True
                T = "00 " 'FORMAT
                Largo = 75 + 15 + 4 + 5
            Else
                T = "00 " 'format
            End If

            Dim Fichero = ConfigDir & Concepto & ".nsg"

            Dim enc = System.Text.Encoding.GetEncoding(1252)

            Dim V As String
            Dim i = 0
            Dim NSG As System.IO.FileStream = Nothing
            Try
                ' OpenOrCreate creates an empty file when none exists, so a missing concept yields
                ' an empty list rather than an error.
                NSG = New System.IO.FileStream(Fichero, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                Dim BR = New BinaryReader(NSG)
                While True
                    Try
                        i = i + 1
                        ' DIARIOS keeps only records 1 to 9, so its one-digit format "0 " is
                        ' always enough.
                        If Diarios And i > 9 Then Exit While

                        ' ReadBytes returns fewer bytes at the end of the file. An empty read ends
                        ' the loop, while a short last record is still listed.
                        V = enc.GetString(BR.ReadBytes(Largo))
                        If V = "" Then Exit While
                        ' A record whose first byte is NUL was never filled, so it is listed as an
                        ' empty entry that keeps its number.
                        If V.Length > 0 And Asc(V) = 0 Then V = ""

                        If V.Length = 0 Then V = ""
                    Catch
                        Exit While

                    End Try
                    If TX.Length > 0 Then TX.Append(vbTab)
                    If Text Then
                        TX.Append(Trim(V))
                    Else
                        TX.Append(Format(i, T) & Trim(V))
                    End If

                End While
                NSG.Close()
                If Diarios Then
                    TX.Append(vbTab)
                    TX.Append("A  Apertura" & vbTab)
                    TX.Append("B  Regularizacion" & vbTab)
                    TX.Append("C  Cierre")
                End If
                Return TX.ToString
            Catch
                TX.Append(Format(1, T))
                If NSG IsNot Nothing Then NSG.Close()

                Return TX.ToString
            End Try


        End Function
        ''' <summary>
        ''' Reads records the same way as LeerConcepto2 with two differences. CARTERA's 48-byte
        ''' records become CRLF-ended lines of number, first 26 characters, next 10 and last 12, so
        ''' the three parts cover the record exactly. SUMINISTROS is numbered here, and when its
        ''' file is missing or empty it is first copied from RootdirOriginal.
        ''' </summary>
        Public Function LeerConceptoSimplificado(ByVal Concepto As String, ByVal ConfigDir As String, Optional ByVal RootdirOriginal As String = "") As String

            Dim Diarios As Boolean, Text As Boolean
            Dim T As String
            Dim Largo As Integer = 26
            Dim Campo1 As String = ""
            Dim Campo2 As String = ""
            Dim Campo3 As String = ""

            Dim TX As New StringBuilder

            If UCase(Concepto) = "DIARIOS" Then
                Diarios = True
                T = "0 " 'Format
            ElseIf UCase(Concepto) = "CANAL" Then
                T = "000 "
            ElseIf UCase(Concepto) = "CARTERA" Then
                T = "00 "
                Largo = 48
                Text = True
            ElseIf UCase(Concepto) = "MARCA" Then
                T = "00 "
                Largo = 12 + 12 + 27
            ElseIf UCase(Concepto) = "SUMINISTROS" Then
                T = "00 " 'FORMAT
                Largo = 75 + 15 + 4 + 5
                ' The copy runs only when the file is missing or has zero length, so a configured
                ' file is never overwritten.
                If Not File.Exists(ConfigDir & Concepto & ".NSG") OrElse FileSystem.FileLen(ConfigDir & Concepto & ".NSG") = 0 Then
                    If System.Diagnostics.Debugger.IsAttached Then Stop 'Pienso que ya no es necesario porque tenemos una conf. dinámica
                    FileCopy(RootdirOriginal & Concepto & ".NSG", ConfigDir & "\" & Concepto & ".NSG")
                End If
            Else
                T = "00 " 'format
            End If

            Dim Fichero = ConfigDir & Concepto & ".nsg"

            Dim enc = System.Text.Encoding.GetEncoding(1252)

            Dim V As String
            Dim i = 0
            Dim NSG As System.IO.FileStream = Nothing
            Try
                NSG = New System.IO.FileStream(Fichero, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                Dim BR = New BinaryReader(NSG)
                While True
                    Try
                        i = i + 1
                        If Diarios And i > 9 Then Exit While

                        V = enc.GetString(BR.ReadBytes(Largo))
                        If V = "" Then Exit While
                        If V.Length > 0 And Asc(V) = 0 Then V = ""

                        If V.Length = 0 Then V = ""
                    Catch
                        Exit While

                    End Try
                    ' The tab goes before every entry except the first, so the result has no
                    ' leading or trailing tab.
                    If Not Text Then
                        If TX.Length > 0 Then TX.Append(vbTab)
                        TX.Append(Format(i, T) & Trim(V))
                    Else
                        Campo1 = Mid(V, 1, 26)
                        Campo2 = Mid(V, 27, 10)
                        Campo3 = Right(V, 12)

                        ' Campo3 is taken from the right, so a short final record still gives its
                        ' last 12 characters.
                        TX.Append(Format(i, T) & vbTab & Campo1.Trim() & vbTab & Campo2.Trim() & vbTab & Campo3)
                        TX.Append(vbCrLf)
                    End If

                End While
                NSG.Close()
                If Diarios Then
                    TX.Append(vbTab)
                    TX.Append("A  Apertura" & vbTab)
                    TX.Append("B  Regularizacion" & vbTab)
                    TX.Append("C  Cierre")
                End If
                Return TX.ToString
            Catch
                TX.Append(Format(1, T))
                If NSG IsNot Nothing Then NSG.Close()

                Return TX.ToString
            End Try


        End Function

        ''' <summary>
        ''' Lists the IVA01 records whose accounting date and number, taken from "date|number" with
        ''' the number in key field 8, match FechaAsto. Each record becomes a row of the P columns,
        ''' and fields 6, 17, 18 and 15 are summed for a Total row when there is more than one
        ''' record. With no records, a "SIN DATOS" row with an add link is rendered; any exception
        ''' during the read returns "ERROR " plus its message.
        ''' </summary>
        Function LeerIVAEnlace(ByVal ExtraBookmark As String, ByVal FechaAsto As String, ByVal DatosDir As String, ByVal Empname As String, ByVal ConfigDir As String) As String
            Dim FA = FechaAsto.Split("|")
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Dim TX As New StringBuilder
            Dim Hay As Boolean = False
            Dim FechaAstoR As String = FechaAsto.Replace("|", " - ")

            Dim i = 0
            ' The 13 field numbers in display order, matching the 13 headings in SeekFields below.
            Dim P() As Integer = {1, 2, 3, 5, 6, 7, 13, 14, 17, 18, 15, 10, 16}
            Dim x(4) As Double 'Faltan base y cuota re
            ' xPos lists the summed fields, and x(j) holds the running total of field xPos(j).
            Dim xPos() As Integer = {6, 17, 18, 15}
            Try

                OpenTable2(NSF, Empname, DatosDir, "IVA01")
                With NSF
                    'Filtramos por número
                    .Filter("FECHA CONTABLE=" & FA(0) & " AND " & NSF.FieldName(NSF.GetKeyField(8)) & " = " & FA(1), 0, 2000000000, "", "")
                    .MoveFirst()
                    Do Until .Eof
                        ' When the Regimen total contains the checked marker, the first column
                        ' shows field 1 as plain text. Otherwise it links to the editor with the
                        ' record's BookMark.
                        If InStr(GET_TOTAL("Regimen", Empname).ToUpper, "VERIFACTU") Then
                            TX.Append(HttpUtility.HtmlEncode(.KField(1, 0)) & vbTab)
                        Else
                            TX.Append("<a href='javascript:NS.MenuAjax(""LibroIvaEditarLibroiva"", ""MenuCrearAjax.aspx"",""#" & CStr(.BookMark) & """)'>" & HttpUtility.HtmlEncode(.KField(P(0), 0)) & "</a>" & vbTab)
                        End If

                        For i = 1 To UBound(P) - 1
                            TX.Append(HttpUtility.HtmlEncode(.KField(P(i), 0)) & vbTab)
                        Next
                        ' The last column ends the row with CRLF instead of a tab.
                        TX.Append(HttpUtility.HtmlEncode(.KField(P(UBound(P)), 0)) & vbCrLf)
                        Hay = True
                        For j = 0 To xPos.GetUpperBound(0)
                            x(j) += .KField(xPos(j), 0)
                        Next j

                        .MoveNext(True)
                    Loop
                    If .RecordCount > 1 Then
                        TX.Append("Total" & vbTab)
                        ' Each pass adds one tab before writing, so a total lands in column i,
                        ' under the column of field P(i). Fields 6, 17, 18 and 15 fall in columns
                        ' 4, 8, 9 and 10.
                        For i = 2 To UBound(P) - 1
                            TX.Append(vbTab)
                            For j = 0 To xPos.GetUpperBound(0)
                                If xPos(j) = P(i) Then
                                    TX.Append(CStr(x(j)))
                                    Exit For
                                End If
                            Next
                        Next
                        TX.Append(vbCrLf)
                    End If

                End With
            Catch ex As Exception
                NSF.CloseDB()
                Return "ERROR " & ex.Message
            End Try
            Dim SeekFields = "Cuenta,Nombre,NIF,Factura,Base,Tipo,%,%RE,Cuota,RE,Total,T,Pro."
            Dim Alignc = "0"

            ' Alignc starts with "0" for the link column and then adds the field type code of each
            ' further column, one entry per heading.
            For i = 1 To UBound(P)
                Alignc = Alignc + "," & NSF.FieldType(NSF.GetKeyField(P(i)))
            Next
            NSF.CloseDB()
            If Not Hay Then
                ' An ExtraBookmark of "0" is replaced with "@date~number", so the add link still
                ' carries the entry it belongs to.
                If ExtraBookmark = "0" Then ExtraBookmark = "@" & FechaAsto.Replace("|", "~")
                Dim NoHay = "SIN DATOS&nbsp;<a href='javascript:NS.MenuAjax(""LibroIvaEditarLibroiva"", ""MenuCrearAjax.aspx"",""#0~" & JsText(ExtraBookmark) & """)'>(Alta)</a>" & vbTab
                Return NSMenus.DoHTML("IVA/IGIC", Empname, FechaAstoR, "IVA/IGIC", NoHay, "0", ConfigDir, "", False, True, 0, "00")
            End If

            Return NSMenus.DoHTML("IVA/IGIC", Empname, FechaAstoR, SeekFields, TX.ToString, Alignc, ConfigDir, "", False, True, 0, "00")
        End Function

        ''' <summary>
        ''' Lists the EFECT records matching FechaAsto, with the number in key field 9, and sums
        ''' field 6. DC.Cuadrado becomes False when the absolute sum differs from the absolute
        ''' Importe, and DC.SinDatos is set when nothing matched. The headings come from the table's
        ''' own field names, and the Finally block closes the table on every path.
        ''' </summary>
        Function LeerCARTERAEnlace(ByVal Importe As Double, ByVal ExtraBookmark As String, ByVal FechaAsto As String, ByVal DatosDir As String, ByVal Empname As String, ByVal ConfigDir As String) As GetDatosContextual
            Dim FA = FechaAsto.Split("|")
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Dim TX As New StringBuilder
            Dim Hay As Boolean = False
            Dim FechaAstoR As String = FechaAsto.Replace("|", " - ")

            Dim i = 0
            Dim P() As Integer = {2, 3, 1, 5, 4, 6}
            Dim DC As New GetDatosContextual

            Dim cImporteCARTERA As Double = 0

            Try

                OpenTable2(NSF, Empname, DatosDir, "EFECT")
                With NSF
                    'Filtramos por número
                    .Filter("FECHA CONTABLE=" & FA(0) & " AND " & NSF.FieldName(NSF.GetKeyField(9)) & " = " & FA(1), 0, 2000000000, "", "")
                    .MoveFirst()

                    Do Until .Eof
                        TX.Append("<a href='javascript:NS.MenuAjax(""ContextEditarCartera"", ""Conta.aspx"",""#" & CStr(.BookMark) & "~" & JsText(ExtraBookmark) & """)'>" & HttpUtility.HtmlEncode(.KField(P(0), 0)) & "</a>" & vbTab)
                        For i = 1 To UBound(P) - 1
                            TX.Append(HttpUtility.HtmlEncode(.KField(P(i), 0)) & vbTab)
                        Next
                        TX.Append(HttpUtility.HtmlEncode(.KField(P(UBound(P)), 0)) & vbCrLf)
                        cImporteCARTERA += .KField(6, 0)
                        Hay = True
                        .MoveNext(True)
                    Loop
                    If .RecordCount > 1 Then
                        TX.Append("Total" & vbTab)
                        ' "Total" fills the first column and these four tabs move to the last
                        ' column, where field 6, the summed field, is shown.
                        For i = 1 To P.GetUpperBound(0) - 1
                            TX.Append(vbTab)
                        Next
                        TX.Append(cImporteCARTERA & vbCrLf)
                    End If
                End With
                Dim SeekFields As String = NSF.FieldName(NSF.GetKeyField(P(0)))
                For i = 1 To UBound(P)
                    SeekFields = SeekFields & "," & NSF.FieldName(NSF.GetKeyField(P(i)))
                Next
                Dim Alignc = "0"
                For i = 1 To UBound(P)
                    Alignc = Alignc + "," & NSF.FieldType(NSF.GetKeyField(P(i)))
                Next
                ' Absolute values are compared so that opposite signs still balance. The
                ' comparison is exact Double equality.
                If Math.Abs(cImporteCARTERA) <> Math.Abs(Importe) Then DC.Cuadrado = False
                If Not Hay Then
                    DC.SinDatos = True
                    Dim NoHay = "<a href='javascript:NS.MenuAjax(""ContextEditarCartera"", ""Conta.aspx"",""#0~" & JsText(ExtraBookmark) & """)'>SIN DATOS</a>" & vbTab
                    DC.Datos = NSMenus.DoHTML("Cartera", Empname, FechaAstoR, "SIN DATOS", NoHay, "0", ConfigDir, "", False, True, 0, "00")
                Else
                    DC.Datos = NSMenus.DoHTML("Cartera", Empname, FechaAstoR, SeekFields, TX.ToString, Alignc, ConfigDir, "", False, True, 0, "00")
                End If
            Catch ex As Exception
                DC.Datos = "ERROR " & ex.Message
            Finally
                NSF.CloseDB()
            End Try
            Return DC
        End Function
        ''' <summary>
        ''' Lists the RET01 records matching FechaAsto, with the number in key field 8, sums field
        ''' 29 and sets DC.Cuadrado and DC.SinDatos as the portfolio reader does, but adds no Total
        ''' row. On an exception it returns DC with "ERROR" text; Finally still closes the table,
        ''' and Cuadrado stays True.
        ''' </summary>
        Public Function LeerRETEnlace(ByVal Importe As Double, ByVal ExtraBookmark As String, ByVal FechaAsto As String, ByVal DatosDir As String, ByVal Empname As String, ByVal ConfigDir As String) As GetDatosContextual
            Dim FA = FechaAsto.Split("|")
            Dim NSF As New NSFileControl4.NSFile("", "", False)
            Dim TX As New StringBuilder
            Dim Hay As Boolean = False
            Dim FechaAstoR As String = FechaAsto.Replace("|", " - ")

            Dim i = 0
            Dim DC As New GetDatosContextual
            Dim cImporteRET As Double = 0
            Dim RetType As String = "0"
            Dim P1r = "1,2,3,5,6,7,13,29,31".Split(",")
            Dim P() As Integer
            ReDim P(UBound(P1r))
            For i = 0 To UBound(P1r)
                ' Each element of the split string is converted implicitly to Integer.
                P(i) = P1r(i)
            Next

            Try
                OpenTable2(NSF, Empname, DatosDir, "RET01")
                With NSF
                    'Filtramos por número
                    .Filter("FECHA CONTABLE=" & FA(0) & " AND " & NSF.FieldName(NSF.GetKeyField(8)) & " = " & FA(1), 0, 2000000000, "", "")
                    .MoveFirst()

                    Do Until .Eof
                        TX.Append("<a href='javascript:NS.MenuAjax(""LRetencionesEditarLibroRetenciones"", ""MenuCrearAjax.aspx"",""#" & CStr(.BookMark) & """)'>" & HttpUtility.HtmlEncode(.KField(P(0), 0)) & "</a>" & vbTab)
                        For i = 1 To UBound(P) - 1
                            TX.Append(HttpUtility.HtmlEncode(.KField(P(i), 0)) & vbTab)
                        Next
                        TX.Append(HttpUtility.HtmlEncode(.KField(P(UBound(P)), 0)) & vbCrLf)
                        cImporteRET += .KField(29, 0) '20210922
                        Hay = True
                        .MoveNext(True)
                    Loop

                    ' The type list starts with "0" for the link column and adds one code per
                    ' further column, matching the nine headings.
                    For i = 1 To UBound(P)
                        RetType = RetType + "," & NSF.FieldType(NSF.GetKeyField(P(i)))
                    Next

                End With
            Catch ex As Exception
                DC.Datos = "ERROR " & ex.Message
                Return DC
            Finally
                NSF.CloseDB()
            End Try

            If Math.Abs(cImporteRET) <> Math.Abs(Importe) Then DC.Cuadrado = False
            Dim SeekFields = "Cuenta,Nombre,NIF,Factura,Base,Tipo,%,Ret.,Liquido"
            If Not Hay Then
                DC.SinDatos = True
                Dim NoHay = "<a href='javascript:NS.MenuAjax(""ContextEditarRetencion"", ""Conta.aspx"",""#0~" & JsText(ExtraBookmark) & """)'>SIN DATOS</a>" & vbTab
                DC.Datos = NSMenus.DoHTML("Retencion", Empname, FechaAstoR, "SIN DATOS", NoHay, "0", ConfigDir, "", False, True, 0, "00")
            Else
                DC.Datos = NSMenus.DoHTML("Retención", Empname, FechaAstoR, SeekFields, TX.ToString, RetType, ConfigDir, "", False, True, 0, "00")
            End If
            Return DC
        End Function

        ''' <summary>
        ''' Result of the context readers. Datos holds the rendered HTML or "ERROR ..." text, and
        ''' SinDatos is True when no record matched. Cuadrado starts True and is cleared only when a
        ''' comparison runs and the sum differs from the expected amount, so error paths that stop
        ''' before the comparison leave it True.
        ''' </summary>
        Public Class GetDatosContextual
            Public Datos As String = ""
            Public SinDatos As Boolean = False
            Public Cuadrado As Boolean = True
        End Class
        ''' <summary>
        ''' Filters the caller's open NSF on ANALITICA=Enlace and lists field 19, a link showing
        ''' field 4, and the amount in field 6, which is summed. Descripcion is built from the last
        ''' record read. When the ModuloElectricas total is "1", the work goes to the variant below.
        ''' The table is closed here only on error; otherwise the caller keeps it.
        ''' </summary>
        Public Function LeerAnaliticaPorEnlace(ByVal NSF As NSFileControl4.NSFile, ByVal Importe As Double _
                                               , ByVal ExtraBookMark As String, ByVal Enlace As String _
                                               , ByVal DatosDir As String, ByVal Empname As String _
                                               , ByVal ConfigDir As String) As GetDatosContextual
            If GET_TOTAL("ModuloElectricas", Empname) = "1" Then
                Return LeerAnaliticaElecticasPorEnlace(NSF, Importe, ExtraBookMark, Enlace, DatosDir, Empname, ConfigDir)
            End If

            Dim TX As New StringBuilder
            Dim Hay As Boolean = False
            Dim Descripcion = ""
            Dim Imp As Double = 0

            Dim DC As New GetDatosContextual
            Try
                With NSF
                    'Filtramos por número
                    .Filter("ANALITICA=" & Enlace, 0, 2000000000, "", "")
                    .MoveFirst()

                    Do Until .Eof
                        TX.Append(HttpUtility.HtmlEncode(.KField(19, 0).Trim) & vbTab)
                        TX.Append("<a href='javascript:NS.MenuAjax(""ContextEditarAnalitica"", ""Conta.aspx"",""#" & CStr(.BookMark) & "~" & JsText(ExtraBookMark) & """)'>" & HttpUtility.HtmlEncode(.KField(4, 0)) & "</a>" & vbTab)
                        TX.Append(HttpUtility.HtmlEncode(.KField(6, 0).Trim) & vbCrLf)
                        Imp += .KField(6, 0)
                        Descripcion = .KField(1, 0) & " - " & .KField(3, 0) & " - " & .KField(2, 0)
                        'Fecha - Referencia - Cta
                        Hay = True
                        .MoveNext(True)
                    Loop
                    If .RecordCount > 1 Then
                        ' The two leading tabs place the total under the amount column.
                        TX.Append(vbTab & "Total..." & vbTab & Imp & vbCrLf)
                    End If
                End With
            Catch ex As Exception
                NSF.CloseDB()
                DC.Datos = "ERROR " & ex.Message
                Return DC
            End Try
            ' The sum and Importe are compared exactly here, unlike the variant below, which
            ' rounds both first.
            If Imp <> Importe Then DC.Cuadrado = False

            If Not Hay Then
                DC.SinDatos = True
                Dim NoHay = "SIN DATOS&nbsp;<a href='javascript:NS.MenuAjax(""ContextEditarAnalitica"", ""Conta.aspx"",""#0~" & JsText(ExtraBookMark) & """)'>(Alta)</a>" & vbTab
                DC.Datos = NSMenus.DoHTML("Analitica", Empname, Descripcion, "Analitica", NoHay, "0", ConfigDir, "", False, True, 0, "00")
            Else
                DC.Datos = NSMenus.DoHTML("Analitica", Empname, Descripcion, "Analitica,Descripción,Importe", TX.ToString, "36,0,3", ConfigDir, "", False, True, 0, "00")

            End If

            Return DC

        End Function
        ''' <summary>
        ''' The same as LeerAnaliticaPorEnlace, but it sorts by CECO and shows fields 20, 21 and 22
        ''' as three leading columns. The balance check compares RoundD of both amounts to two
        ''' decimals.
        ''' </summary>
        Public Function LeerAnaliticaElecticasPorEnlace(ByVal NSF As NSFileControl4.NSFile, ByVal Importe As Double _
                                               , ByVal ExtraBookMark As String, ByVal Enlace As String _
                                               , ByVal DatosDir As String, ByVal Empname As String _
                                               , ByVal ConfigDir As String) As GetDatosContextual

            Dim TX As New StringBuilder
            Dim Hay As Boolean = False
            Dim Descripcion = ""
            Dim Imp As Double = 0

            Dim DC As New GetDatosContextual
            Try
                With NSF
                    'Filtramos por número
                    .Filter("ANALITICA=" & Enlace, 0, 2000000000, "", "")
                    .MoveFirst()

                    .Sort("CECO")

                    ' The cursor moves back to the first record after the sort, so the loop walks
                    ' the records in CECO order.
                    .MoveFirst()

                    Do Until .Eof

                        TX.Append(HttpUtility.HtmlEncode(.KField(20, 0).Trim) & vbTab)
                        TX.Append(HttpUtility.HtmlEncode(.KField(21, 0).Trim) & vbTab)
                        TX.Append(HttpUtility.HtmlEncode(.KField(22, 0).Trim) & vbTab)
                        TX.Append("<a href='javascript:NS.MenuAjax(""ContextEditarAnalitica"", ""Conta.aspx"",""#" & CStr(.BookMark) & "~" & JsText(ExtraBookMark) & """)'>" & HttpUtility.HtmlEncode(.KField(4, 0)) & "</a>" & vbTab)
                        TX.Append(HttpUtility.HtmlEncode(.KField(6, 0).Trim) & vbCrLf)
                        Imp += .KField(6, 0)
                        Descripcion = .KField(1, 0) & " - " & .KField(3, 0) & " - " & .KField(2, 0)
                        Hay = True
                        .MoveNext(True)
                    Loop
                    If .RecordCount > 1 Then
                        TX.Append(vbTab & vbTab & vbTab & "Total..." & vbTab & Imp & vbCrLf)
                    End If
                End With
            Catch ex As Exception
                NSF.CloseDB()
                DC.Datos = "ERROR " & ex.Message
                Return DC
            End Try
            If RoundD(Imp, 2) <> RoundD(Importe, 2) Then DC.Cuadrado = False

            If Not Hay Then
                DC.SinDatos = True
                Dim NoHay = "SIN DATOS&nbsp;<a href='javascript:NS.MenuAjax(""ContextEditarAnalitica"", ""Conta.aspx"",""#0~" & JsText(ExtraBookMark) & """)'>(Alta)</a>" & vbTab
                DC.Datos = NSMenus.DoHTML("Analitica", Empname, Descripcion, "Analitica", NoHay, "0", ConfigDir, "", False, True, 0, "00")
            Else
                DC.Datos = NSMenus.DoHTML("Analitica", Empname, Descripcion, "Ceco,Coco,Cini,Descripción,Importe", TX.ToString, "36,0,0,0,3", ConfigDir, "", False, True, 0, "00")

            End If

            Return DC

        End Function

        ''' <summary>
        ''' Opens a table like OpenTable does, with Direc and Table in the other order, without
        ''' moving to the first record and without trimming Table. A company file with a blank
        ''' number is deleted only when it is empty. A number outside "00" to "99", compared as
        ''' strings, deletes the file whatever its size.
        ''' </summary>
        Public Sub OpenTable2(ByVal NSF As NSFileControl4.NSFile, ByVal Active As String, ByVal Direc As String, ByVal Table As String)

            Dim NumEmpresa As String = Space(2)
            Dim ExtraestatusEmpresa As String = Space(4)
            Dim FX = FreeFile()
            If Active = "" Or Trim(UCase(Active)) = ".NST" Then
                Err.Raise(50500, , "La empresa no existe: " & Active)
            End If

            'Controlamos que la empresa sea el nombre y no el patch
            If InStr(Active, "\") = 0 Then Active = Direc & Active
            If InStr(UCase(Active), ".NST") = 0 Then Active = Active & ".nst"
            If Not File.Exists(Active) Then
                Err.Raise(50500, , "La empresa no existe")
            End If
            FileSystem.FileOpen(FX, Active, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
            FileGet(FX, NumEmpresa, 1)
            FileClose(FX)
            If NumEmpresa.Trim = "" Then
                ' A zero-length company file is removed so later lookups do not find it again.
                If FileLen(Active) = 0 Then Kill(Active)
                Err.Raise(50501, , "La empresa no tiene numero de empresa")
            End If
            'Control de errores
            If NumEmpresa < "00" Or NumEmpresa > "99" Then
                File.Delete(Active)
                Err.Raise(50501, , "La empresa no tiene numero de empresa")
            End If
            NSF.OpenFile(Direc & Table & NumEmpresa & ".nsd", System.Reflection.Assembly.GetExecutingAssembly)
        End Sub
        ''' <summary>
        ''' Returns the two raw characters of the company number, which may be spaces. A bare name
        ''' gets DatosDir and ".nst" added, while a path containing "\" is used as it stands.
        ''' </summary>
        Public Function GetComun(ByVal DatosDir As String, ByVal Empresa As String) As String
            If Not Empresa.Contains("\") Then
                Empresa = DatosDir & Empresa & ".nst"
            End If
            If Not File.Exists(Empresa) Then
                Err.Raise(50500, , "La empresa no existe: " & Empresa)
            End If
            Dim FX = FreeFile()
            FileSystem.FileOpen(FX, Empresa, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
            Dim NumEmpresa As String = Space(2)
            FileGet(FX, NumEmpresa, 1)
            FileClose(FX)
            Return NumEmpresa
        End Function
        ''' <summary>
        ''' Splits on Sep and converts each part with Val and CInt. A non-numeric part gives 0,
        ''' "12abc" gives 12, and "3.7" rounds to 4. An empty Txt gives one element, 0.
        ''' </summary>
        Public Function SplitToInt(ByVal Txt As String, Optional ByVal Sep As String = vbTab) As Integer()
            Dim S = Txt.Split(Sep)
            Dim L(S.GetUpperBound(0)) As Integer
            For i = 0 To S.GetUpperBound(0)
                L(i) = CInt(Val(S(i)))
            Next
            Return L
        End Function

        ''' <summary>
        ''' Escapes quotes and backslashes so the value can sit inside the double-quoted JavaScript
        ''' string of the single-quoted onclick links above.
        ''' </summary>
        Private Function JsText(ByVal Value As String) As String
            Return HttpUtility.JavaScriptStringEncode(Value)
        End Function

    End Module

End Namespace
