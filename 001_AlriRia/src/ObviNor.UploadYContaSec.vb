Imports System.Data.SqlClient
Imports System.Text
Imports NSFileControl4
Imports AlriRia.Main2
Imports AlriRia.Main1
Imports System.IO
Imports System.IO.Compression
Imports AlriRia.ObviNor.simple_aes128_es
Imports Syncfusion.XlsIO
Imports System.Net

Partial Class ObviNor

    Private Function GetId(ByVal StrXml As String) As Boolean
        Dim Sesion As String
        ID = ""
        Sesion = GetXML(StrXml, "ID")
        If Sesion = "NO" Then Return True '//Para permitir la carga de la pagina de Login
        If Sesion = "" Then Return False
        Sesion = UnKripto(Sesion)
        ID = Left(Sesion, 6)
        TipoUser = Mid(Sesion, 7, 2)
        Usuario = Mid(Sesion, 9, 5)
        UserName = Mid(Sesion, 14) 'A veces se necesita tener en una variable el nombre entero
        'Extraemos el Browser
        Try
            Dim Bro() As String
            Bro = Split(GetXML(StrXml, "BROWSER"), vbTab)
            If UBound(Bro) = 1 Then
                Browser = Bro(0)
                BrowserVersion = Bro(1)
                If Browser = "MOBILE" Then Mobile = True
            End If
        Catch ex As Exception
            Return False
        End Try

        'Ahora si que si accedemos a los datos de la empresa la carpeta de las empresas
        Dim Datos As String
        Datos = GetXML(StrXml, "CARPETA")
        If Datos.Length > 0 Then
            WSDatosDir = DatosDir(Datos)
        End If

        'Ahora la ContaInfo
        EmpName = GetXML(StrXml, "EMPRESA")
        If EmpName.Trim <> "" Then
            Try
                EmpName = DatosDir("") + WebUtility.UrlDecode(EmpName) + ".nst"
            Catch ex As Exception
                EmpName = DatosDir("") + EmpName + ".nst"
            End Try

            If File.Exists(EmpName) = False Then Return True
            MesApertura = GetTotal("APERTURA", "")
            If MesApertura.Trim = "" Then
                PutTotal("APERTURA", "01")
                MesApertura = "01"
            End If
            Año = GetTotal("AÑO", "")
            If Not IsNumeric(Año) Then
                Año = Right(Now.ToShortDateString, 2)
                PutTotal("AÑO", Año)
            End If
            MaxAux = GetMaxAux(GetTotal("AUX", ""))
        End If
        Return True
    End Function
    Private Function GetXML(ByVal StrXML As String, ByVal Key As String) As String
        Dim LargoK As Integer
        Dim Start As Integer
        Dim Fin As Integer

        LargoK = Len(Key) + 2  '//Añadimos los "<" y ">"
        Start = InStr(StrXML, "<" & Key & ">")
        Fin = InStr(StrXML, "</" & Key & ">")
        If Start = 0 Or Fin = 0 Then
            GetXML = ""
        Else
            GetXML = Mid(StrXML, Start + LargoK, Fin - (Start + LargoK))

        End If
    End Function
    Private Function GetTipoUser(ByVal StrXml As String) As String
        Dim Sesion As String
        Dim inicio As Integer
        Dim Fin As Integer

        ID = ""
        inicio = InStr(StrXml, "<ID>")
        Fin = InStr(StrXml, "</ID>")

        If inicio = 0 Or Fin = 0 Then
            GetTipoUser = ""
            Exit Function
        End If

        Sesion = Trim(Mid(StrXml, inicio + 4, Fin - (inicio + 4)))
        Sesion = UnKripto(Sesion)
        GetTipoUser = Mid(Sesion, 7, 2)
    End Function

    Public Function UPLOAD(ByVal Archivo As String, ByVal DatosDir As String, ByVal KillFile As Boolean, Optional OverWrite As Boolean = False) As String
        Dim UploadDir As String
        UploadDir = Left(Archivo, InStrRev(Archivo, "\")) + ID + "\"
        Dim NumZip As String
        Dim NewName As String
        NewName = ""

        Try
            If Directory.Exists(UploadDir) Then
                Directory.Delete(UploadDir, True)
            End If

            Directory.CreateDirectory(UploadDir)
            'Si no existe la carpeta y hay que subir la empresa, la creamos
            If Directory.Exists(DatosDir) = False Then
                Directory.CreateDirectory(DatosDir)
            End If
        Catch ex As Exception

        End Try
        Try
            If Len(Dir(Archivo)) = 0 Then
                Return "ERROR:Archivo: " & Archivo & " no encontrado"
            End If

            Dim ErrorZip As String = SafeExtractZip(Archivo, UploadDir)
            If ErrorZip <> "" Then Return ErrorZip

            Dim NstName As String
            NstName = Dir(UploadDir & "*.nst")

            If NstName <> "" Then
                If OverWrite = True Then BorrarEmpresa(DatosDir & NstName)
                NumZip = NoStrict.GetNextNum(DatosDir, "")
                If Val(NumZip) = 0 Then
                    Err.Raise(50000, , "ERROR: No hay espacio para mas empresas")
                Else
                    NewName = Main2.GetNextName(DatosDir, NstName)
                    'Ahora debemos recodificar el archivo
                    Dim NFileIn As String
                    NFileIn = UploadDir & NstName
                    Dim HF As Integer
                    HF = FreeFile()
                    FileOpen(HF, NFileIn, OpenMode.Binary, OpenAccess.ReadWrite)
                    Dim Buff As String
                    Buff = Space(2)
                    FileGet(HF, Buff, 1)
                    FilePut(HF, NumZip, 1)
                    FileClose(HF)
                    FileCopy(NFileIn, DatosDir & NewName)
                    'Y copiamos los archivos de transferencias en la carpeta de datos, renumerados
                    'Puede que haya archivo EFECT + Empresa + ".ENLACE". Estos archivos se pueden renumerar
                    Dim F As String
                    F = Dir(UploadDir & "?????" & Buff & ".*")
                    Dim F2 As String
                    While Len(F) <> 0
                        F2 = F
                        Mid(F2, 6, 2) = NumZip
                        FileCopy(UploadDir & F, DatosDir & F2)
                        F = Dir()
                    End While
                    'Borramos los archivos DEL ZIP-0705
                    F = Dir(UploadDir & "*.*")
                    While Len(F) <> 0
                        System.IO.File.Delete(UploadDir & F)
                        F = Dir()
                    End While

                    ' A backup with the shared data (COPIASEGURIDAD's third flag) brings its global tables back.
                    If Directory.Exists(UploadDir & "Global") Then Main2.CopyDirectory(UploadDir & "Global", GlobalDataDir(), True)

                    'Ahora ya podemos meter los archivos de la copia en el directorio de la empresa
                    Dim LiStDirEmp As String
                    Dim LiStDirDest As String

                    LiStDirEmp = UploadDir & Left(NstName, NstName.Length - 4)
                    LiStDirDest = DatosDir & Left(NewName, NewName.Length - 4)

                    If Directory.Exists(LiStDirEmp) Then
                        Directory.Move(LiStDirEmp, LiStDirDest)
                        Directory.Delete(UploadDir, True)
                    End If

                    'Ya tenemos la empresa renumerada, copiada y los archivos de la copia copiados
                    If KillFile Then System.IO.File.Delete(Archivo)
                End If
                Return NewName.Substring(0, InStr(NewName.ToUpper, ".NST") - 1)
            Else
                Return "ERROR: No es una copia de seguridad válida"

            End If
        Catch ex As Exception
            Return "ERROR: " & ex.ToString
        End Try
    End Function

    Private Function EditarCuenta(ByVal m As Menu) As String
        Stop
        Dim NSF As NSFile
        NSF = New NSFile("", "", False)
        OpenTable(NSF, m.Empresa, "Planc")

        Dim Cta As String
        Dim Titulo As String
        Dim C As String

        Cta = Trim(Left$(m.Caption, InStr(m.Caption, " ")))
        Titulo = m.GetValue("Nuevo Titulo")
        C = ""
        NSF.SeekKey(Cta, NSFile.SeekEnum.adseekfirsteq)
        If NSF.BookMark = 0 Then
            C = "La cuenta " & Cta & " no existe"
        Else
            NSF.Edit()
            NSF.KField(2, 0) = Titulo
            NSF.Update()
            C = "OK"
        End If
        NSF.CloseDB()
        Return C
    End Function
    Private Function BorrarExtractos(ByVal m As Menu) As String
        If m.GetValue(1) <> "1" Then Return "Error: Debe marcar la casilla 'Confirmar' "
        Return BorrarExtractos(m.Empresa)
    End Function
    Private Function BorrarExtractos(ByVal Empresa As String) As String
        Dim Errores As String
        Errores = ""
        Try
            Dim Archivos() As String = New String() {"EXTRA", "IVA01", "ANALI", "EFECT", "RET01"}
            Dim Comun As String
            Comun = GetComun(Empresa)
            Dim DDD As String = DatosDir("")

            Dim F As String
            'Si es empresa en verifactu la borramos de la BB.DD y indexada
            If InStr(GET_TOTAL("Regimen", DatosDir("") & Empresa), "VERIFACTU") <> 0 Then
                Dim NSFFiles As New NSFile("", "", False)
                NSFFiles.OpenFile(DDD & "extra" & Comun & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
                NSFFiles.MoveFirst()
                'Borramos con WSEnlace para que borre del API y del indexado
                Dim WS As New WsEnlace(ConfigDir(), GlobalDataDir(""), DatosDir(""), EmpName)
                WS.AppPath = AppPath
                WS.Menu = Nothing
                WS.ID = ID
                WS.User = Usuario
                WS.UserName = UserName
                Dim sb As New System.Text.StringBuilder()
                While NSFFiles.EOF = False
                    If InStr(sb.ToString, NSFFiles.KFIELD(3, 0)) = 0 Then
                        sb.Append(NSFFiles.KFIELD(3, 0) & "|")
                        If NSFFiles.KFIELD(98, 0).Trim = "" Then
                            WS.BorrarAsiento(NSFFiles.KFIELD(3, 0) & "#" & NSFFiles.KFIELD(1, 0))
                        End If

                    End If
                    NSFFiles.MoveNext(True)
                End While
            Else

                'Borramos los indexados, si se utilizara
                Dim NsfIndex As New NSFile("", "", False)
                OpenTable(NsfIndex, Empresa, "PlanC")
                Main2.ZeroPlan(NsfIndex)
                NsfIndex.CloseDB()
                '@@ Borramos las tablas de la BB.DD
                For Each ComunBase As String In Archivos
                    F = DDD & ComunBase & Comun & ".nsd"
                    BorrarArchivo(F)
                Next
            End If
            PutTotal("CARGOSA", "0")
            PutTotal("ABONOSA", "0")
        Catch ex As Exception
            Errores += ex.Message
        End Try
        If Errores > "" Then
            Return "ERROR" & Errores
        Else
            Return "MSG Extractos Borrados"
        End If
    End Function
    Private Function BorradoSelectivoVerifactu() As String
        Return ""
    End Function
    Private Function BorrarArchivo(ByVal Archivo As String) As String
        Dim Nf As NSFile
        Try
            Nf = New NSFile(Archivo, System.Reflection.Assembly.GetExecutingAssembly, False)
            Nf.KillDB(True)
            Nf = New NSFile(Archivo, System.Reflection.Assembly.GetExecutingAssembly, False)
            Nf.CloseDB()

        Catch ex As Exception
            Return ex.Message
        End Try

        Return ""

    End Function
    Private Function Stats() As String
        Stats = ""
        Stats = GetTotal("AÑO", "") & "|"
        Stats &= GetTotal("CARGOSA", "") & "|"
        Stats &= GetTotal("ABONOSA", "") & "|"
        Stats &= GetTotal("COMUN", "") & "|"
    End Function
    Private Function RenumerarAsiento(ByVal m As Menu) As String
        'Quitamos los huecos
        '1 APuntes por asiento
        '2 Hay un hueco entre los apuntes por tanto hay que renumerar los apuntes. Cada apunte por asiento
        Dim Num As Integer
        Num = 0
        Dim Opt As Integer
        Opt = m.GetOption
        Dim Nasto As String
        Nasto = ""
        Dim Asto As String
        Asto = ""
        Dim NumAsto As String
        NumAsto = ""
        Dim Total As Double
        Total = 0
        Dim Extra As NSFile
        Extra = New NSFile("", "", False)
        Dim Analita As NSFile
        Analita = New NSFile("", "", False)
        Dim Efect As NSFile
        Efect = New NSFile("", "", False)
        Dim NanmeNewDocPdf As String
        NanmeNewDocPdf = ""
        Dim HaCambiado As Boolean
        HaCambiado = False
        Dim DirArchivar As String
        DirArchivar = DatosDir("") & m.Empresa & "\" & Format(Date.Now, "yyMMdd")

        Dim NameCompleto As String
        NameCompleto = ""
        Dim DirOldDoc3 As String
        DirOldDoc3 = ""

        If InStr(Main1.GET_TOTAL("Regimen", DatosDir("") + m.Empresa), "VERIFACTU") <> 0 Then
            Return "MSG: Error No se puede modificar los apuntes del diario por ser una empresa Verifactu"
        End If
        OpenTable(Extra, m.Empresa, "EXTRA")
        OpenTable(Analita, m.Empresa, "IVA01")
        OpenTable(Efect, m.Empresa, "EFECT")

        Extra.Filter("FECHA > 01/01/00", 0, 2000000000, "", "")
        Extra.Sort("FECHA+ASIENTO")
        Extra.MoveFirst()
        While Not Extra.EOF()
            NanmeNewDocPdf = DatosDir("") & m.Empresa & "\" & Main1.CFECHA(Extra.KFIELD(1, 0)) & Extra.KFIELD(3, 0) & Extra.KFIELD(2, 0) & ".pdf"
            HaCambiado = False

            If Opt = 1 AndAlso Asto <> Extra.KFIELD(3, 0) Then
                Asto = Extra.KFIELD(3, 0)
                Nasto = Extra.KFIELD(1, 0)
                Num += 1
                NumAsto = Format(Num, "000000")
            End If

            If NumAsto <> Extra.KFIELD(3, 0) Then
                If Nasto <> Extra.KFIELD(1, 0) Then
                    Nasto = Extra.KFIELD(1, 0)
                    Num += 1
                    Total = 0
                    NumAsto = Format(Num, "000000")
                End If
                Asto = Extra.KFIELD(3, 0)
                FixFILE(Analita, Extra.KFIELD(1, 0), Extra.KFIELD(3, 0), NumAsto, 8)
                FixFILE(Efect, Extra.KFIELD(1, 0), Extra.KFIELD(3, 0), NumAsto, 9)
                Extra.Edit()
                Extra.KFIELD(3, 0) = NumAsto
                Extra.Update()
                If Opt = 2 Then
                    Total = Main1.RoundD(Total + Extra.KFIELD(6, 0), 2)
                    'Buscamos un hueco
                    If Total = 0 Then Nasto = ""
                End If
                HaCambiado = True
            End If
            If HaCambiado Then
                If IO.File.Exists(NanmeNewDocPdf) Then
                    'Solo archivamos si existe el fichero pdf

                    If Not IO.Directory.Exists(DirArchivar) Then IO.Directory.CreateDirectory(DirArchivar)
                    Dim Abs As String
                    Abs = NanmeNewDocPdf
                    LgVarios.m_Separate(Abs, DirOldDoc3, NameCompleto, "") 'Saca el path y el nombre
                    IO.File.Copy(NanmeNewDocPdf, DirArchivar + "\" + NameCompleto + ".pdf", True)

                    NameCompleto = NameCompleto.Replace(Asto, NumAsto)
                    IO.File.Copy(NanmeNewDocPdf, DirOldDoc3 & NameCompleto & ".pdf", True)
                    IO.File.Delete(NanmeNewDocPdf)
                End If
                HaCambiado = False
            End If
            Extra.MoveNext(True)
        End While
        Extra.CloseDB()
        Analita.CloseDB()
        Efect.CloseDB()
        Microsoft.VisualBasic.FileIO.FileSystem.WriteAllText(DatosDir("") & "Audit" & GetComun(m.Empresa) & ".txt", "¡¡¡¡ Renumerar Asientos !!!!" & vbCrLf & vbCrLf, True)
        Return "MSG:OK Asientos Renumerados con éxito "
    End Function
    Sub FixFILE(ByVal NSF As NSFile, ByVal Fecha As String, ByVal Asiento As String, ByVal NewAsiento As String, ByVal KFIELD As Integer)
        NSF.Filter("FECHA CONTABLE = " & Fecha & " AND " & NSF.FieldName(NSF.GetKeyField(KFIELD)) & " = " & Asiento, 0, 2000000000, "", "")
        While Not NSF.EOF
            NSF.Edit()
            NSF.KFIELD(KFIELD, 0) = NewAsiento
            NSF.Update()
            NSF.MoveNext(True)
        End While
    End Sub
    Function GetNotas(ByVal BookMark As String) As String
        Dim NSFNotas As NSFile
        Dim Notas As String
        Notas = ""
        Dim NB As Integer
        NB = Val(BookMark)
        If NB = 0 Then Return Notas
        NSFNotas = New NSFile("", "", False)
        OpenTable(NSFNotas, EmpName, "EXTRA")
        NSFNotas.BookMark = NB

        If NSFNotas.BookMark > 0 Then
            Notas = NSFNotas.KFIELD(16, 0)
        End If
        NSFNotas.CloseDB()
        Return Notas
    End Function
    Function GetQ43() As String
        'Devuelve un tab de archivos en el directorio Q43
        Dim Sb As New System.Text.StringBuilder
        For Each file As String In IO.Directory.GetFiles(Q43Dir(""), "*.*", IO.SearchOption.TopDirectoryOnly)
            If Sb.Length > 0 Then Sb.Append(vbTab)
            Sb.Append(IO.Path.GetFileName(file))
        Next
        Return Sb.ToString
    End Function
    Function GetQ43Excel() As String
        'Devuelve un tab de archivos en el directorio Q43
        Dim Sb As New System.Text.StringBuilder
        For Each file As String In IO.Directory.GetFiles(Q43Dir(""), "*.xls*", IO.SearchOption.TopDirectoryOnly)
            If Sb.Length > 0 Then Sb.Append(vbTab)
            Sb.Append(IO.Path.GetFileName(file))
        Next
        Return Sb.ToString
    End Function
    Function GetQ43PlantillasExcel() As String
        'Devuelve un tab de archivos en el directorio Q43
        Dim Sb As New System.Text.StringBuilder
        For Each file As String In IO.Directory.GetFiles(Q43Dir("PlantillasExcel"), "*.*", IO.SearchOption.TopDirectoryOnly)
            If Sb.Length > 0 Then Sb.Append(vbTab)
            Sb.Append(IO.Path.GetFileName(file))
        Next
        Return Sb.ToString
    End Function
    Function ContaSec(m As Menu) As String
        Dim V As String = m.GetValue(1)
        Dim Archivo = System.IO.Path.GetFileName(V)
        If Trim(Archivo) <> "" Then
            Dim ArchivoComp As String = UpLoadDir() & Archivo
            Return GrabaSec(m, LoadFileToMem(ArchivoComp), m.GetValue(2))
        End If
        Return "Error: Debe seleccionar un archivo"
    End Function

    Function Pegar(m As Menu) As String
        If IsNothing(m.HiddenData) Or m.HiddenData = "" Then
            'cas en que s'ha penjat un fitxer
            Return GrabaSec(m, m.GetValue(1), m.GetValue(2))
        Else
            'cas en que s'ha enganxat desde pdf
            Return GrabaSec(m, m.HiddenData, m.GetValue(2))
        End If
    End Function


    Function GrabaSec(m As Menu, Txt As String, RenumerarAsto As Boolean) As String
        Dim Gx As New WSGrabarAsiento(ConfigDir(), DatosDir(""), m.Empresa, False)
        Dim BorrarSec As Boolean = IIf(m.GetValue(3) = "1", True, False)
        Dim NewMem As String = Gx.GrabaContaSec(Txt, RenumerarAsto, BorrarSec, m.GetValue(4), "")
        If NewMem.Contains(vbTab) Then 'Todo ha ido bien
            Return "Asientos grabados " & NewMem
        Else
            Return NewMem
        End If

    End Function
    Function GrabarPlanSec(rdr As Xml.XmlTextReader) As String

        rdr.Read()
        Dim BorrarSec As Boolean = IIf(rdr.Value = "1", True, False)
        Dim EmpName As String = GetEmpresa(rdr)
        Dim Carpeta As String = GetRDR(rdr, "CARPETA")
        Dim Cuenta As String = GetRDR(rdr, "DATOS")

        Carpeta = DatosDir(Carpeta)
        If IO.Directory.Exists(Carpeta) = False Then Return "ERROR:La carpeta no existe: " & Carpeta
        If IO.File.Exists(Carpeta & EmpName & ".nst") = False Then Return "ERROR:La empresa no existe: " & EmpName
        WSDatosDir = Carpeta
        Return DoPlanSec(Cuenta, EmpName, Carpeta, BorrarSec)
    End Function
    Function GrabarContaSec(rdr As Xml.XmlTextReader, Optional AbreTablas As Boolean = False) As String
        Dim Carpeta As String = ""
        rdr.Read()
        Dim Param = rdr.Value.Split("|")
        Dim ArchivoZip As String = ""
        If Param.GetUpperBound(0) = 1 Then ArchivoZip = Param(1)
        If ArchivoZip > "" Then
            If ArchivoZip.ToLower.StartsWith("uploads") Then 'ruta relativa  a partir de la carpeta de la aplicacion
                ArchivoZip = AppPath & "\" & ArchivoZip
            End If
            If EnCarpetaUploads(ArchivoZip) AndAlso FileIO.FileSystem.FileExists(ArchivoZip) Then
                Try
                    Carpeta = ArchivoZip.Substring(0, ArchivoZip.LastIndexOf("\") + 1) & Now.ToLongTimeString.Replace(":", "_")
                    If Not FileIO.FileSystem.DirectoryExists(Carpeta) Then
                        FileIO.FileSystem.CreateDirectory(Carpeta)
                    End If
                    ZipFile.ExtractToDirectory(ArchivoZip, Carpeta)
                    FileIO.FileSystem.DeleteFile(ArchivoZip)
                Catch ex As Exception
                    Return "ERROR ARCHIVO ZIP ERRONEO"
                End Try

            End If
        End If
        Dim BorrarSec As Boolean = IIf(Param(0) = "1", True, False)
        Dim EmpName As String = GetEmpresa(rdr)
        Dim Carpeta2 As String = DatosDir(GetRDR(rdr, "CARPETA"))
        If IO.Directory.Exists(Carpeta2) = False Then Return "ERROR:La carpeta no existe"
        WSDatosDir = Carpeta2
        Dim Dades As String = GetRDR(rdr, "DATOS")
        Dim NewMem As String
        Try
            If AbreTablas Then
                Dim TT As New WSGrabarAsiento(ConfigDir(), DatosDir(""), EmpName, True)
                NewMem = TT.GrabaContaSec3(Dades, BorrarSec, False, "", Carpeta)
                TT.Cerrar()
            Else
                Dim TT As New WSGrabarAsiento(ConfigDir(), DatosDir(""), EmpName, False)
                NewMem = TT.GrabaContaSec(Dades, BorrarSec, False, "", Carpeta)
            End If
        Catch ex As Exception
            NewMem = "ERROR" & ex.Message
        End Try


        If Not NewMem.StartsWith("ERROR") Then NewMem = "ASIENTOS GRABADOS: " & NewMem
        If (Carpeta <> "") Then
            If FileIO.FileSystem.DirectoryExists(Carpeta) Then
                FileIO.FileSystem.DeleteDirectory(Carpeta, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        End If

        Return NewMem
    End Function
    Private Function EnCarpetaUploads(ByVal Archivo As String) As Boolean
        Try
            Dim Completo As String = Path.GetFullPath(Archivo)
            For Each Base As String In New String() {AppPath & "\uploads", UpLoadDir()}
                If String.IsNullOrEmpty(Base) Then Continue For
                Dim B As String = Path.GetFullPath(Base).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                If Completo.StartsWith(B, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
    Function PlanSec(m As Menu) As String

        Dim Archivo = UpLoadDir() & m.GetValue(2)
        Dim Cuenta As String = Main2.LoadFileToMem(Archivo)
        Cuenta = Replace(Cuenta, vbLf, "")

        Return DoPlanSec(Cuenta, m.Empresa, "", False)
    End Function
End Class
