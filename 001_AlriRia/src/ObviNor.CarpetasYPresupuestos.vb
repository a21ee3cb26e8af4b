Option Strict Off
Option Explicit On
Imports System.Text
Imports NSFileControl4
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Partial Friend Class ObviNor
#Region "BUSCAR DESCUADRES"
    Function BuscarDescuadres(ByVal M As Menu) As String
        Dim Descuadre As Boolean = False
        Dim Total As Double = 0
        Dim ClaveAct As String = ""
        Dim bExtra As Boolean = IIf(M.GetValue(1) = "1", True, False)
        Dim bAnalit As Boolean = IIf(M.GetValue(2) = "1", True, False)
        Dim bAnalit0 As Boolean = IIf(M.GetValue(3) = "1", True, False)
        Dim bAnalitI As Boolean = IIf(M.GetValue(4) = "1", True, False)
        Dim bDiario As Boolean = IIf(M.GetValue(5) = "1", True, False)
        If bExtra Or bAnalit Or bAnalit0 Or bDiario Then
            Return "MSG La opción no está implementada todavía"
        End If
        If Not IsDate(M.GetValue(0)) Then Return "MSG Fecha no válida"
        Dim sb As New System.Text.StringBuilder
        Dim DC As New NSFile()
        OpenTable(DC, M.Empresa, "Extra")
        With DC
            If bAnalitI Then DC.Index = 3
            .MoveFirst()
            If Not bAnalitI Then
                Dim FechaDesde As Date = CDate(M.GetValue(0))
                Do While Not .EOF()
                    If .KField(1) >= FechaDesde Then Exit Do
                    .MoveNext(True)
                Loop
            End If
            ClaveAct = .KField(1) & .KField(3)
            Do While Not .EOF
                If ClaveAct <> .KField(1) & .KField(3) Then
                    If RoundD(Total, 2) <> 0 Then
                        Descuadre = True
                        sb.Append(ClaveAct.Substring(0, 8) & vbTab & ClaveAct.Substring(8) & vbTab & Total & vbCrLf)
                        Total = 0
                    End If
                    ClaveAct = .KField(1) & .KField(3)
                End If
                Total += .KField(6)
                .MoveNext(True)
            Loop
            .CloseDB()
            If RoundD(Total, 2) <> 0 Then
                Descuadre = True
                sb.Append(ClaveAct.Substring(0, 8) & vbTab & ClaveAct.Substring(8) & vbTab & Total & vbCrLf)
            End If
        End With
        DC = Nothing
        If Descuadre = False Then
            Return "MSG Todo Correcto"
        End If
        Return sb.ToString()
    End Function
