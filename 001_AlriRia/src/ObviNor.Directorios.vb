Partial Friend Class ObviNor


    Public Function UserDir() As String
        Dim ret As String


        If LocalIp Then
            Dim Pr As String = MainMenu.SharedSubs.ReadReg("Datos_Dir", "Settings", "", "SelvoRio")
            Pr = Pr.Substring(0, Pr.Length - 1)
            ret = Pr.Substring(0, InStrRev(Pr, "\"))

        Else
            ret = RootDir() & Left(ID, 2) & "\" & Mid(ID, 3, 2) & "\" & Mid(ID, 5, 2) & "\"
        End If

        Return ret

    End Function


    Public Function ListarPlantillasRegistroMercantil() As String
        Try


            Dim vbaPath As String = VBADir(True)


            If Not IO.Directory.Exists(vbaPath) Then
                IO.Directory.CreateDirectory(vbaPath)

            End If


            ' Buscar archivos:
            Dim archivos As New List(Of String)()


            For Each fi In New IO.DirectoryInfo(vbaPath).GetFiles("*.xls*")

                ' Filtro extensión (por si acaso):
                If fi.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) OrElse fi.Extension.Equals(".xlsx", StringComparison.OrdinalIgnoreCase) Then
                    archivos.Add(fi.Name)
                End If
            Next

            ' Ordenar por nombre de archivo.
            archivos.Sort(StringComparer.OrdinalIgnoreCase)


            Return String.Join(vbCrLf, archivos)

        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try

    End Function



    Public Function VBADir(Optional ByVal Compartido As Boolean = False) As String
        Dim ret As String

        If Compartido Then
            ret = AppPath & "\VBA\"

        Else
            If LocalIp Then
                ret = MainMenu.SharedSubs.ReadReg("VBA_Dir", "Settings", "", "SelvoRio")
            Else
                ret = UserDir() & "VBA\"

            End If
        End If

        Return ret
    End Function


    Public Function TempDir() As String
        Dim ret As String = ""


        If LocalIp Then
            ret = AppPath & "\Temp\"
        Else
            ret = UserDir() & "Temp\"

        End If

        Return ret
    End Function



    Public Function DatosDir(Optional OptionalDir As String = "") As String

        Dim rPath As String

        If WSDatosDir <> "" Then
            rPath = WSDatosDir
            Return rPath
        End If

        Dim DatosSub As String = Trim(Me("DATOSDIR" & Usuario, "00"))
        If DatosSub.EndsWith("no existe") Then
            DatosSub = ""
        End If
        If OptionalDir <> "" Then DatosSub = OptionalDir

        Dim RDatosDir As String = DatosRaiz()
        If DatosSub = "" And RDatosDir.ToUpper.EndsWith("DATOS\DATOS\") Then
            rPath = RDatosDir
            '"Provincia\Municipio\Nombre\Datos\ + 1 BASEDIR" 
        ElseIf DatosSub = "DATOS" Then
            If RDatosDir.EndsWith("DATOS\") Then
                rPath = RDatosDir & "DATOS\"
            Else
                rPath = RDatosDir
            End If
        Else
            rPath = DatosRaiz() & DatosSub & "\"

        End If


        Return rPath

    End Function

    Public Function DatosRaiz(Optional OptionalDir As String = "") As String

        Dim BaseDir = ""
        Select Case TipoUser
            Case "01", "02"
                BaseDir = Trim(Me("BASEDIR" & Usuario, "00"))
        End Select


        If BaseDir.EndsWith("no existe") Or BaseDir = "" Then
            Return UserDir() & "DATOS\"
        Else
            Return UserDir() & "DATOS\" & BaseDir & "\"
        End If

    End Function

    Public Function GlobalDataDir(Optional OptionalDir As String = "") As String

        Dim rPath As String = UserDir() & "Global\"

        If LocalIp Then
            rPath = MainMenu.SharedSubs.ReadReg("GLOBAL_DIR", "Settings", "", "SelvoRio")


        Else
            If Not IO.Directory.Exists(rPath) Then IO.Directory.CreateDirectory(rPath)

        End If


        Return rPath

    End Function


    Public Function SIIXMLDataDir(Optional OptionalDir As String = "") As String

        Dim rPath As String = UserDir() & "SII\"

        If LocalIp Then
            'Before the GlobalDataDir would have been the /Conta.net/sii referrer in The StSettings... 
            'Now should be the subfolder of the datadir per id

            rPath = MainMenu.SharedSubs.ReadReg("CLSII", "", UserDir() & "SII\", "SII")


        Else
            If Not IO.Directory.Exists(rPath) Then IO.Directory.CreateDirectory(rPath)

        End If


        Return rPath

    End Function


    Public Function M347Dir(Optional OptionalDir As String = "") As String
        Dim rPath As String = UserDir() & "347\"

        If LocalIp Then
            rPath = MainMenu.SharedSubs.ReadReg("Datos_Dir", "Settings", "", "SelvoRio")


        Else
            If Not IO.Directory.Exists(rPath) Then IO.Directory.CreateDirectory(rPath)

        End If


        Return rPath


    End Function

    Public Function Q43Dir(Optional OptionalDir As String = "") As String
        Dim rPath As String = ""
        Dim PRoot As String = ""

        Dim DatosSub As String = Trim(Me("DATOSDIR" & Usuario, "00"))
        If DatosSub.EndsWith("no existe") Then
            DatosSub = "DATOS"
        End If
        If OptionalDir <> "" Then DatosSub = OptionalDir

        If LocalIp Then
            PRoot = MainMenu.SharedSubs.ReadReg("Datos_Dir", "Settings", "", "SelvoRio")
            If PRoot.EndsWith("\") Then PRoot = PRoot.Substring(0, PRoot.Length - 1)
            PRoot = PRoot.Substring(0, InStrRev(PRoot, "\")) & "Q43\"

            If DatosSub = "" Or DatosSub = "DATOS" Then
                rPath = PRoot & "DATOS\"
            Else
                rPath = PRoot & DatosSub & "\"
            End If
        Else
            If DatosSub = "" Or DatosSub = "DATOS" Then
                DatosSub = UserDir() & "Q43\Datos\"
            Else
                If Asc(DatosSub) < 32 Then
                    DatosSub = UserDir() & "Q43\Datos\"
                Else
                    DatosSub = UserDir() & "Q43\" & DatosSub & "\"
                End If

            End If

            rPath = DatosSub

        End If

        If Not IO.Directory.Exists(rPath) Then IO.Directory.CreateDirectory(rPath)

        Return rPath
    End Function

    Public Function BackUpDir() As String

        Return Trim(UserDir() & "BACKUP\" & Me("DATOSDIR" & Usuario, "00")) & "\"

    End Function

    Public Function DatosBaseDir() As String
        Dim ret As String

        If LocalIp Then
            ret = MainMenu.SharedSubs.ReadReg("Datos_Dir", "Settings", "", "SelvoRio")
        Else
            ret = UserDir() & "DATOS\"

        End If

        Return ret
    End Function

    Public Function ModeloDir() As String

        Dim ret As String

        If LocalIp Then
            ret = MainMenu.SharedSubs.ReadReg("modelo_dir", "Settings", "", "SelvoRio")
        Else
            ret = UserDir() & "Modelo\"

        End If

        Return ret

    End Function

    Public Function Image2Dir() As String
        Dim emp As String = EmpName.Substring(0, EmpName.LastIndexOf("."))

        Return emp & "\Images\"
    End Function

    Public Function CommonDir() As String
        If Not IO.Directory.Exists(RootDir() & "Default\") Then IO.Directory.CreateDirectory(RootDir() & "Default\")
        Return RootDir() & "Default\"
    End Function
    Public Function ConfigDir() As String
        Dim Ret As String

        If LocalIp Then
            Ret = MainMenu.SharedSubs.ReadReg("con_dir", "Settings", "", "SelvoRio")
        Else
            Ret = UserDir() & "Config\"

        End If

        Return Ret
    End Function

    Public Function DownLoadDir() As String
        Return "Downloads"
    End Function


    Public Function UpLoadDir() As String
        Return AppPath & "\Uploads\"
    End Function

    Public Function UpLoadDirExcel() As String
        Return AppPath & "\Uploads\Excel\"
    End Function
    Public Function Imagedir() As String
        Return AppPath & "\images\"
    End Function

    Public Function BalDir() As String

        Dim ret As String

        If LocalIp Then
            ret = MainMenu.SharedSubs.ReadReg("BE_DIR", "Settings", "", "SelvoRio")
        Else
            ret = UserDir() & "Balances\"

        End If

        Return ret
    End Function


    Private Function GrabarComoApertura(ByVal m As Menu, ByVal NombreEmpresa As String) As String
        Try

            Dim DirDatos As String
            Dim DirDatosTo As String

            DirDatos = DatosDir()
            DirDatosTo = DatosDir()

            Dim From2 = NombreEmpresa

            Dim From1 = m.Empresa
            Dim FromPath As String = DirDatos & m.Empresa & ".nst"

            Dim FromPath2 As String

            'MAKE Short Name


            Dim aa As String = GetTotal("año", From1)

            Dim año As String = Format(Val(aa) + 1, "00")

            If InStr(From2, aa) <> 0 Then
                From2 = Replace(From2, aa, año)
            Else
                From2 = From2 & " 20" & año
            End If

            Do While IO.File.Exists(DirDatos & From2 & ".nst")
                From2 = From2 & "-1"

            Loop


            'GET EMPRESAS WITHOUT PASS
            FromPath2 = DirDatos & From2 & ".nst"
            If Not RutaDentroDe(DirDatos, FromPath) OrElse Not RutaDentroDe(DirDatos, FromPath2) Then
                Return "ERROR: Nombre de empresa no válido"
            End If
            Dim NumEmp As String = CheckAvailable(From2, DatosDir())

            If NumEmp.StartsWith("Error") Then
                Return NumEmp
            End If
            If Not IsNumeric(NumEmp) Then
                Return NumEmp
            End If

            Dim To1 As String = Space(2)

            Dim ff As Integer = FreeFile()
            FileOpen(ff, FromPath, OpenMode.Binary)
            FileGet(ff, To1, 1, False)
            FileClose(ff)


            ' Copiar ficheros extra
            Dim Quitar As String = Dir(DirDatos & "?????" & To1 & ".*")
            'Uses files without pass
            Do Until Len(Quitar) = 0
                Dim ToFich As String = Quitar
                If InStr(ToFich.ToUpper, "EXTRA") = 0 And InStr(ToFich.ToUpper, "IVA01") = 0 Then
                    Mid$(ToFich, 6, 2) = NumEmp
                    FileCopy(DirDatos & Quitar, DirDatosTo & ToFich)

                End If
                Quitar = Dir()

            Loop

            FileCopy(FromPath, FromPath2)

            ff = FreeFile()
            FileOpen(ff, FromPath2, OpenMode.Binary)
            FilePut(ff, NumEmp, 1, False)
            FileClose(ff)


            EmpName = FromPath2
            PutTotal("AÑO", año)
            EmpName = FromPath


            Return From2

        Catch ex As Exception
            Return "ERROR:Se produjo el siguiente error: " & ex.ToString
        End Try
    End Function


    Private Function GrabarComo(ByVal m As Menu) As String
        Try
            Dim DirDatos As String
            Dim DirDatosTo As String

            DirDatos = DatosDir()
            DirDatosTo = DatosDir()

            Dim From2 = m.GetValue(0)

            Dim FromPath As String = DirDatos & m.Empresa & ".nst"

            Dim FromPath2 As String

            'MAKE Short Name

            Do While IO.File.Exists(DirDatos & From2 & ".nst")
                From2 = From2 & "-1"

            Loop


            'GET EMPRESAS WITHOUT PASS
            FromPath2 = DirDatos & From2 & ".nst"
            If Not RutaDentroDe(DirDatos, FromPath) OrElse Not RutaDentroDe(DirDatos, FromPath2) Then
                Return "ERROR: Nombre de empresa no válido"
            End If
            Dim NumEmp As String = CheckAvailable(From2, DatosDir())

            If NumEmp.StartsWith("Error") Then
                Return NumEmp
            End If
            If Not IsNumeric(NumEmp) Then
                Return NumEmp
            End If

            Dim To1 As String = Space(2)

            Dim ff As Integer = FreeFile()
            FileOpen(ff, FromPath, OpenMode.Binary)
            FileGet(ff, To1, 1, False)
            FileClose(ff)


            ' Copiar ficheros extra
            Dim Quitar As String = Dir(DirDatos & "?????" & To1 & ".*")
            'Uses files without pass
            Do Until Len(Quitar) = 0
                Dim ToFich As String = Quitar
                Mid$(ToFich, 6, 2) = NumEmp
                FileCopy(DirDatos & Quitar, DirDatosTo & ToFich)
                Quitar = Dir()

            Loop

            FileCopy(FromPath, FromPath2)

            ff = FreeFile()
            FileOpen(ff, FromPath2, OpenMode.Binary)
            FilePut(ff, NumEmp, 1, False)
            FileClose(ff)

            Return From2

        Catch ex As Exception
            Return "ERROR:Se produjo el siguiente error: " & ex.ToString
        End Try

    End Function


    Private Function Renombrar(ByVal m As Menu) As String
        Try
            Dim nombre As String = DatosDir() & m.GetValue(0) & ".nst"
            Dim actual As String = DatosDir() & m.Empresa & ".nst"

            If Not RutaDentroDe(DatosDir(), nombre) OrElse Not RutaDentroDe(DatosDir(), actual) Then
                Return "ERROR: Nombre de empresa no válido"
            End If

            If IO.File.Exists(nombre) Then
                Return "ERROR: Empresa ya existe"
            End If
            FileSystem.Rename(actual, nombre)
            Return m.GetValue(0)
        Catch ex As Exception
            Return "ERROR: " & ex.ToString
        End Try

    End Function

    Private Function Mover(ByVal m As Menu) As String
        Dim DirDest As String
        Dim DirFrom As String
        Dim NombreEmpresa As String
        Dim NumEmp As String
        Dim Pto As Integer = 0
        Try


            DirFrom = DatosDir()
            DirDest = DatosDir(m.GetValue(0))
            NombreEmpresa = DirFrom & m.Empresa & ".nst"
            If DirFrom.ToUpper = DirDest.ToUpper Then
                Return "ERROR No se puede mover a la misma carpeta"
            End If

            If Not RutaDentroDe(DatosRaiz(), DirDest) OrElse Not RutaDentroDe(DirFrom, NombreEmpresa) OrElse Not RutaDentroDe(DirDest, DirDest & m.Empresa & ".nst") Then
                Return "ERROR: Nombre de empresa o carpeta no válido"
            End If


            NumEmp = CheckAvailable(m.Empresa, DirDest)

            If NumEmp.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) OrElse Not IsNumeric(NumEmp) Then
                Return NumEmp
            End If


            Dim NewName = DirDest & m.Empresa & ".nst"


            ' BUSCAR FICHEROS Conta.net\EmpresasNumeros\balance

            Dim To1 As String = Space(2)

            Dim FromFich As String
            Dim ToFich As String


            Dim ff As Integer = FreeFile()
            Pto = 1
            FileOpen(ff, NombreEmpresa, OpenMode.Binary)
            FileGet(ff, To1, 1, False)
            FileClose(ff)

            'Uses files with pass
            Dim Quitar As String = Dir(DirFrom & "?????" & To1 & ".*")

            Do While Len(Quitar) > 0
                Pto += 1
                ToFich = Quitar
                Mid$(ToFich, 6, 2) = NumEmp
                IO.File.Move(DirFrom & Quitar, DirDest & ToFich)

                Quitar = Dir()
            Loop

            Pto = 1000
            IO.File.Move(NombreEmpresa, NewName)
            Pto = 1001
            ff = FreeFile()
            FileOpen(ff, NewName, OpenMode.Binary)
            Pto = 1002
            FilePut(ff, NumEmp, 1, False)
            FileClose(ff)
            Pto = 1003

        Catch ex As Exception
            FileClose()
            Return "ERROR: " & ex.ToString & "<BR>ErrPoint: " & Pto
        End Try

        Return ""


    End Function

    Public Function BorrarEmpresa(ByVal m As Menu) As String
        If m.GetOption = 2 Then
            Return "ERROR Debe marcar SI para borrar la empresa"
        End If

        Dim empresa As String = DatosDir() & m.Empresa & ".nst"

        Try
            If Not RutaDentroDe(DatosDir(), empresa) Then
                Return "ERROR: Nombre de empresa no válido"
            End If
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try

        Return Me.BorrarEmpresa(empresa)
    End Function

    Private Function RutaDentroDe(ByVal Carpeta As String, ByVal Ruta As String) As Boolean
        Dim baseFull As String = IO.Path.GetFullPath(Carpeta)
        If Not baseFull.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then baseFull &= IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(Ruta).StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function BorrarEmpresa(ByVal Empresa As String) As String

        Dim Id As String = Space(2)


        Dim fromFichero As Integer = FreeFile()
        Try


            'En Empresa tiene que ser el path completo +.nst
            FileOpen(fromFichero, Empresa, OpenMode.Binary)

            FileGet(fromFichero, Id, 1, False)

            FileClose(fromFichero)

            If Val(Id) <> 0 Then
                'Borrar resto de ficheros
                Dim archivos As String() = IO.Directory.GetFiles(Me.DatosDir, "?????" & Id & ".*", IO.SearchOption.TopDirectoryOnly)

                For Each a In archivos
                    IO.File.Delete(a)

                Next
            End If
            IO.File.Delete(Empresa)

            Dim path As String = Empresa.Substring(Empresa.LastIndexOf("\") + 1)
            path = Me.DatosDir() & Left(path, path.Length - 4)
            If IO.Directory.Exists(path) Then
                IO.Directory.Delete(path, True)

            End If
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try


        Return ""
    End Function


    Public Function GetTotal(ByVal Clave As String, Optional NombreEmpresa As String = "") As String
        Dim total As String = ""
        Dim nombre_empresa As String = ""

        If NombreEmpresa <> "" Then
            nombre_empresa = DatosDir() & NombreEmpresa

            If UCase(Right(nombre_empresa, 4)) <> ".NST" Then nombre_empresa = nombre_empresa & ".nst"

        Else
            If EmpName = "" Then
                Err.Raise(50500, , "El nombre de la empresa no está asignada")
            Else
                nombre_empresa = EmpName
            End If
        End If
        If Not IO.File.Exists(nombre_empresa) Then Err.Raise(50500, , "La empresa no existe")
        Dim ff As IO.FileStream = Nothing
        Try


            Dim encoding1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

            Dim tvalue As TOffsets = GetTvalues(Clave)

            If tvalue.Offset = 0 Then
                total = GET_TOTAL(Clave, nombre_empresa)
                Return total
            End If
            ff = New IO.FileStream(nombre_empresa, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim binr As New IO.BinaryReader(ff)


            binr.ReadBytes(tvalue.Offset - 1)
            Select Case tvalue.Type
                Case 0, 8
                    total = encoding1.GetString(binr.ReadBytes(tvalue.Length))
                    If total.Length > 0 Then
                        If Asc(total) < 32 Then
                            total = ""
                        End If
                    End If

                Case 5
                    total = CFECHA(encoding1.GetString(binr.ReadBytes(tvalue.Length)))
                Case 21
                    total = GetPass(encoding1.GetString(binr.ReadBytes(tvalue.Length)))

                Case 9
                    total = CStr(binr.ReadByte)
                Case 2
                    total = CStr(binr.ReadSingle)
                Case 3
                    total = CStr(RoundD(binr.ReadDouble, 2))
                Case 4
                    If tvalue.Length = 2 Then total = CStr(binr.ReadInt16) Else total = CStr(binr.ReadInt32)
                Case 1

                Case 6

                Case 7

            End Select


            ff.Close()

            Return total

        Catch ex As Exception
            If ff IsNot Nothing Then
                ff.Close()
            End If
            Return ""
        End Try
    End Function

    Private Function LEERTIPOSIVA(Optional Empresacn As String = "") As String
        Dim ReturnString As String
        ReturnString = "<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf & "<TIPOIVA>" & vbCrLf & LeerArchivoIva(Empresacn) & "</TIPOIVA>" & vbCrLf


        Return ReturnString
    End Function

    ''' <summary>
    ''' LeerArchivoIva devuelve directamente XML con los tipos impositivos.
    ''' </summary>
    Public Function LeerArchivoIva(Optional Empresacn As String = "") As String

        Dim empresa As String = LgVarios.ArchivoTiposdeiva(Empresacn, DatosDir, ConfigDir)

        Dim encoding1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        Dim str As New System.Text.StringBuilder

        Dim tipo As String
        Dim ffi As New IO.FileStream(empresa, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite)


        Dim binr As New IO.BinaryReader(ffi)

        Dim Iva, Rec As Single, I As Integer
        Dim p203 As String = ""
        Dim p204 As String = ""
        Do While True

            Try
                I = I + 1
                If I > 300 Then Exit Do
                tipo = encoding1.GetString(binr.ReadBytes(21))
                If Len(tipo) > 0 Then
                    tipo = Encode(tipo.Trim)
                    p203 = encoding1.GetString(binr.ReadBytes(2))
                    p204 = encoding1.GetString(binr.ReadBytes(2))
                    Iva = binr.ReadSingle
                    Rec = binr.ReadSingle
                End If
            Catch ex As Exception
                Exit Do
            End Try
            If Len(tipo) > 0 And Not tipo.Contains(vbNullChar) Then
                str.Append("<TIVA>" & "<IVA>")
                If Rec <> 0 Then
                    str.Append(GetTIVA(I) & tipo & " " & Format(Iva, "##0.00") & "+" & Format(Rec, "##0.00") & "=" & Format(Iva + Rec, "##0.00"))
                Else
                    str.Append(GetTIVA(I) & tipo & "=" & Format(Iva, "##0.00"))
                End If
                str.Append("</IVA>" & "</TIVA>" & vbCrLf)
            End If
        Loop

        ffi.Close()

        Return str.ToString

    End Function

    Public Function ClipTiposIva(ByVal Empresacn As String, Optional ParaEditar As String = "") As String

        Dim empresa As String = LgVarios.ArchivoTiposdeiva(Empresacn, DatosDir, ConfigDir)

        Dim encoding1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)


        Dim ReturnValue As New System.Text.StringBuilder

        Dim tipo As String
        Dim ff As New IO.FileStream(empresa, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite)

        Dim p203 As String
        Dim p204 As String
        Dim Iva, Rec As Single
        Dim binr As New IO.BinaryReader(ff)
        Dim line As Integer = 0
        Dim extra As String = ""
        Do While True
            Try


                If ff.Position = ff.Length Then Exit Do
                line += 1
                If line > 300 Then Exit Do
                tipo = encoding1.GetString(binr.ReadBytes(21))
                If tipo.Length > 0 Then
                    If Asc(tipo) = 0 Then
                        tipo = ""
                    End If
                End If
                p203 = encoding1.GetString(binr.ReadBytes(2))
                p204 = encoding1.GetString(binr.ReadBytes(2))
                Iva = binr.ReadSingle
                Rec = binr.ReadSingle


            Catch
                Exit Do
            End Try
            If line > 1 Then ReturnValue.Append(vbCr)

            extra = GetTIVA(line)
            Dim extraeditar As String = ""
            If ParaEditar = "X" Then
                extraeditar = vbTab & extra & "@~" & tipo.Trim & "@~" & NSFormat(Iva, "###,###,##0.00") & "@~" & NSFormat(Rec, "###,###,##0.00") & "@~" & Trim(p204) & "@~" & Trim(p203)
            End If
            If Len(Trim(tipo)) > 0 Then
                ReturnValue.Append(extra & vbTab & tipo.Trim & vbTab & NSFormat(Iva, "###,###,##0.00") & vbTab & NSFormat(Rec, "###,###,##0.00") & vbTab & Trim(p204) & vbTab & Trim(p203) & extraeditar)
            Else
                ReturnValue.Append(extra & vbTab & vbTab & NSFormat(0, "###,###,##0.00") & vbTab & NSFormat(0, "###,###,##0.00") & vbTab & "" & vbTab)
            End If

        Loop

        ff.Close()
        If ReturnValue.Length > 0 Then ReturnValue.Append(vbCr)

        For I = line + 1 To 300
            ReturnValue.Append(GetTIVA(I) & vbTab & vbTab & NSFormat(0, "###,###,##0.00") & vbTab & NSFormat(0, "###,###,##0.00") & vbCr)
        Next
        Return ReturnValue.ToString
    End Function


End Class
