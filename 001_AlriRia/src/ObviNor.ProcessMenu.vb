Imports System.IO
Imports System.Text
Imports NSFileControl4
Partial Class ObviNor

    Private Function ProcessMenu(m As Menu, NoFavorito As Boolean) As String

        Dim mResult As String = ""


        Select Case True

            Case m.Funct.StartsWith("Context")

                Dim ws As New WSContextual(ConfigDir, DatosDir(""), UpLoadDir, m.Funct.Substring(7), EmpName) With {
                    .AppPath = AppPath,
                    .Menu = m,
                    .ID = ID,
                    .User = Usuario,
                    .UserName = UserName
                }

                Return ws.EXE()

            Case m.Funct.StartsWith("Balance")

                Dim ws As New WSBalance(ConfigDir, DatosDir(""), EmpName) With {
                    .AppPath = AppPath,
                    .Menu = m,
                    .ID = ID,
                    .User = Usuario,
                    .UserName = UserName
                }

                mResult = CallByName(ws, m.Funct.Substring(7), CallType.Method)
                Return mResult

            Case m.Funct.StartsWith("Amort")

                Dim ws As New WSAmortizacion(ConfigDir, DatosDir(""), EmpName) With {
                    .AppPath = AppPath,
                    .Menu = m,
                    .ID = ID,
                    .User = Usuario,
                    .UserName = UserName
                }

                mResult = CallByName(ws, m.Funct.Substring(5), CallType.Method)
                Return mResult

            Case m.Funct.StartsWith("Betel")

                Dim ws As New BetelWS With {
                    .DatosDir = DatosDir(""),
                    .AppPath = AppPath,
                    .Menu = m,
                    .ID = "",
                    .UserName = UserName
                }

                mResult = CallByName(ws, m.Funct, CallType.Method)
                Return mResult

            Case (m.Funct.StartsWith("Reemplazar"))
                Dim ws As New ReemplazarWS With {
                        .DatosDir = DatosDir(""),
                        .AppPath = AppPath,
                        .Menu = m,
                        .ID = "",
                        .UserName = UserName,
                        .Empresa = m.Empresa
                    }
                mResult = CallByName(ws, m.Funct, CallType.Method)
                Return mResult


            Case m.Funct.StartsWith("Configuracion")

                Dim ws As New Configuracion(ConfigDir, DatosDir(""), m.Empresa, "", "") With {
                    .AppPath = AppPath,
                    .Menu = m,
                    .ID = ID,
                    .User = Usuario,
                    .UserName = UserName
                }

                mResult = CallByName(ws, m.Funct.Substring(13), CallType.Method)
                Return mResult

            Case (m.Funct.StartsWith("Ratios"))
                Dim ws As New WSRatios(ConfigDir, DatosDir(""), VBADir(False), EmpName) With {
                        .AppPath = AppPath,
                        .Menu = m,
                        .ID = Me.ID,
                        .User = Usuario,
                        .UserName = UserName
                    }
                mResult = CallByName(ws, m.Funct.Substring(6), CallType.Method)
                Return mResult

            Case m.Funct.StartsWith("LibroIva")

                Dim ws As New WSLibroIva(m, DatosDir(""), m.Empresa)
                mResult = CallByName(ws, m.Funct.Substring(8), CallType.Method)
                Return mResult

            Case (m.Funct.StartsWith("NS347"))
                Dim ws As New Ws347(m, DatosDir(""), m.Empresa, GlobalDataDir(""), ConfigDir, M347Dir(""))
                mResult = CallByName(ws, m.Funct.Substring(5), CallType.Method)
                Return mResult

            Case m.Funct.StartsWith("PrevisionLiquidez")

                Dim ws As New WsPrevisionLiquidez(m, DatosDir(""), m.Empresa, RootDir())
                mResult = CallByName(ws, m.Funct.Substring(17), CallType.Method)
                Return mResult
            Case Else

        End Select

        If IsNumeric(m.Funct) Then

            Select Case CInt(m.Funct)
                Case 10001
                    mResult = NoStrict.CrearEmpresa(m, DatosDir(""), CommonDir)

                Case 4
                    mResult = BorrarEmpresa(m)

                Case 9
                    Dim iva As String
                    If GetTotal("IVAIGIC", "") = "1" Then
                        iva = "C"
                    Else
                        iva = "R"
                    End If
                    mResult = LibroIva(m, iva)

                Case 10

                    Dim iva As String

                    If GetTotal("IVAIGIC", "") = "1" Then
                        iva = "T"
                    Else
                        iva = "S"
                    End If
                    mResult = LibroIva(m, iva)

                Case 11
                    EmpName = DatosDir("") & m.GetValue(0) & ".nst"
                    Dim archivo = EmpName.Substring(EmpName.LastIndexOf("\") + 1)
                    If archivo.Contains("&") Then

                    End If

                    Dim clave = GetTotal("Password1", "")
                    If Len(clave) Then
                        If clave <> m.GetValue(1) Then
                            mResult = "La clave no es válida"
                            Exit Select
                        End If
                    End If
                Case 16
                    mResult = PerdidasyGanancias(m)

                Case 17
                    mResult = Cierre(m)

                Case 18, 752
                    mResult = Apertura(m)
                Case 20
                    mResult = GrabarComo(m)
                Case 21
                    mResult = Cartera(m)

                Case 29


                    If UCase(Path.GetFileName(m.GetValue(2))) = UCase("PLAN.SEC") Then
                        mResult = PlanSec(m)
                    Else
                        mResult = ContaSec(m)
                    End If

                Case 30
                    mResult = Diario(m)

                Case 40
                    mResult = VisuPlan(m)
                Case 41

                    mResult = BalGen(m)
                Case 42
                    mResult = BalSS(m, NoFavorito)

                Case 43

                    Dim be As New Balances()
                    be.DatosDir = DatosDir("")
                    be.ConfigDir = ConfigDir()
                    be.User = Usuario
                    mResult = be.DoBalanceEspecial(m, False, BalDir())

                Case 431

                    Dim be As New Balances()
                    be.DatosDir = DatosDir("")
                    be.ConfigDir = ConfigDir()
                    be.User = Usuario

                    mResult = be.DoBalanceEspecial(m, True, BalDir())

                Case 44

                    mResult = SubirBalanceEspecial(m)

                Case 60
                    mResult = RenumerarAsiento(m)

                Case 62

                    mResult = Extracto(m)
                Case 65

                    mResult = AUDITORIA(m)
                Case 6065
                    mResult = REINDEXACION(m)
                Case 66
                    mResult = DatosAdicionales(m)

                Case 67

                    'Modificar titulo
                    Dim empresa As String = m.Empresa
                    If m.GetValue(3) <> "" Then
                        empresa = m.GetValue(3)
                    End If
                    Dim e As String = ModificarTitulo(m.GetValue(1) & "," & m.GetValue(2) & "," & "PLANC", empresa)
                    If e = "OK" Then
                        mResult = "REDIRECT:conta.aspx"
                    Else
                        mResult = e
                    End If

                Case 2067

                    'Modificar datos cta
                    Dim empresa As String = m.Empresa

                    Dim e As String = LgVarios.ModificarDatoscuenta(m, DatosDir(""))

                    If e = "OK" Then
                        mResult = "REDIRECT:conta.aspx"
                    Else
                        mResult = e
                    End If


                Case 751
                    'Número de asiento de apertura
                    Dim ws As New WSGrabarAsiento(ConfigDir, DatosDir(""), EmpName, False)
                    Dim asiento As String
                    asiento = ws.DiarioAperturaSimulado(m)
                    Recalculo(m.Empresa, "", "")
                    mResult = asiento
                Case 82

                    mResult = BalSSFecha(m)

                Case 100
                    Dim clave = GetTotal("Password2", "")
                    If Len(clave) Then
                        If clave <> m.GetValue(1) Then
                            mResult = "ERROR La clave para acceder a la configuración no es válida"
                            Exit Select
                        End If
                        mResult = ""
                    End If

                Case 104 'New, Modifica
                    mResult = GrabarConcepto(m)
                Case 105, 1005
                    mResult = GrabarConfig(m)

                Case 107
                    mResult = GrabaDatos(m)

                Case 108

                    mResult = NuevaCuenta(m)
                Case 109
                    Dim s As String = BorrarCuenta(m)
                    If s = "OK" Then
                        mResult = "REDIRECT:conta.aspx"
                    Else
                        mResult = s
                    End If
                Case 110
                    mResult = AcumuladosLibroIva(m)
                Case 111

                    mResult = Recalculo(m)


                Case 112

                    Dim xls As New Excel() With {.AppPath = AppPath}


                    mResult = xls.RegistroMercantil(m, DatosDir(""), DownLoadDir)


                Case 114 'Editar cuenta
                    mResult = EditarCuenta(m)

                Case 118
                    mResult = BorrarExtractos(m)

                Case 119

                    mResult = Pegar(m)

                Case 120

                    mResult = Renombrar(m)

                Case 121
                    mResult = Mover(m)

                Case 122
                    mResult = AnalizarPlan(m)

                Case 123
                    mResult = EliminarDiario(m)
                Case 124
                    mResult = EliminarCanal(m)

                Case 125

                    mResult = ExportarDiario(m)
                Case 126
                    mResult = Notas(m)
                Case 201
                    mResult = CrearCarpeta(m)
                Case 202
                    mResult = FijarCarpeta(m)

                Case 204

                    Dim bp As Boolean = IIf(m.GetValue(1) = "1", True, False)
                    mResult = UPLOAD(UpLoadDir() & Path.GetFileName(m.GetValue(0)), DatosDir(""), True, bp)

                Case 270
                    mResult = BuscarDescuadres(m)

                Case 300
                    mResult = Calcular347(m)

                Case 301
                    mResult = Present347(m)

                Case 351
                    Dim c As New Conciliacion() With {.ConfigDir = ConfigDir(), .DatosDir = DatosDir(""), .Q43Dir = Q43Dir(""), .User = Usuario}
                    mResult = c.SubirQ43(m, UpLoadDir())
                Case 352
                    Dim c As New Conciliacion() With {.ConfigDir = ConfigDir(), .DatosDir = DatosDir(""), .Q43Dir = Q43Dir(""), .User = Usuario}
                    mResult = c.Concilia(m, UpLoadDir())

                Case 353
                    Dim c As New Conciliacion() With {.Q43Dir = Q43Dir(""), .User = Usuario}
                    mResult = c.EliminarQ43(m)


                Case 377
                    mResult = ComprobarAnalitica(m)

                Case 382
                    Dim h As New H_varios()
                    SetHV(h)
                    CleanUpDir(UpLoadDirExcel)
                    mResult = h.SubirHojaExcel(m, UpLoadDirExcel)


                Case 384
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.BorraHojaExcel(m, VBADir(False))


                Case 385
                    Dim h As New H_varios()
                    SetHV(h)
                    h.AñadirAFavoritos(m, GetArchivoFavoritos("S"))
                    mResult = h.AñadirAFavoritos(m, GetArchivoFavoritos("E"))

                Case 386, 3861

                    Dim destino As String = m.GetValue(1)

                    If destino.ToUpper.EndsWith(".XLSX") Then

                        Dim h As New ExcelVBA()
                        SetHV(h)

                        mResult = h.ProcesarExcelVBA(destino, 1, m)

                    Else

                        Dim h As New H_varios()
                        SetHV(h)

                        If m.Funct = "3861" Then
                            h.VBADir = VBADir(True)
                        End If

                        Dim empresa = m.Empresa.Substring(m.Empresa.LastIndexOf("\") + 1)

                        CleanUpDir(AppPath & "\" & DownLoadDir)
                        Dim hojas(5) As String

                        mResult = h.ProcesarExcelHoja(empresa, destino, AppPath & "\" & DownLoadDir & "\", hojas, m)

                    End If


                Case 387
                    mResult = "ERROR PENDIENTE IMPLEMENTAR"
                Case 511

                Case 501

                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.PersonalizaCentrosDeCosto(m)
                Case 502
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.Nueva_Cuenta(m)

                Case 503
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.Borrar_Cuenta(m)

                Case 504
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.Editar_Cuenta(m)

                Case 505
                    Dim h As New H_varios()
                    SetHV(h)
                    Dim s As String = h.RecalculaCentrosDeCosto(m)
                    If s.StartsWith("OK") Then
                        Dim mayores, cuentasCC As NSFile
                        mayores = New NSFile("", "", False)
                        cuentasCC = New NSFile("", "", False)
                        OpenTable(mayores, m.Empresa, "COSTO")
                        OpenTable(cuentasCC, m.Empresa, "COSTO")
                        Dim nivel As String = GetTotal("NIVEL", "").Trim

                        ActualizaMayores(mayores, cuentasCC, nivel)
                        mayores.CloseDB()
                        cuentasCC.CloseDB()
                    End If
                    mResult = s
                Case 506
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.PresentaExtracto(m)
                Case 507
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.PresentaExtracto2(m)
                Case 508
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.VisualizaControlAnalitica(m)
                Case 509
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.CompruebaCentrosDeCosto(m)

                Case 510
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.Controla_analitica(m)


                Case 512
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.ImportaPresupuesto(m)
                Case 513
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.ImportaPresupuestoVarPorc(m)

                Case 514
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.VisualizaPresupuesto(m)
                Case 515
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.VisualizaPresupuesto2(m)
                Case 516
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.CompruebaPresupuesto(m)

                Case 517

                    Dim g As New GridCtrl()
                    SetHV(g)
                    If m.GetValue(1) = "1" Then
                        mResult = g.ActualizarMayoresPresupuesto(m.Empresa)
                    End If

                Case 519, 521
                    Dim h As New H_varios()
                    SetHV(h)
                    If CInt(m.Funct) = 521 Then
                        h.VBADir = VBADir(True)
                        If LocalIp Then
                            Dim url As String
                            Using d As New System.Net.WebClient()
                            Dim v As String = m.GetValue(1)
                            url = "https://updates.example/VBA/" & v
                            d.DownloadFile(url, h.VBADir & v)
                            End Using
                        End If

                    End If

                    CleanUpDir(AppPath & "\" & DownLoadDir)
                    mResult = h.ProcesarExcelVBA(m, AppPath & "\" & DownLoadDir & "\")


                Case 83
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.BalancesMorosos(m)

                Case 84
                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.SinActividad(m)

                Case 1081

                    If Not IsSafeFileName(m.GetValue(0).Trim & ".zip") Then
                        mResult = "ERROR: Nombre de archivo no válido"
                        Exit Select
                    End If
                    mResult = UPLOAD(BackUpDir() & "SELVORIO\" & m.GetValue(0).Trim & ".zip", DatosDir(""), False, False)

                Case 1082

                    If Not IsSafeFileName(m.GetValue(0) & ".zip") Then
                        mResult = "ERROR: Nombre de archivo no válido"
                        Exit Select
                    End If
                    CleanUpDir(AppPath & "\" & DownLoadDir)
                    FileCopy(BackUpDir() & "SELVORIO\" & m.GetValue(0) & ".zip", AppPath & "\" & DownLoadDir & "\" & m.GetValue(0) & ".zip")

                    mResult = Replace(DownLoadDir & "\" & m.GetValue(0) & ".zip", "\", "/")

                Case 1083
                    Dim name As String = m.GetValue(0)
                    If Not IsSafeFileName(name) Then
                        mResult = "ERROR: Nombre de archivo no válido"
                        Exit Select
                    End If
                    CleanUpDir(AppPath & "\" & DownLoadDir)
                    FileCopy(BackUpDir() & "PERSONAL\" & name, AppPath & "\" & DownLoadDir & "\" & name)
                    mResult = Replace(DownLoadDir & "\" & name, "\", "/")

                Case 1111
                    mResult = LeerPlan3(m)

                Case 1113

                    mResult = LeerCentrosCosto(m)
                Case 1124
                    mResult = GrabarMayores(m, "PLANC")

                Case 1125
                    mResult = GrabarMayores(m, "COSTO")

                Case 1126
                    mResult = AnalizarCentrosDeCosto(m)


                Case 9010 'Crear Subdirectorio

                    Dim h As New H_varios()
                    SetHV(h)
                    mResult = h.CrearDirectorioModelo(m.GetValue(0) & "\" & m.GetValue(1), ModeloDir())

                Case 9011 'Borrar subdirectorio

                    Dim safeRelPath As String = GetSafeChildPath(ModeloDir(), m.GetValue(1))
                    If safeRelPath = "" Then
                        mResult = "ERROR: Ruta no válida"
                        Exit Select
                    End If
                    If m.GetValue(3) <> "1" Then
                        mResult = "ERROR - Debe marcar la casilla de confirmar"
                        Exit Select
                    End If
                    If System.IO.Directory.Exists(safeRelPath) Then
                        Try
                            System.IO.Directory.Delete(safeRelPath, True)
                            mResult = "OK"
                        Catch ex As Exception
                            mResult = "ERROR: No fue posible eliminar la carpeta"
                        End Try
                        Exit Select
                    End If

                    mResult = "ERROR: La carpeta no existe"

                Case 9020 'Guardar apunte modelo

                    Try
                        Dim ruta As String
                        If Not IsSafeFileName(m.GetValue(1) & ".NSM") Then
                            mResult = "ERROR: Nombre de archivo no válido"
                            Exit Select
                        End If
                        Dim safeRelPath As String = GetSafeChildPath(ModeloDir(), m.GetValue(0))
                        If safeRelPath = "" Then
                            mResult = "ERROR: Ruta no válida"
                            Exit Select
                        End If

                        ruta = Path.Combine(safeRelPath, m.GetValue(1) & ".NSM")

                        If System.IO.File.Exists(ruta) Then
                            System.IO.File.Delete(ruta)
                        End If
                        System.IO.File.WriteAllText(ruta, m.GetValue(2), Encoding.UTF8)

                    Catch ex As Exception
                        mResult = "ERROR: " & ex.ToString()
                        Exit Select
                    End Try
                    mResult = "OK"


                Case 5012, 9021  'Editar apunte modelo

                    Try
                        Dim ruta As String

                        Dim safeRelPath As String = GetSafeChildPath(ModeloDir(), m.HiddenData)
                        If safeRelPath = "" Then
                            mResult = "ERROR: Ruta no válida"
                            Exit Select
                        End If
                        ruta = safeRelPath

                        If System.IO.File.Exists(ruta) Then
                            System.IO.File.Delete(ruta)
                        End If
                        System.IO.File.WriteAllText(ruta, Decode(m.GetValue(1)).Replace(vbLf, vbCrLf), Encoding.UTF8)
                    Catch ex As Exception
                        mResult = "ERROR: " & ex.ToString()
                        Exit Select
                    End Try
                    mResult = "OK"

                Case 5013, 9022 'Borrar apunte modelo

                    If m.GetValue(2) <> "1" Then
                        mResult = "ERROR - Debe marcar la casilla de confirmar"
                        Exit Select
                    End If

                    Dim safeRelPath As String = GetSafeChildPath(ModeloDir(), m.HiddenData)

                    If safeRelPath = "" Then
                        mResult = "ERROR: Ruta no válida"
                        Exit Select
                    End If

                    If Not System.IO.File.Exists(safeRelPath) Then
                        mResult = "ERROR:El apunte modelo no existe"
                        Exit Select
                    End If

                    Try
                        System.IO.File.Delete(safeRelPath)
                        mResult = "OK"
                    Catch ex As Exception
                        mResult = "ERROR: " & ex.ToString()
                    End Try

                Case 10010
                    mResult = SubirApunteModelo(m)

                Case Else
                    mResult = "ERROR - " & m.Funct & " no existe"
            End Select

        Else
            Select Case m.Funct

                Case "IMGCOMPROBAR2"

                    mResult = ComprobarImagenes2(m)

                Case "COSTSHOW"

                    mResult = LeerCentrosCosto(m)
                Case "BuscarAmort"
                    mResult = BuscarAmort(m, DatosDir(""))
                Case "EmpresaPruebas"
                    mResult = EmpresaPruebas(m, DatosDir(""), CommonDir, ConfigDir)

                Case "VisualizarAmortizaciones"

                    Dim ds As New NsAmortizaciones()
                    mResult = ds.DoAmortizaciones(m, DatosDir(""))

                Case "ModificarAmortizaciones"

                    Dim ds As New NsAmortizaciones()
                    mResult = ds.DoModificar(m, DatosDir(""))

                Case "ContabilizarAmortizacion"

                    Dim ds As New NsAmortizaciones()
                    Dim asiento As String
                    asiento = ds.ContabilizarAmortizacion(m, DatosDir(""))
                    If asiento.Trim <> "" Then
                        Dim ws As New WSGrabarAsiento(ConfigDir, DatosDir(""), m.Empresa, False)
                        mResult = ws.GrabaContaSec(asiento, True, False, "", "")
                    Else
                        mResult = "Error: No hay datos para grabar"
                    End If

                Case "CONSOLIDARAMORTIZACIONES"
                    Dim ds As New NsAmortizaciones()
                    ds.ConsolidarAmortizaciones(m, DatosDir(""))

                Case "SUBIRSCAN"


                Case "CopiaSeguridadPROGRESS2"

                    If m.GetOption = 1 Then
                        mResult = DOWNLOAD(m.Empresa, DatosDir(""), DownLoadDir, AppPath, False, ConfigDir())
                    Else
                        mResult = DOWNLOAD(m.Empresa, DatosDir(""), DownLoadDir, AppPath, True, ConfigDir())
                    End If

                Case "PROGRESS2"

                    Dim ha As String() = "Pass 1,Pass 2, Pass 3, Pass 4,5,6,7,8,9,10,11".Split(",")

                    For i As Integer = 0 To 5
                        For j As Integer = 1 To 100 Step 10
                            System.Threading.Thread.Sleep(1000)
                            WriteProgress(j, 100, ha(i) & " - " & j & "%")
                        Next
                    Next
                    WriteProgress(100, 100, "FINISH")
                    mResult = "Emmpresa: " & m.Empresa & " " & "Configdir: " & ConfigDir() & " " & "DatosDir: " & DatosDir("")

                Case "InformecomparativoOK"

                    Dim informe = LgVarios.InformeBajaNoIdentificado("1", DatosDir(""), GlobalDataDir(""), m.Empresa, ConfigDir())
                    FileIO.FileSystem.WriteAllText(ConfigDir() & "Progress.txt", "FINISH", False)
                    mResult = informe


                Case "LInformesPagoAProveedoresInforme"
                    mResult = Calculo_PMP(m, DatosDir(""))

                Case "IsSerialGood"


                Case "3844A"

                    If Not IsSafeFileName(m.GetValue(1)) Then
                        mResult = ""
                        Exit Select
                    End If
                    Dim mb As String = VBADir(False) & m.GetValue(1)

                    If File.Exists(mb) Then
                        File.Copy(mb, AppPath & "\" & DownLoadDir() & "\" & m.GetValue(1), True)
                        mResult = m.GetValue(1)
                    Else
                        mResult = ""
                    End If

                Case "LEVisuPlan"
                    mResult = VisuPlan(m)

                Case "LRetencionesConfigGrabaRetenciones"
                    mResult = PutClaveRetenciones(m, DatosDir(""))
                Case "LRetencionesInformeAcumulados"
                    mResult = AcumuladosRetenciones(m, DatosDir(""))
                Case "LRetencionesConsultaLibroRetenciones"
                    mResult = ConsultarLibroRetenciones(m, DatosDir(""))
                Case "LRetencionesGrabarRegistroRetenciones"

                    mResult = LibroRetencionesGrabarRegistro(m)

                Case "LNaturalezaCuentasConfigGrabaNaturaleza"
                    mResult = PutClaveNaturalezaCuentas(m, DatosDir(""))


                Case "LNaturalezaCuentasConsultaNaturalezaCuentas"
                    mResult = Leer_cuentas_Naturaleza(m, DatosDir(""), GetCuentasIVA())
                Case "LNaturalezaCuentasGrabarNaturalezaCuentas"
                    mResult = GrabarRegistroNaturalezaCuentas(m, DatosDir(""))


                Case "LFuncionesVariasCambiarMayMin"
                    mResult = CambiarMayMin(m, DatosDir(""))
                Case "LFuncionesVariasCambiarTamanoCuenta"
                    mResult = AjustarTamanoCuentas(m, DatosDir(""))
                Case "LFuncionesVariasPasarFacturaAReferencia"
                    mResult = PasarAReferencia(m, DatosDir(""))
                Case "LFuncionesVariasRecalcEuros"
                    mResult = RecalcularEuros(m, DatosDir(""))
                Case "LFuncionesVariasImprimirPlanContable"
                    mResult = ImprimirPlanContable(m, DatosDir(""))

                Case "ConfiguracionGrabaConfig" 'Config
                    mResult = GrabarConfig(m)


                Case "ImprimirCartera"
                    mResult = ImprimirCartera(m, DatosDir(""), ConfigDir())
                Case Else
                    mResult = ""
            End Select
        End If

        Return mResult

    End Function

End Class
