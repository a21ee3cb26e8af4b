' Partial class code for a menu-driven accounting program. It stores concept lists as fixed-width
' records in .nsg files under the config directory and reads them back. It builds the 347 totals
' from the IVA01, DATOS and PLANC tables: Present347 lists the DATOS rows and the field 9 that
' Calcular347 fills. It reads and writes settings at fixed offsets in per-user GLOBAL files, and
' each access first runs FixConfig so the user file exists. It also collects journal entry
' bookmarks from the Extra table, about a hundred at a time, for GetDatosDiario3.
Imports System.Text
Imports AlriRia.MainMenu
Partial Class ObviNor
    ''' <summary>
    ''' Cache for MaxLineas; 0 means the line count has not been loaded yet.
    ''' </summary>
    Dim u As Integer
#Region "Menu"
    ''' <summary>
    ''' Writes each menu value as one 26-character record to a file named after the caption, and
    ''' returns "OK" or the exception text.
    ''' </summary>
    Public Function GrabarConcepto(ByVal m As Menu) As String
        Dim aReg As String
        Dim PosReg As Integer
        Dim Caption As String
        Dim Res As String
        Dim FileName As String
        Dim enc As Encoding
        Dim buffer() As Byte

        Caption = UCase(m.Caption)
        ' Keeps the text after the first space as the file name, so "Grabar diarios" becomes
        ' "DIARIOS"; with no space, InStr gives 0 and Mid keeps the whole caption.
        Caption = Trim(Mid(Caption, InStr(Caption, " ") + 1))
        If Not NombreFicheroValido(Caption) Then Return "ERROR: nombre de fichero no válido"
        ' FileMode.Create truncates any existing file, so the file holds only the records written
        ' by this call.
        FileName = ConfigDir() & Caption & ".nsg"
        ' Code page 1252 is single-byte, so each 26-character string becomes exactly 26 bytes,
        ' which is the record size LeerConcepto slices by.
        enc = Encoding.GetEncoding(1252)
        Dim fs As New System.IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
        Dim bw As New System.IO.BinaryWriter(fs)
        Try
            While True
                PosReg = PosReg + 1
                ' PosReg starts at 1 on the first pass. DIARIOS stops after 9 records; any other
                ' caption writes values 1 to m.Count.
                If PosReg = 10 And Caption = "DIARIOS" Then Exit While
                If PosReg > m.Count Then Exit While
                aReg = m.GetValue(PosReg)
                ' A value longer than 26 characters makes Space get a negative count, which
                ' raises; the Catch then returns the error and the file keeps only the earlier
                ' records.
                aReg = aReg & Space(26 - Len(aReg))
                buffer = enc.GetBytes(aReg)
                bw.Write(buffer)
            End While
        Catch ex As Exception
            ' The stream is closed on both paths; on error the exception text is returned instead
            ' of "OK".
            fs.Close()
            Return ex.ToString
        End Try
        fs.Close()
        Res = "OK"
        Return Res
    End Function

    ''' <summary>
    ''' Reads back what GrabarConcepto writes: the 26-byte records of ConfigDir &amp; name &amp; ".nsg",
    ''' each value trimmed, tab-separated and in file order.
    ''' </summary>
    Public Function LeerConcepto(ByVal RDR As System.Xml.XmlTextReader, ByVal ConfigDir As String) As String
        ' Read moves to the next node, so the caller must place the reader just before the node
        ' whose value is the file name.
        RDR.Read()
        Dim Caption As String = UCase(Trim(RDR.Value))
        If Not NombreFicheroValido(Caption) Then Return "ERROR: nombre de fichero no válido"
        Dim FileName As String = ConfigDir & Caption & ".nsg"
        ' A missing file gives an empty string, not an error.
        If Not IO.File.Exists(FileName) Then Return ""
        Dim Data() As Byte = IO.File.ReadAllBytes(FileName)
        Dim Regs As New List(Of String)
        ' Steps in 26-byte records. A shorter tail is skipped: a 60-byte file yields records at 0
        ' and 26 and ignores the last 8 bytes.
        For Pos As Integer = 0 To Data.Length - 26 Step 26
            Regs.Add(Encoding.GetEncoding(1252).GetString(Data, Pos, 26).Replace(Chr(0), "").Trim)
        Next
        Return String.Join(vbTab, Regs)
    End Function

    ''' <summary>
    ''' Param is pipe-separated. Field 0 is the file name and field 1 is the record number to
    ''' replace; the fields after it hold the new values. Every other record is rebuilt from the
    ''' current content, and the result is "OK" or "ERROR:" plus the exception.
    ''' </summary>
    Public Function GrabarConcepto2(ByVal Param As String) As String
        Dim aReg As String
        Dim PosReg, Length As Integer
        Dim Caption, Reg(), CamposFijosValsPendientes, dato As String
        Dim Regs() As String
        Dim FileName As String
        Dim enc As Encoding
        Dim buffer() As Byte
        Dim fs As System.IO.FileStream
        Dim bw As System.IO.BinaryWriter
        ' The record width for names not handled below; CARTERA, MARCA and SUMINISTROS reset it.
        Length = 26
        Regs = Split(Param, "|")
        Dim xpath, strRoot, Tipo As String
        Dim DatosTaskEnd() As String

        CamposFijosValsPendientes = ""
        Caption = Regs(0)
        If Not NombreFicheroValido(Caption) Then Return "ERROR: nombre de fichero no válido"
        FileName = ConfigDir() & Caption & ".nsg"

        enc = Encoding.GetEncoding(1252)

        ' The current records as a tab-separated list; element PosReg - 1 holds the old record
        ' number PosReg.
        DatosTaskEnd = Split(SharedSubs.LeerConcepto2(Regs(0), ConfigDir(), ""), vbTab)
        ReDim Reg(10)
        ' OpenOrCreate does not truncate, so bytes beyond what this call writes stay in the file.
        fs = New System.IO.FileStream(FileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write, IO.FileShare.None)
        bw = New System.IO.BinaryWriter(fs)
        Try
            While True
                PosReg = PosReg + 1
                If PosReg = 10 And Caption = "DIARIOS" Then Exit While
                ' Record counts: CARTERA 99, MARCA and SUMINISTROS 98, DIARIOS 9, any other 99.
                If PosReg > 99 Then Exit While
                If PosReg = 99 And Caption = "MARCA" Then Exit While
                If PosReg = 99 And Caption = "SUMINISTROS" Then Exit While
                aReg = ""

                ' A CARTERA record is 48 characters: xpath 26, Tipo 10 and dato 12.
                If Regs(0) = "CARTERA" Then
                    Length = 48
                    'Leer del fichero
                    If Val(Regs(1)) = PosReg Then
                        xpath = Regs(2)
                        Tipo = Regs(3)
                        ' A blank value is kept as is. Any other value goes through CDbl, so
                        ' non-numeric text raises and the call returns the ERROR text.
                        If Regs(4).Trim() = "" Then
                            dato = Regs(4)
                        Else
                            dato = CDbl(Regs(4))
                        End If
                        xpath = xpath & Space(26 - Len(xpath))
                        Tipo = Tipo & Space(10 - Len(Tipo))
                        dato = dato & Space(12 - Len(dato))
                    ElseIf PosReg - 1 <= DatosTaskEnd.GetUpperBound(0) AndAlso DatosTaskEnd(PosReg - 1).Length >= 3 Then
                        strRoot = Mid(DatosTaskEnd(PosReg - 1), 1, 3)
                        xpath = Mid(DatosTaskEnd(PosReg - 1), 4, 26)
                        Tipo = Mid(DatosTaskEnd(PosReg - 1), 30, 10)
                        dato = Mid(DatosTaskEnd(PosReg - 1), 40)
                        xpath = xpath & Space(26 - Len(xpath))
                        Tipo = Tipo & Space(10 - Len(Tipo))
                        dato = dato & Space(12 - Len(dato))
                    Else
                        ' Numbers past the existing records become 48 spaces.
                        xpath = Space(26)
                        Tipo = Space(10)
                        dato = Space(12)
                    End If
                    aReg = xpath & Tipo & dato
                ElseIf Regs(0) = "MARCA" Then
                    ' A MARCA record is a 1-character root plus a 50-character xpath.
                    Length = 51
                    'Leer del fichero
                    If Val(Regs(1)) = PosReg Then
                        strRoot = Regs(2)
                        xpath = Regs(3)
                        xpath = xpath & Space(50 - Len(xpath)) ' Longitud máximma de xpath
                    Else
                        If PosReg - 1 <= DatosTaskEnd.GetUpperBound(0) Then
                            ' In an existing record, characters 1-3 are set aside in Tipo, which
                            ' is not written, character 4 is the root and characters 5-54 are the
                            ' xpath.
                            Tipo = Mid(DatosTaskEnd(PosReg - 1), 1, 3)
                            strRoot = Mid(DatosTaskEnd(PosReg - 1), 4, 1)
                            xpath = Mid(DatosTaskEnd(PosReg - 1), 5, 50)
                            xpath = xpath & Space(50 - Len(xpath)) ' Longitud máximma de xpath
                        Else
                            strRoot = Space(1)
                            xpath = Space(50)
                        End If
                    End If
                    ' An empty root, from a short old record or an empty Regs(2), becomes one
                    ' space so the record width stays 51.
                    If strRoot = "" Then strRoot = Space(1)
                    aReg = strRoot & xpath
                ElseIf Regs(0) = "SUMINISTROS" Then
                    Length = 99
                    ' Record n is Regs(n) padded to 99, so Param needs at least 98 values after
                    ' the name; fewer raises an index error, which is returned as ERROR.
                    aReg = Trim(Regs(PosReg))
                    aReg = aReg & Space(Length - Len(aReg))
                Else
                    ' The record number itself is the content, so record 7 is "7" followed by 25
                    ' spaces.
                    aReg = PosReg
                    aReg = aReg & Space(Length - Len(aReg))
                End If

                buffer = enc.GetBytes(aReg)
                bw.Write(buffer)
            End While
        Catch ex As Exception
            fs.Close()
            Return "ERROR:" & ex.ToString
        End Try
        fs.Close()
        Return "OK"
    End Function

    ''' <summary>
    ''' Rebuilds field 9 of DATOS as each account's total from IVA01 field 6, for accounts whose
    ''' total is above the amount in value 0. It returns "" on success or the exception text.
    ''' </summary>
    Public Function Calcular347(ByVal m As Menu) As String
        Dim TotalAcum As Double
        Dim Operacion As Double
        Dim Temp, OldCta As String
        Try
            Operacion = m.GetValue(0)
            Dim PC As New NSFileControl4.NSFile
            OpenTable(PC, m.Empresa, "DATOS")
            PC.MoveFirst()
            ' First resets field 9 of every DATOS row to "0", so accounts now under the threshold
            ' keep no old total.
            While Not PC.Eof()
                PC.Edit()
                PC.KField(9) = "0"
                PC.Update()
                PC.MoveNext()
            End While
            ' SeekKey below searches DATOS on index 1.
            PC.Index = 1
            Dim PD, IV As New NSFileControl4.NSFile
            OpenTable(IV, m.Empresa, "IVA01")
            OpenTable(PD, m.Empresa, "PLANC")
            ' Sorting by account makes each account's rows contiguous, which the control-break
            ' loop depends on.
            IV.Sort("CLIENTE/PROVEEDOR")
            IV.MoveFirst()
            ' Seeding OldCta from the first row keeps the first pass from closing an empty group.
            OldCta = IV.KField(1)
            Do
                ' A group closes when the account changes or the table ends. Example with
                ' threshold 3000: rows A 2000, A 1500 and B 100 give A a total of 3500, which is
                ' written; B stays at "0".
                If IV.Eof OrElse OldCta <> IV.KField(1) Then
                    If TotalAcum > Operacion Then
                        PC.SeekKey(OldCta)
                        ' A BookMark of 0 after SeekKey means the account has no DATOS row, so one
                        ' is added with its title from PLANC field 2, or empty if PLANC lacks it.
                        If PC.BookMark = 0 Then
                            PD.SeekKey(OldCta)
                            If PD.BookMark Then
                                Temp = PD.KField(2)
                            Else
                                Temp = ""
                            End If
                            PC.AddNew()
                            PC.KField(1) = OldCta
                            PC.KField(2) = Temp
                            PC.KField(9) = CStr(TotalAcum)
                            PC.Update()
                        Else
                            PC.Edit()
                            PC.KField(9) = CStr(TotalAcum)
                            PC.Update()
                        End If
                    End If
                    ' Leaves only after the last group has been written.
                    If IV.Eof Then Exit Do
                    OldCta = IV.KField(1)
                    TotalAcum = 0
                End If
                ' The row that opened a new group is added after the reset, so it counts toward
                ' its own account.
                TotalAcum = TotalAcum + IV.KField(6)
                IV.MoveNext()
            Loop
            PC.CloseDB()
            IV.CloseDB()
            PD.CloseDB()
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Lists PLANC accounts from value 0 to value 1 at the level in value 2, one line each: field
    ''' 6, account and title, tab-separated and ending in CRLF.
    ''' </summary>
    Public Function ComprobarAnalitica(ByVal m As Menu) As String
        Dim Data As NSFileControl4.NSFile
        Dim res As StringBuilder
        Data = New NSFileControl4.NSFile
        OpenTable(Data, m.Empresa, "PLANC")
        Data.Filter("CUENTA => " & m.GetValue(0) & " AND CUENTA <= " & m.GetValue(1) & " AND NIVEL = " & m.GetValue(2))
        Data.MoveFirst()
        res = New StringBuilder
        While Not Data.Eof
            res.Append(Data.KField(6) & vbTab & Data.KField(1) & vbTab & Data.KField(2) & vbCrLf)
            Data.MoveNext()
        End While
        Data.CloseDB()
        Return res.ToString
    End Function
    Public Function Present347(ByVal m As Menu) As String
        Dim Lista As New System.Text.StringBuilder
        Dim strFilter As String
        Dim Operacion As Double
        Dim DatosBase As NSFileControl4.NSFile
        Operacion = m.GetValue(0)
        DatosBase = New NSFileControl4.NSFile
        strFilter = m.GetValue(1)
        ' "*" lists every account. Otherwise the value is an account prefix, so "43" becomes
        ' "CUENTA Like 43* and ".
        If strFilter = "*" Then strFilter = "" Else strFilter = "CUENTA Like " & strFilter & "* and "
        OpenTable(DatosBase, m.Empresa, "DATOS")
        DatosBase.Filter(strFilter & "IMPORTE.347 > " & Operacion.ToString())
        DatosBase.Sort("CUENTA")
        DatosBase.MoveFirst()
        While Not DatosBase.Eof
            ' Columns are account, title, field 3 and the field 9 total; rows end with a bare CR.
            Lista.Append(DatosBase.KField(1) & vbTab & DatosBase.KField(2) & vbTab & DatosBase.KField(3) & vbTab & DatosBase.KField(9) & vbCr)
            DatosBase.MoveNext()
        End While
        DatosBase.CloseDB()
        ' The four column types pair in order with the four headings.
        Return Present("Informe 347", m.Empresa, Today.ToShortDateString, "Cuenta,Titulo,NIF,Importe", Lista.ToString, "0,0,0,3")
    End Function
    ''' <summary>
    ''' Saves each menu item whose key starts with "#" through PutTotal. Function 1005 first checks
    ''' that the structure lengths do not decrease.
    ''' </summary>
    Public Function GrabarConfig(ByVal m As Menu) As String
        Dim retorno As String
        If m.Funct = "1005" Then
            ' Verificar si las longitudes dadas son correctas
            If Not VerificarEstruturadePlan(m, 0, 4) Then
                Return "ERROR Verifique bien la estructura !"
            ElseIf m.GetValue(5) > m.GetValue(6) And m.GetValue(6) <> "0" Or m.GetValue(5) > m.GetValue(7) And m.GetValue(7) <> "0" Or m.GetValue(6) > m.GetValue(7) And m.GetValue(7) <> "0" Then
                Return "ERROR Verifique bien la estructura !"
            End If
        End If
        Try
            For i As Integer = 0 To m.Count - 1
                ' The "#" is stripped, so key "#Lineas" is stored as "Lineas"; other items are
                ' ignored.
                If Left(m.Items(i).Clave, 1) = "#" Then
                    PutTotal(Mid(m.Items(i).Clave, 2), m.Items(i).Value)
                End If
            Next
            retorno = "OK"
        Catch ex As Exception
            retorno = "ERROR " & ex.ToString
        End Try
        Return retorno
    End Function
    ''' <summary>
    ''' True when the name has none of the characters the platform forbids in file names, which
    ''' include the directory separator; Nothing also counts as valid.
    ''' </summary>
    Private Function NombreFicheroValido(ByVal Nombre As String) As Boolean
        Return Nombre Is Nothing OrElse Nombre.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0
    End Function
    ''' <summary>
    ''' Checks that values start to final never decrease, skipping any pair whose later value is
    ''' "0". With values 2, 4, 0, 6 and 8, pair 1-2 is skipped and pair 2-3 compares 0 with 6.
    ''' </summary>
    Private Function VerificarEstruturadePlan(ByVal m As Menu, ByVal start As Integer, ByVal final As Integer) As Boolean
        Dim i As Integer
        i = start
        For n As Integer = i To final - 1
            If m.GetValue(n + 1) <> "0" Then
                If m.GetValue(n) > m.GetValue(n + 1) Then Return False
            End If
        Next
        Return True
    End Function