#End Region
    Function FijarCarpeta(ByVal M As Menu) As String
        Try
            Me("DATOSDIR" & Usuario, "00") = M.GetValue(0)
        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try
        Return ""
    End Function
    Function FijarCarpeta(ByVal Carpeta As String) As String
        'p/e Empresa<tab>carpeta
        Dim Valores() As String = Split(Carpeta, vbTab)
        Try
            If Valores(1).ToUpper.StartsWith(DatosRaiz("").ToUpper) Then
                Valores(1) = Valores(1).Substring(DatosRaiz("").Length)
            End If
            Me("DATOSDIR" & Valores(0), "00") = Valores(1)

        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try
        Return ""
    End Function
    Function FijarCarpetaBASE(ByVal Carpeta As String) As String
        'p/e Empresa<tab>carpeta
        Dim Valores() As String = Split(Carpeta, vbTab)
        Try
            Me("BASEDIR" & Valores(0), "00") = Valores(1)
        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try
        Return ""
    End Function
    Public Function KillReff(ByVal Empresa As String, ByVal Referencia As String) As String
        If Referencia.Length = 0 Then Return "ERROR:La referencia no existe"
        Dim cuenta As New System.Text.StringBuilder
        Dim DC As New NSFileControl4.NSFile
        Dim ClaveExtra As String = ""
        Dim Encontrado As Boolean = False
        OpenTable(DC, Empresa, "Extra")
        With DC
            .Filter(Referencia)
            .MoveFirst()
            While Not .EOF
                ClaveExtra = .KField(1) & ":" & .KField(3) & vbTab
                If cuenta.ToString.IndexOf(ClaveExtra) = -1 Then
                    cuenta.Append(.KField(1) & ":" & .KField(3) & vbTab)
                    Encontrado = True
                End If
                .MoveNext(True)
            End While
            .CloseDB()
        End With
        DC = Nothing
        Dim ClavesExtra() As String = cuenta.ToString.Split(vbTab)
        Dim Resultado As String = ""
        For i As Integer = 0 To UBound(ClavesExtra)
            If ClavesExtra(i).Length > 0 Then
                Dim Clave() As String = ClavesExtra(i).Split(":")
                Resultado = (New WSGrabarAsiento(ConfigDir(), DatosDir(""), EmpName, False)).KillAsiento(Empresa, Clave(0), Clave(1))
                If Resultado.StartsWith("ERR") Then Return Resultado
            End If
        Next
        If Encontrado = False Then Return "ERROR:La referencia no existe (" & Referencia & ")"
        Return Resultado
    End Function


    Function GetCuentasIVA() As String(,)

        If EmpName = "" Then Err.Raise(50500, , "El nombre de la empresa no está asignada")

        If File.Exists(EmpName) = False Then Err.Raise(50500, , "La empresa no existe")
        Dim B_Empty As Boolean
        Dim j, i As Integer
        Dim Iso22 As Encoding = Encoding.GetEncoding(1252)
        Dim fs As New FileStream(EmpName, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
        Dim BR As New BinaryReader(fs)
        fs.Seek(646, SeekOrigin.Begin)
        Dim sp() As String
        Dim pp As String
        Dim CtasIvaRecibo(5, 10) As String
        For i = 0 To 5
            pp = Iso22.GetString(BR.ReadBytes(20))
            If Val(pp) = 0 Then B_Empty = True : Exit For
            sp = Split(pp, ",")
            For j = 0 To UBound(sp)
                CtasIvaRecibo(i, j) = sp(j)
            Next
        Next i
        fs.Close()
        If B_Empty Then
            CtasIvaRecibo(0, 0) = "472"
            CtasIvaRecibo(1, 0) = "400"
            CtasIvaRecibo(1, 1) = "41"
            CtasIvaRecibo(1, 2) = "173"
            CtasIvaRecibo(2, 0) = "6"
            CtasIvaRecibo(2, 1) = "2"
            CtasIvaRecibo(3, 0) = "477"
            CtasIvaRecibo(4, 0) = "430"
            CtasIvaRecibo(4, 1) = "44"
            CtasIvaRecibo(5, 0) = "7"
        End If
        Return CtasIvaRecibo
    End Function
    Function PutTotal(ByVal Clave As String, ByVal Valor As String) As String
        Return MainMenu.SharedSubs.PutTotal1(Clave, Valor, EmpName)
    End Function
    Function LoadPresupuestos(Empresa As String, GrdName As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim StPres As String = GetTotal("presupuestoanalitico", Empresa)
        Dim PresuDeudor As String = GetTotal("PresuDeudor", Empresa)
        Dim PresuAcreedor As String = GetTotal("PresuAcreedor", Empresa)
        If StPres = "0" And PresuDeudor = "" And PresuAcreedor = "" Then
            Return "ERROR: Los presupuestos no están configurados"
        End If
        Dim Deudor() As String = Split(PresuDeudor, ",")
        Dim Acreedor() As String = Split(PresuAcreedor, ",")
        Dim Cuentas As New NSFile
        Dim Presu As New NSFile
        If StPres = "1" Then
            OpenTable(Cuentas, Empresa, "Costo")
        Else
            OpenTable(Cuentas, Empresa, "Planc")
        End If
        OpenTable(Presu, Empresa, "Presu")
        If PresuDeudor = "" And PresuAcreedor = "" Then
            sb.Append(LoadPresu2(Deudor, Cuentas, Presu))
        Else
            If PresuDeudor <> "" Then
                sb.Append(LoadPresu2(Deudor, Cuentas, Presu))
            End If
            If PresuAcreedor <> "" Then
                sb.Append(LoadPresu2(Acreedor, Cuentas, Presu))
            End If
        End If
        Cuentas.CloseDB()
        Presu.CloseDB()
        Dim NombresDeColumnas As String = "Cuenta,Titulo,Total"
        Dim tBodyColsWidth As String = "10,10,3"
        Dim theadColsWidth As String = "10,35,12"
        For n As Integer = 1 To 12
            NombresDeColumnas = NombresDeColumnas & "," & Mes(n)
            tBodyColsWidth = tBodyColsWidth & ",3"
            theadColsWidth = theadColsWidth & ",12"
        Next
        ' Each row ends with its values joined by "~", shown as a plain cell (type 10).
        tBodyColsWidth = tBodyColsWidth & ",10"
        If GrdName = "" Then Return sb.ToString
        Return NSMenus.DoInnerHTML("Presupuestos", "0", NombresDeColumnas, sb.ToString(), tBodyColsWidth, theadColsWidth, GrdName, "khaki")
    End Function
    Function LoadPresu2(PresuDeudor() As String, Presu1 As NSFile, Presu2 As NSFile) As String
        Dim sb As New System.Text.StringBuilder()
        Dim M As Integer
        Dim Total As Double = 0
        Dim TotMes(11) As Double
        Dim sb2 As New System.Text.StringBuilder
        For N As Integer = 0 To UBound(PresuDeudor)
            With Presu1
                .Filter("Cuenta like " & PresuDeudor(N) & "*")
                .MoveFirst()
                Do While Not .EOF
                    sb2.Clear()
                    If .KField(3) = "0" Then
                        Total = 0
                        sb.Append(.KField(1) & vbTab & .KField(2))
                        sb2.Append(.KField(1) & "~" & .KField(2))
                        Presu2.SeekKey(.KField(1))
                        If Presu2.BookMark > 0 Then
                            For M = 0 To 11
                                TotMes(M) = RoundD(Presu2.KField(3, M), 2)
                                Total += TotMes(M)
                            Next
                            sb.Append(vbTab & Total)
                            sb2.Append("~" & Total)
                            For M = 0 To 11
                                sb.Append(vbTab & TotMes(M))
                                sb2.Append("~" & TotMes(M))
                            Next
                        Else
                            For M = 0 To 12
                                sb.Append(vbTab & "0,00")
                                sb2.Append("~0,00")
                            Next
                        End If
                        sb.Append(vbTab & sb2.ToString)
                        sb.Append(vbCrLf)
                    End If
                    .MoveNext(True)
                Loop
            End With
        Next N
        Return sb.ToString
    End Function
    Function GetCuentasDePresupuesto(Empresa As String) As Collection
        Dim RESULT As New Collection
        Dim StPres As String = GetTotal("presupuestoanalitico", Empresa)
        Dim PresuDeudor As String = GetTotal("PresuDeudor", Empresa)
        Dim PresuAcreedor As String = GetTotal("PresuAcreedor", Empresa)
        Dim Filtro As String
        If PresuDeudor = "" And PresuAcreedor = "" Then
            Filtro = "*"
        ElseIf PresuDeudor = "" Then
            Filtro = PresuAcreedor
        ElseIf PresuAcreedor = "" Then
            Filtro = PresuDeudor
        Else
            Filtro = PresuDeudor & "," & PresuAcreedor
        End If
        Dim arrCtas() As String = Split(Filtro, ",")
        Dim Cuentas As New NSFile
        If StPres = "1" Then
            OpenTable(Cuentas, Empresa, "Costo")
        Else
            OpenTable(Cuentas, Empresa, "Planc")
        End If
        For N As Integer = 0 To UBound(arrCtas)
            With Cuentas
                .Filter("Cuenta like " & arrCtas(N) & "* and nivel=0")
                .MoveFirst()
                Do While Not .EOF
                    RESULT.Add(.KField(1))
                    .MoveNext(True)
                Loop
            End With
        Next
        Cuentas.CloseDB()
        Return RESULT
    End Function

#Region "Modificar Plan de Cuentas"
    Function ModificarPlan(rdr As Xml.XmlTextReader, Tabla As String) As String
        Dim DC As New NSFile
        Dim Abierto As Boolean = False
        Try
            rdr.Read()
            Dim Registros(,) As String = Tab2Array(rdr.Value, vbTab)
            Dim Empresa As String = GetEmpresa(rdr)
            OpenTable(DC, Empresa, Tabla)
            Abierto = True
            For i As Integer = 1 To UBound(Registros)
                DC.SeekKey(Registros(i, 3))
                If DC.BookMark > 0 Then
                    If DC.KField(2).Trim <> Registros(i, 4).Trim Then
                        DC.Edit()
                        DC.KField(2) = Registros(i, 4)
                        DC.Update()
                    End If
                End If
            Next
            Abierto = False
            DC.CloseDB()
        Catch ex As Exception
            If Abierto Then DC.CloseDB()
            Return "ERROR " & ex.Message
        End Try
        Return "OK"
    End Function
#End Region

#Region "Arhivos cerrados"
    Public Function ARCHIVOSCERRADOS(EMPRESA As String) As String
        Dim SQL As New ArrayList
        Dim TABLA As String
        Dim CerrarLista As String = ""
        Dim NOPERMISO As Boolean = False
        SQL.Add("EXTRA")
        SQL.Add("PLANC")
        SQL.Add("DATOS")
        SQL.Add("IVA01")
        SQL.Add("PRESU")
        SQL.Add("EFECT")
        SQL.Add("PLANA")
        SQL.Add("COSTO")
        SQL.Add("ANALI")
        SQL.Add("INMO3")
        Dim Datos As String = DatosDir("")
        If InStr(UCase(EMPRESA), ".NST") = 0 Then EMPRESA = Datos & EMPRESA & ".nst"
        Dim NumFichero As Integer = FreeFile()
        Dim IndAnali As String = "  "
        Try
            FileOpen(NumFichero, EMPRESA, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            FileGet(NumFichero, IndAnali, 1, False)
            FileClose(NumFichero)
        Catch ex As Exception
            CerrarLista = CerrarLista & EMPRESA & "<BR>"
            NOPERMISO = True
        End Try
        For Each TABLA In SQL
            Select Case CheckIfOpen(EMPRESA, TABLA)
                Case 1
                    CerrarLista = CerrarLista & EMPRESA & "<BR>"
                    NOPERMISO = True
                Case 2
                    CerrarLista = CerrarLista & TABLA & ".nsd" & "<BR>"
                    NOPERMISO = True
                Case 3
                    CerrarLista = CerrarLista & TABLA & ".nsc" & "<BR>"
                    NOPERMISO = True
            End Select
        Next
        If NOPERMISO = False Then
            Dim DC As New NSFile
            OpenTable(DC, EMPRESA, "PLCAN")
            With DC
                .Filter("CUENTA = 4300000014 And (canal = 230 Or canal = 232)")
                Dim TOTAL As Integer = .RecordCount
                .MoveFirst()
                Do Until .EOF
                    .MoveNext(True)
                Loop
                .CloseDB()
            End With
            DC = Nothing
            Return "MSG Todo correcto"
        End If
        Return "ERROR:Bloqueados:<BR>" & CerrarLista
    End Function
    Public Function CheckIfOpen(Empresa As String, Tabla As String) As Integer
        Dim Total As String = Space(2)
        Dim INFOREM As String = Space(4)
        Dim NumFichero As Integer = FreeFile()
        If Empresa = "" Or Trim(UCase(Empresa)) = ".NST" Then Err.Raise(50500, , "Empresa no existe ")
        Dim Datos As String = DatosDir("")
        If InStr(UCase(Empresa), ".NST") = 0 Then Empresa = Datos & Empresa & ".nst"
        Try
            FileOpen(NumFichero, Empresa, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            FileGet(NumFichero, Total, 1, False)
            FileClose(NumFichero)
        Catch ex As Exception
            Return 1
        End Try
        If Total = "" Then Err.Raise(50501, , "La empresa no tiene numero de empresa")
        Try
            FileOpen(NumFichero, Datos & Tabla & Total & ".NSD", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            FileClose(NumFichero)
        Catch ex As Exception
            Return 2
        End Try
        Try
            FileOpen(NumFichero, Datos & Tabla & Total & ".nsc", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
            FileClose(NumFichero)
        Catch ex As Exception
            Return 3
        End Try
        Return 4
    End Function
#End Region

    Function DoMSI() As String

        Dim RemoteFile As String = ""
        Dim LocalFile As String = ""
        Dim DownloadDir As String = SvrMapPath() & "Downloads\bin"
        Try
            Dim WebClient As WebClient = New WebClient()
            RemoteFile = "https://www.updates.example/·%20Descargar/AlriRia.dll"
            LocalFile = RemoteFile.Substring(RemoteFile.LastIndexOf("/") + 1)
            If System.IO.Directory.Exists(DownloadDir) = False Then System.IO.Directory.CreateDirectory(DownloadDir)
            WebClient.DownloadFile(RemoteFile, DownloadDir & "\" & LocalFile)
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
        Return "OK"

    End Function
    Private Function RemoteExecute(DownloadDir As String, RemoteExe As String, Arguments As String) As String
        Dim MiP As New Process()
        Try
            MiP.StartInfo.CreateNoWindow = True
            MiP.StartInfo.UseShellExecute = True
            MiP.StartInfo.WorkingDirectory = DownloadDir
            MiP.StartInfo.FileName = RemoteExe
            MiP.StartInfo.Arguments = Arguments
            MiP.Start()
        Catch ex As Exception
            Return "ERROR " & ex.Message & vbCrLf & MiP.StartInfo.WorkingDirectory & vbCrLf & MiP.StartInfo.FileName
        End Try
        Return "OK " & vbCrLf & MiP.StartInfo.WorkingDirectory & vbCrLf & MiP.StartInfo.FileName

    End Function

    Private Function Patch(DownloadDir As String, RemoteFile As String) As String
        Dim psi As ProcessStartInfo
        Dim proc As Process
        Dim sIn As StreamWriter
        Dim sOut As StreamReader
        Dim sErr As StreamReader
        Dim sOutput As String = ""
        Dim sError As String = ""

        If (DownloadDir & RemoteFile).IndexOfAny(New Char() {Chr(34), "&"c, "|"c, "<"c, ">"c, "^"c, "%"c, vbCr(0), vbLf(0)}) >= 0 Then
            Return "ERROR: Nombre de archivo no válido" & vbCrLf & DownloadDir
        End If

        Try
            psi = New ProcessStartInfo("cmd.exe")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.RedirectStandardInput = True
            psi.RedirectStandardError = True
            proc = New Process()
            proc.StartInfo = psi
            proc.Start()

            sIn = proc.StandardInput
            sOut = proc.StandardOutput
            sErr = proc.StandardError

            Dim r As String = "Copy " & Chr(34) & DownloadDir & "\" & RemoteFile & Chr(34) & " " &
                              Chr(34) & "C:\inetpub\wwwroot\PelnoNo\bin\" & RemoteFile & Chr(34) & " /Y" & vbCrLf
            sIn.WriteLine(r)

            sIn.Close()
            sOutput = sOut.ReadToEnd() & vbCrLf
            sError = sErr.ReadToEnd() & vbCrLf
            proc.WaitForExit()
        Catch ex As Exception
            Return ex.Message & vbCrLf & DownloadDir
        End Try
        If sError.Trim <> "" Then
            Return "ERROR: " & sError & vbCrLf & DownloadDir
        Else
            Return "ok:" & sOutput & vbCrLf & DownloadDir
        End If
    End Function

    Public Function GetRDR(rdr As Xml.XmlTextReader, ParamArray Vars() As String) As String()
        Dim Valores(UBound(Vars)) As String
        'Vars por ejemplo "empresa,numasiento" "Update,Delete","Insert"
        Do While rdr.Read
            If rdr.NodeType = Xml.XmlNodeType.Element Then
                For n As Integer = 0 To UBound(Vars)
                    If rdr.Name.ToUpper = Vars(n).ToUpper Then
                        rdr.Read()
                        Valores(n) = rdr.Value
                        Exit For
                    End If
                Next
            End If
        Loop
        Return Valores
    End Function
End Class
