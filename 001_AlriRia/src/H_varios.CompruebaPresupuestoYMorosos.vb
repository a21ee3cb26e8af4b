#Region "Imports"

Imports System.Text
Imports System.Web
Imports System.Web.HttpServerUtility
Imports Syncfusion.XlsIO
Imports System.IO

#End Region

Partial Class H_varios

#Region "Declarations"

#End Region
#Region "CompruebaPresupuesto"
    Public Function CompruebaPresupuesto(ByVal m As Menu) As String

        Dim s As New StringBuilder
        Dim Cuentas() As String
        Dim CentrosCostos() As String
        Dim i As Integer
        Dim Codigo As String

        Dim B As New NSFileControl4.NSFile("", "", False)
        Dim Presu As New NSFileControl4.NSFile("", "", False)
        Dim c As New NSFileControl4.NSFile("", "", False)

        MainMenu.SharedSubs.OpenTable(Presu, m.Empresa, "presu", DatosDir)
        MainMenu.SharedSubs.OpenTable(B, m.Empresa, "Planc", DatosDir)
        MainMenu.SharedSubs.OpenTable(c, m.Empresa, "Costo", DatosDir)

        c.Sort("cuenta")
        B.Sort("Cuenta")
        Presu.Sort("Cuenta")

        ReDim Preserve Cuentas(0)
        ReDim Preserve CentrosCostos(0)
        i = 1
        Do While Not B.Eof
            ReDim Preserve Cuentas(i)
            Cuentas(i) = Trim(B.KField(1))
            i = i + 1
            B.MoveNext()
        Loop
        System.Array.Sort(Cuentas)

        i = 1

        If m.GetValue(2) = "1" Then
            Dim PlanC As New NSFileControl4.NSFile("", "", False)
            Dim presup As New NSFileControl4.NSFile("", "", False)
            Dim IngresoGasto As String = ""
            Dim GrupoIngresoGasto As String = ""
            Try
                MainMenu.SharedSubs.OpenTable(presup, m.Empresa, "presu", DatosDir)
                MainMenu.SharedSubs.OpenTable(PlanC, m.Empresa, "Planc", DatosDir)
                Do While Not presup.Eof
                    If Trim(presup.KField(1)) <> "" Then
                        PlanC.Filter("cuenta =" & Trim(presup.KField(1)))
                        PlanC.MoveNext()
                        If PlanC.RecordCount = 1 Then
                            IngresoGasto = PlanC.KField(3).Trim
                            GrupoIngresoGasto = PlanC.KField(2).Trim
                            presup.Edit()
                            presup.KField(4) = IngresoGasto
                            presup.KField(2) = GrupoIngresoGasto
                            presup.Update()
                        End If
                    End If
                    presup.MoveNext()
                Loop
            Catch ex As Exception
                Return ("ERROR " & ex.Message)
            Finally
                presup.CloseDB()
                PlanC.CloseDB()
            End Try

        End If

        If m.GetValue(0) = "1" Or m.GetValue(1) = "1" Then
            Try

                Do While Not c.Eof
                    ReDim Preserve CentrosCostos(i)
                    CentrosCostos(i) = Trim(c.KField(1))
                    i = i + 1
                    c.MoveNext()
                Loop
                c.CloseDB()
                B.CloseDB()
                i = 0
                Do While Not Presu.Eof

                    Codigo = Trim(Presu.KField(1))

                    If Presu.KField(5) = "0" Then
                        ' CUENTA
                        If Array.BinarySearch(Cuentas, Codigo) <= 0 Then
                            i = i + 1
                            s.Append(Codigo & vbTab)
                            If Trim(Presu.KField(2)) = "" Then
                                s.Append("Cuenta Sin Título" & vbTab)
                            Else
                                s.Append(Trim(Presu.KField(2)) & vbTab)
                            End If
                            s.Append("Plan Contable" & vbTab)
                            If m.GetValue(1) = "1" Then
                                Presu.Delete(Presu.BookMark, False)
                                s.Append("*" & vbCr)
                            Else
                                s.Append(ChrW(&HA0) & vbCr)
                            End If

                        End If
                    Else

                        'CENTRO DE COSTOS

                        If Array.BinarySearch(CentrosCostos, Codigo) <= 0 Then
                            i = i + 1
                            s.Append(Codigo & vbTab)
                            If Trim(Presu.KField(2)) = "" Then
                                s.Append("Cuenta Sin Título" & vbTab)
                            Else
                                s.Append(Trim(Presu.KField(2)) & vbTab)
                            End If
                            s.Append("Centrode Costos" & vbTab)
                            If m.GetValue(1) = "1" Then
                                Presu.Delete(Presu.BookMark, False)
                                s.Append("*" & vbCr)
                            Else
                                s.Append(ChrW(&HA0) & vbCr)
                            End If
                        End If
                    End If
                    Presu.MoveNext()
                Loop

            Catch ex As Exception
            Finally
                Presu.CloseDB()
                B.CloseDB()
                c.CloseDB()
            End Try
            If i > 0 Then
                Return (NSMenus.DoHTML("Presupuestos sin relación con plan contable/Centro de Costos", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Titulo,Origen,*", s.ToString, "0,0,0", ConfigDir, "exclamacion.png", False, True))
            Else
                Return ("OK Todo el presupuesto está correcto")
            End If

        Else
            Presu.CloseDB()
            B.CloseDB()
            c.CloseDB()
            Return ("")
        End If

    End Function
#End Region
#Region "SubirHojaExcel"

    Public Function SubirHojaExcel(ByVal m As Menu, UpLoadDirExcel As String) As String
        Dim Archivo As String
        Dim Destino As String
        Dim Aux As IO.FileInfo
        Dim i As Integer
        Dim errores As String

        Archivo = m.GetValue(1)
        Destino = ""
        errores = "OK"

        Archivo = Mid(Archivo, InStrRev(Archivo, "\") + 1)
        Archivo = Path.GetFileName(Archivo)

        If Archivo = "" Then
            Return ("ERROR Debe seleccionar una hoja de cálculo")
        End If

        For i = 1 To 100
            If File.Exists(UpLoadDirExcel & Archivo) Then
                Exit For
            Else
                System.Threading.Thread.Sleep(100)
            End If
        Next

        Destino = Archivo

        Aux = New IO.FileInfo(UpLoadDirExcel & Archivo)

        If Not (UCase(Aux.Extension) = ".XLS" Or UCase(Aux.Extension) = ".XLSX") Then
            If File.Exists(UpLoadDirExcel & Archivo) Then
                Kill(UpLoadDirExcel & Archivo)
            End If
            Return ("ERROR Debe seleccionar una hoja de Excel")
        End If

        Try

            If Not Directory.Exists(VBADir) Then
                Directory.CreateDirectory(VBADir)
            End If

            If File.Exists(VBADir & Archivo) Then
                If m.GetValue(2) = "0" Then
                    Dim filename As String = ""
                    Dim Dir As String = ""
                    Dim Extension As String = ""
                    Dim NombreAlternativo As String = VBADir & Archivo
                    LgVarios.m_Separate(NombreAlternativo, Dir, filename, Extension)
                    For i = 1 To 20
                        Destino = filename & "~" & CStr(i) & "." & Extension
                        If Not File.Exists(VBADir & Destino) Then Exit For
                    Next
                    errores = "MSG: " & "El archivo " & Archivo & " ya existe. " & "Se ha creado " & Destino

                    MainMenu.SharedSubs.GlobalConfig("SOBREESCRIBIRVBA", ConfigDir, User) = "0"
                Else
                    File.Delete(VBADir & Destino)

                    MainMenu.SharedSubs.GlobalConfig("SOBREESCRIBIRVBA", ConfigDir, User) = "1"
                End If
            End If

            File.Copy(UpLoadDirExcel & Archivo, VBADir & Destino, True)

        Catch ex As Exception
            Return "ERROR: " & ex.ToString

        End Try


        Return (errores)

    End Function

#End Region
#Region "BalancesMorosos"

    Public Function BalancesMorosos(ByVal m As Menu) As String
        Dim cSalida As New System.Text.StringBuilder
        Dim MorososEnPlan As Double = 0
        Dim TotalMoroso As Double = 0
        Dim TotalMorosoFuera As Double = 0

        Const Importe = 0
        Dim TotalMor As Double = 0
        Dim i As Integer
        Dim UltAp As String
        Dim par As String
        Dim valor As String
        Dim D As New NSFileControl4.NSFile("", "", False)

        Dim nNum As Integer

        par = m.GetValue(0)  ' cuenta 
        valor = m.GetValue(1)  'fecha
        nNum = CInt(valor.Substring(3, 2))

        MainMenu.SharedSubs.OpenTable(D, m.Empresa, "Planc", DatosDir)

        With D

            .Filter("cuenta like " & par & " and nivel=0")
            .MoveFirst()
            Do While Not .Eof

                MorososEnPlan = 0
                TotalMoroso = 0
                For i = 0 To 12
                    MorososEnPlan += CDbl(.KField(12 + Importe, i))
                    MorososEnPlan += CDbl(.KField(13 + Importe, i))

                    If i <= nNum Then
                        TotalMoroso += CDbl(.KField(12 + Importe, i))
                        TotalMoroso += CDbl(.KField(13 + Importe, i))
                    End If
                Next
                If MorososEnPlan > 0 And TotalMoroso > 0 Then
                    ' CUENTA MOROSA

                    UltAp = UltApte(.KField(1), Empresa)
                    If UltAp = "" Or CFECHA(UltAp) < CFECHA(valor) Then
                        cSalida.Append(.KField(1) & vbTab & .KField(2) & vbTab & MorososEnPlan & vbTab & UltAp & vbCrLf)
                        TotalMor += MorososEnPlan
                    End If
                End If
                .MoveNext()

            Loop
            .CloseDB()

            cSalida.Append(vbTab & "Total " & vbTab & TotalMor & vbTab & vbCrLf)
        End With

        Return (NSMenus.DoHTML("Informe de morosos", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Titulo,Importe,Fecha Ult.Apt.", cSalida.ToString, "20,0,3", ConfigDir, "", False, True))

    End Function

    Private Function UltApte(ByVal Cuenta As String, ByVal Empresa As String) As String

        Dim Extr As New NSFileControl4.NSFile("", "", False)
        Dim EmpresaAnterior As String
        Dim Fecha As String

        MainMenu.SharedSubs.OpenTable(Extr, Empresa, "Extra", DatosDir)

        With Extr
            .Filter("Cuenta=" & Cuenta & " and Tipo (Debe/Haber)=2")
            If .RecordCount = 0 Then
                .CloseDB()
                EmpresaAnterior = GetTotal2("Empresa Anterior", Empresa).Trim
                If EmpresaAnterior.Length > 0 And Empresa <> EmpresaAnterior Then
                    Return UltApte(Cuenta, EmpresaAnterior)
                Else
                    Return ""
                End If
            Else
                .MoveLast()
                Fecha = .KField(1)
                .CloseDB()
                Return Fecha
            End If
        End With

    End Function

#End Region
#Region "SinActividad"

    Public Function SinActividad(ByVal m As Menu) As String

        Dim s As New StringBuilder
        Dim Extr As New NSFileControl4.NSFile("", "", False)
        Dim EsInactivo As New Inactivo
        Dim par As String
        Dim valor As String
        Dim DC As New NSFileControl4.NSFile("", "", False)
        Dim P As String
        Dim C As String
        par = m.GetValue(0)  ' cuenta 
        valor = m.GetValue(1)  'fecha

        MainMenu.SharedSubs.OpenTable(Extr, m.Empresa, "Planc", DatosDir)
        MainMenu.SharedSubs.OpenTable(DC, m.Empresa, "DATOS", DatosDir)

        P = ""
        C = ""
        With Extr
            .Filter("cuenta like " & par & " and nivel=0")
            .MoveFirst()
            Do While Not .Eof

                EsInactivo = New Inactivo
                EsInactivo = UltApteSinActividad(.KField(1), Empresa, CDate(valor), EsInactivo)
                If EsInactivo.SI Then

                    DC.SeekKey(.KField(1))
                    If DC.BookMark > 0 Then
                        P = DC.KField(10)
                        C = DC.KField(7)
                    Else
                        P = ""
                        C = ""
                    End If

                    If EsInactivo.ConMovimientos Then
                        s.Append(.KField(1) & vbTab & .KField(2) & vbTab & C & vbTab & P & vbTab & EsInactivo.PrimeraFecha.ToShortDateString & vbTab & EsInactivo.UltimaFecha.ToShortDateString & vbTab & EsInactivo.Debe & vbCrLf)
                    Else
                        s.Append(.KField(1) & vbTab & .KField(2) & vbTab & C & vbTab & P & vbTab & vbTab & vbTab & "0" & vbCrLf)
                    End If
                End If

                .MoveNext()
            Loop
            .CloseDB()
        End With


        DC.CloseDB()

        Return (NSMenus.Present3("Cuentas sin actividad", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Titulo,Provincia,Tf,Primera fecha,Ultima fecha,Total", s.ToString, "20,0,0,0,5,5,3", ConfigDir, User, , "00"))

    End Function

    Private Function UltApteSinActividad(ByVal Cuenta As String, ByVal Empresa As String, ByVal FechaLimite As Date, ByVal EsInactivo As Inactivo) As Inactivo

        Dim Extr As New NSFileControl4.NSFile("", "", False)
        Dim FechaAux As DateTime
        Dim TOTAL As String
        Dim EmpresaAnterior As String

        If EsInactivo.SI = False Then
            Return EsInactivo
        End If

        If EsInactivo.EmpresasExaminadas.IndexOf(Empresa) > -1 Then Return EsInactivo

        EsInactivo.EmpresasExaminadas &= vbTab & Empresa

        EmpresaAnterior = GetTotal2("Empresa Anterior", Empresa).Trim

        MainMenu.SharedSubs.OpenTable(Extr, Empresa, "Extra", DatosDir)

        With Extr
            .Filter("Cuenta=" & Cuenta & " and Tipo (Debe/Haber)=1")
            If .RecordCount = 0 Then
                .CloseDB()
                If EmpresaAnterior.Length > 0 And Empresa <> EmpresaAnterior Then
                    Return UltApteSinActividad(Cuenta, EmpresaAnterior, FechaLimite, EsInactivo)
                Else
                    Return EsInactivo
                End If
            Else
                EsInactivo.ConMovimientos = True
                .MoveLast()
                FechaAux = CDate(.KField(1))
                If FechaAux > FechaLimite Then
                    EsInactivo.SI = False
                    .CloseDB()
                    Return EsInactivo
                Else

                    .MoveFirst()
                    Do While Not .Eof
                        FechaAux = CDate(.KField(1))
                        If FechaAux > EsInactivo.UltimaFecha Then EsInactivo.UltimaFecha = FechaAux
                        If FechaAux < EsInactivo.PrimeraFecha Then EsInactivo.PrimeraFecha = FechaAux
                        TOTAL = .KField(5)
                        If TOTAL = "1" Then
                            EsInactivo.Debe += CDbl(.KField(6))
                        Else
                            EsInactivo.Haber += CDbl(.KField(6))
                        End If

                        .MoveNext()
                    Loop
                    .CloseDB()
                    If EmpresaAnterior.Length > 0 And Empresa <> EmpresaAnterior Then
                        Return UltApteSinActividad(Cuenta, EmpresaAnterior, FechaLimite, EsInactivo)
                    Else
                        Return EsInactivo
                    End If
                End If

            End If
        End With
    End Function

#End Region

#Region "ProcesarDocumentos"

    Public Function IsIPad() As Boolean
        ' DEVUELVE TRUE SI EL HTTP REQUEST ES DESDE UN DISPOSITIVO APPLE (iOS)

        If (HttpContext.Current.Request.UserAgent.ToLower().Contains("ipad")) Then Return (True)
        If (HttpContext.Current.Request.UserAgent.ToLower().Contains("iphone")) Then Return (True)
        Return (False)

    End Function

    Public Function DoPercentage(m As System.Text.RegularExpressions.Match) As String
        Dim cSalida As String

        cSalida = m.Groups(1).Value.Replace("%", "")
        If Not IsNumeric(cSalida) Then
            cSalida = CStr(CDbl(HojaCalc.Range(cSalida).DisplayText) * 0.01)
        Else
            cSalida = CStr(CDbl(cSalida) * 0.01)
        End If

        Return (cSalida)
    End Function

    Public Function ProcesarExcelVBA(m As Menu, ByVal DownLoadDirExcel As String) As String
        ' HAY QUE DEVOLVER UN STRING IGUAL QUE SI EL PROCESO DE EXCEL HAY QUE HACERLO EN LA PROPIA MAQUINA DEL USUARio

        Dim Nombre As String
        Dim Args() As String

        Empresa = m.Empresa

        If m.GetValue(1) = "No hay Archivos" Then Return ("ERROR Debe subir una hoja de cálculo")

        Nombre = m.GetValue(1)
        ReDim Args(5)

        For i As Integer = 3 To 5
            Args(i) = m.GetValue(i)
        Next

        Return (ProcesarExcelHoja(Empresa, Nombre, DownLoadDirExcel, Args, Nothing))


    End Function
#End Region
End Class