#End Region
    ''' <summary>
    ''' Loads the "Lineas" setting once and caches it in u; empty gives 200, and Reset forces a
    ''' reload. An unknown setting returns "Lineas no existe", which CInt cannot convert.
    ''' </summary>
    Public Function MaxLineas(Optional ByVal Reset As Boolean = False) As Integer

        If u = 0 Or Reset Then
            Dim res As String = Me.GlobalConfig("Lineas")
            If res = "" Then
                u = 200
            Else
                u = CInt(res)
            End If
        End If
        Return u
    End Function
    Public Function Recalculo(m As Menu) As String
        Return Recalculo(m.Empresa, m.GetValue(0), m.GetValue(1))
    End Function
    ''' <summary>
    ''' Passes the work to Main1.Recalculo2 along with the company data directory.
    ''' </summary>
    Public Function Recalculo(Empresa As String, Canal As String, CtaAnalitica As String) As String
        Return Main1.Recalculo2(Empresa, Canal, CtaAnalitica, DatosDir(""))
    End Function
    ''' <summary>
    ''' Adds the config directory and current user to the caller's arguments before calling
    ''' NSMenus.Present3.
    ''' </summary>
    Public Function Present(header As String, Empresa As String, Fecha As String, ListHeadings As String, Datos As String, ColType As String, Optional Salida As String = "", Optional ByVal TipoUser As String = "00") As String
        Return NSMenus.Present3(header, Empresa, Fecha, ListHeadings, Datos, ColType, ConfigDir(), Usuario, Salida, TipoUser)
    End Function
    ''' <summary>
    ''' Default property, so obj("Lineas") reads a setting. Each setting sits at a fixed offset and
    ''' length from SharedSubs.GetOffsets in GLOBAL&lt;user&gt;.NSF; user "00" maps to "00000" and
    ''' an empty user to Usuario.
    ''' </summary>
    Default Public Property GlobalConfig(Setting As String, Optional User As String = "") As String
        Get
            Dim off As SharedSubs.FileOffsets
            Dim Ret As String
            If User = "00" Then User = "00000"
            If User = "" Then User = Usuario
            Dim CfgDir As String = ConfigDir()
            Dim FileName As String = CfgDir & "GLOBAL" & User & ".NSF"
            ' For user "00012" the files are GLOBAL00012.NSF, then GLOBAL12.NSF, then GLOBAL.NSF;
            ' FixConfig copies the first one found into the per-user file.
            Dim FileName2 As String = CfgDir & "GLOBAL" & Right(User, 2) & ".NSF"
            Dim OldFile As String = CfgDir & "GLOBAL.NSF"
            FixConfig(FileName, FileName2, OldFile) 'Aseguramos la existencia del fichero
            off = SharedSubs.GetOffsets(Setting)
            ' An offset or length of 0 marks an unknown setting, which the getter reports as
            ' "<Setting> no existe" and the setter ignores.
            If off.Length = 0 Or off.Offset = 0 Then
                Ret = Setting & " no existe"
            Else
                Dim SettingValue As String = Space(off.Length)
                Dim H As Integer = FreeFile()
                FileOpen(H, FileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                ' In Binary mode FileGet reads Len(SettingValue) bytes at the 1-based offset, so
                ' the buffer is pre-sized to the field length.
                FileGet(H, SettingValue, off.Offset)
                FileClose(H)
                ' NUL bytes from never-written parts of the file are dropped before trimming.
                SettingValue = SettingValue.Replace(Chr(0), "")
                Ret = SettingValue.Trim
            End If
            Return Ret
        End Get
        Set(value As String)
            If User = "00" Then User = "00000"
            If User = "" Then User = Usuario
            Dim off As SharedSubs.FileOffsets = SharedSubs.GetOffsets(Setting)
            If off.Length = 0 Or off.Offset = 0 Then Return
            Dim CfgDir As String = ConfigDir()
            Dim FileName As String = CfgDir & "GLOBAL" & User & ".NSF"
            Dim FileName2 As String = CfgDir & "GLOBAL" & Right(User, 2) & ".NSF"
            Dim OldFile As String = CfgDir & "GLOBAL.NSF"
            FixConfig(FileName, FileName2, OldFile) 'Aseguramos la existencia del fichero
            ' The value is padded or cut to exactly the field length so neighbouring settings are
            ' not overwritten. With length 5, "12" becomes "12   " and "1234567" becomes "12345".
            Dim SettingValue As String = Left(value.PadRight(off.Length), off.Length)
            Dim F As Integer = FreeFile()
            FileOpen(F, FileName, OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
            FilePut(F, SettingValue, off.Offset)
            FileClose(F)
        End Set
    End Property
    ''' <summary>
    ''' Creates the config directory if needed and seeds a missing per-user file from the
    ''' two-character file, or from the shared file; an existing file is left untouched.
    ''' </summary>
    Private Sub FixConfig(ConfigFile As String, ConfigFile2 As String, OldConfigFile As String)
        If Not IO.Directory.Exists(ConfigDir) Then IO.Directory.CreateDirectory(ConfigDir)
        If Not IO.File.Exists(ConfigFile) Then
            If IO.File.Exists(ConfigFile2) Then
                IO.File.Copy(ConfigFile2, ConfigFile)
            ElseIf IO.File.Exists(OldConfigFile) Then
                IO.File.Copy(OldConfigFile, ConfigFile)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Months before the opening month MesApertura belong to the next calendar year. With
    ''' MesApertura 7, month 3 gives Año plus one, while month 9 or 0 gives Año.
    ''' </summary>
    Public Function RightYear(Optional ByVal Month As Integer = 0) As String
        Dim Reg, M As Integer
        Reg = Month
        M = CInt(MesApertura)
        If Reg = 0 Then
            RightYear = Año
        ElseIf Reg < M Then
            RightYear = CStr(CInt(Año) + 1)
        Else
            RightYear = Año
        End If
    End Function
    ''' <summary>
    ''' Reads the saved record list from F&lt;last 4 of user&gt;xx.nsf. The text must split into
    ''' exactly two "|" parts, and the second is a comma list, so "x|5,7,9" gives 5, 7, 9.
    ''' Non-numeric entries are skipped, and a missing file gives an empty list.
    ''' </summary>
    Private Function GetRegs() As List(Of Integer)
        Dim aList As New List(Of Integer)
        Dim p As String
        p = DatosDir("") & "F" & Right(Usuario, 4) & "xx.nsf"
        If IO.File.Exists(p) Then
            Dim str As String = IO.File.ReadAllText(p)
            Dim Pts() As String = str.Split("|")
            If Pts.GetUpperBound(0) = 1 Then
                Dim Regs() As String = Pts(1).Split(",")
                For Each r As String In Regs
                    If IsNumeric(r) Then aList.Add(CInt(r))
                Next
            End If
        End If

        Return aList
    End Function
    ''' <summary>
    ''' The first character of FeAsto is a direction ("C", "P" or another letter), and the text
    ''' after it splits on "|" into a selector p(0). The result is a diario listing or a "MSG" or
    ''' "ERROR" text.
    ''' </summary>
    Private Function GetPrevioAsiento(ByVal Empresa As String, FeAsto As String) As String
        Dim Regs As List(Of Integer)
        Dim Extra As New NSFileControl4.NSFile
        Regs = GetRegs()
        ' With no saved list, the latest entries are shown instead.
        If Regs.Count < 1 Then
            Return UltimosApuntes(Empresa, True)
        End If
        Dim p() As String = FeAsto.Substring(1).Split("|")
        If FeAsto.StartsWith("C") Then
            Return GetDatosDiario3("6", Empresa, Regs, p(0), True, True, False, 0, 0, 0, True, "Último Filtro", True)
        Else
            Dim Index As Integer = 1
            Dim MaxRecs As Integer = 100
            Try
                Select Case p(0)
                    Case "-1"
                        Return GetDatosDiario3("6", Empresa, Regs, p(0), True, True, False, 0, 0, 0, True, "Último Filtro", True)
                    Case "ZZZZZZ"
                        Return UltimosApuntes(Empresa, True)
                    ' Selector "0" pages by record number: "P" loads the records ending just
                    ' before the first saved one, and any other direction loads those starting
                    ' after the last.
                    Case "0"
                        Dim Reg As Integer = 0
                        If FeAsto.StartsWith("P") Then
                            If Regs(0) = 1 Then
                                Return "MSGNo hay apuntes contables"
                            Else
                                Reg = Regs(0) - 1
                                Return LoadApuntes(Empresa, Reg, True, False)
                            End If
                        Else
                            Reg = Regs(Regs.Count - 1) + 1
                            Return (LoadApuntes(Empresa, Reg, True, True))
                        End If
                    Case Else
                        ' Any other selector is an index number, defaulting to 1, used to walk the
                        ' Extra table in key order.
                        If IsNumeric(p(0)) Then
                            Index = CInt(p(0))
                        End If
                        OpenTable(Extra, EmpName, "Extra")
                        If Extra.RecordCount = 0 Or FeAsto = "PZZZZZZ" Or FeAsto = "SZZZZZZ" Then
                            Extra.CloseDB()
                            Return "MSGNo hay apuntes contables"
                        End If
                        Dim reads As Integer = 0
                        If FeAsto.StartsWith("P") Then 'buscar hacia atrás
                            ' TE refers to the same object as Extra, so SetIndex's positioning
                            ' carries into this walk.
                            Dim TE As NSFileControl4.NSFile = Extra
                            SetIndex(Index, Extra, Regs(0), False)
                            Regs.Clear()
                            While Not TE.Bof
                                reads += 1
                                If reads > MaxRecs Then Exit While
                                ' Inserting at the front keeps the bookmarks ascending while
                                ' walking backward; at most MaxRecs (100) are collected.
                                Regs.Insert(0, TE.BookMark)
                                TE.MovePrevious()
                            End While
                        Else
                            Dim TE As NSFileControl4.NSFile = Extra
                            SetIndex(Index, Extra, Regs(Regs.Count - 1), True)
                            Regs.Clear()
                            While Not TE.Eof
                                reads += 1
                                If reads > MaxRecs Then Exit While
                                Regs.Add(TE.BookMark)
                                TE.MoveNext()
                            End While
                        End If
                        If Regs.Count = 0 Then Return "MSGNo hay apuntes contables"
                        Return GetDatosDiario3("6", Empresa, Regs, p(0), True, True, False, 0, 0, 0, True, "Últimos Apuntes", True)
                End Select
            Catch ex As Exception
                Return "ERROR " & ex.Message
            Finally
                Extra.CloseDB()
            End Try
        End If

    End Function
    ''' <summary>
    ''' Puts Extra on record Reg, reads that record's key fields for the chosen index, switches to
    ''' the index and seeks the first (backward) or last (forward) record with that key. It then
    ''' steps in the travel direction.
    ''' </summary>
    Public Sub SetIndex(ByVal Index As Integer, ByVal Extra As NSFileControl4.NSFile, ByVal Reg As Integer, ByVal Forward As Boolean)
        Extra.BookMark = Reg
        Dim Ks() As String = {}
        ' Row n lists the KField numbers compared for index n, with 0 meaning unused; row 2 is
        ' fields 2, 1 and 3, matching Ks for Case 2.
        Dim KsList(,) As Integer = {{0, 0, 0}, {1, 3, 0}, {2, 1, 3}, {3, 1, 0}, {22, 0, 0}}
        Select Case Index
            Case 1
                Ks = {Extra.KField(1), Extra.KField(3)}
            Case 2
                Ks = {Extra.KField(2), Extra.KField(1), Extra.KField(3)}
            Case 3
                Ks = {Extra.KField(3), Extra.KField(1)}
            Case 4
                Ks = {Extra.KField(22)}
        End Select
        Extra.Index = Index
        If Forward Then
            Extra.SeekKey(Ks, NSFileControl4.NSFile.SeekEnum.adSeekLastEQ)
        Else
            Extra.SeekKey(Ks, NSFileControl4.NSFile.SeekEnum.adseekfirsteq)
        End If
        Dim Found As Boolean = False
        ' Stops one step past Reg once it has been seen, at either end of the file, or as soon as
        ' a key field differs from Ks. The caller's walk therefore begins just beyond Reg.
        While True
            If Extra.BookMark = Reg Then Found = True
            If Forward Then
                Extra.MoveNext()
            Else
                Extra.MovePrevious()
            End If
            If Found Or Extra.Eof Or Extra.Bof Then Exit While
            For n As Integer = 0 To 2
                If KsList(Index, n) <> 0 Then
                    If Ks(n) <> Extra.KField(KsList(Index, n)) Then GoTo Salida
                End If
            Next
        End While
Salida:
    End Sub
    ''' <summary>
    ''' When the ORDENARFECHAASIENTO setting is "1" the latest entries come from UltimosApuntesFA;
    ''' otherwise from LoadApuntes starting at the end of the table.
    ''' </summary>
    Private Function UltimosApuntes(Empresa As String, ConClase As Boolean) As String
        If Me.GlobalConfig("ORDENARFECHAASIENTO", "") = "1" Then
            Return UltimosApuntesFA(Empresa, ConClase)
        Else
            Return LoadApuntes(Empresa, 999999999, ConClase, False)
        End If
    End Function
    ''' <summary>
    ''' Collects Extra bookmarks from Position forward or backward and hands them to
    ''' GetDatosDiario3. Errors come back as the exception message.
    ''' </summary>
    Private Function LoadApuntes(Empresa As String, Position As Integer, ConClase As Boolean, forward As Boolean) As String
        Dim Extra As New NSFileControl4.NSFile
        Dim Regs As New List(Of Integer)
        Dim Reads As Integer = 0
        Dim LastFecha As String = ""
        Try
            OpenTable(Extra, Empresa, "Extra")
            If Extra.RecordCount = 0 Then Return "MSGNo hay apuntes contables"
            ' The value 999999999, or anything past MaxRecords, starts from the last record and
            ' walks backward.
            If Position = 999999999 Or Position > Extra.MaxRecords Then
                Position = Extra.MaxRecords
                Do
                    Extra.BookMark = Position
                    ' Positions whose BookMark reads back as 0 are skipped without counting.
                    If Extra.BookMark > 0 Then
                        ' Once more than 100 records are collected, it stops only where field 3
                        ' changes, so records sharing that value are not split between pages.
                        If Reads > 100 And LastFecha <> Extra.KField(3) Then
                            Exit Do
                        End If
                        Regs.Insert(0, Extra.BookMark)
                        LastFecha = Extra.KField(3)
                        Reads += 1
                    End If
                    Position -= 1
                Loop While Position >= 1
                If Regs.Count = 0 Then Return "MSGNo hay apuntes contables"
            Else
                If forward Then
                    With Extra
                        Do
                            .BookMark = Position
                            If .BookMark > 0 Then
                                Reads += 1
                                ' Here Reads is incremented before the test, so record 101 is kept
                                ' only if its field 3 matches record 100's.
                                If Reads > 100 And LastFecha <> .KField(3) Then
                                    Exit Do
                                End If
                                Regs.Add(.BookMark)
                                LastFecha = .KField(3)
                            End If
                            Position += 1
                        Loop While Position <= Extra.MaxRecords
                    End With
                Else
                    With Extra
                        Do
                            .BookMark = Position
                            If .BookMark > 0 Then
                                Reads += 1
                                If Reads > 100 And LastFecha <> .KField(3) Then
                                    Exit Do
                                End If
                                Regs.Insert(0, Extra.BookMark)
                                LastFecha = .KField(3)
                            End If
                            Position -= 1
                        Loop While Position >= 1
                    End With
                End If
            End If
        Catch EX As Exception
            Return EX.Message
        Finally
            Extra.CloseDB()
        End Try

        ' The bookmarks stay in ascending record order in every branch before they are listed.
        Return GetDatosDiario3("6", Empresa, Regs, 0, True, True, False, 0, 0, 0, True, "Últimos Apuntes", ConClase)
    End Function

End Class
