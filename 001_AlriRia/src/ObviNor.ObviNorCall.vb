Imports System.Xml
Imports System.IO
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Net
Imports AlriRia.MainMenu
Imports NSFileControl4

Partial Friend Class ObviNor


    Public Function ObviNorCall(ByVal StrXML As String) As String
        Try

            If Not StrXML.StartsWith("<?xml") Then
                StrXML = HttpUtility.UrlDecode(StrXML)
                If Not StrXML.StartsWith("<?xml") Then
                    Return "MSG: Formato no correcto"
                End If
            End If
            Dim Repetidor As Boolean = False
            AppPath = SvrMapPath()

            If Not GetId(StrXML) Then Return "ERROR: ID INCORRECTO"
VuelveAEmpezar:

            Dim XR As XmlTextReader = CreateSafeXmlTextReader(StrXML)
            While XR.Read
                If XR.NodeType = XmlNodeType.Element Then
                    Select Case Trim(UCase(XR.Name))
                        Case "CNSII"
                            Dim CSII As New CNSII
                            SetCNSII(CSII)
                            XR.Read()
                            Return CSII.CNSIISelectorFuncion(XR.Value)
                        Case "COPIADEIMAGENES"
                            XR.Read()
                            Try
                                Dim parametros As String() = Split(XR.Value, "|")
                                Dim empresa As String = GetEmpresa(XR)
                                Dim strFichDatos = String.Concat(DatosDir(""), empresa, "\", parametros(0))
                                If Not EstaDentroDeCarpeta(String.Concat(DatosDir(""), empresa, "\"), strFichDatos) OrElse
                                   Not EstaDentroDeCarpeta(UpLoadDir, String.Concat(UpLoadDir, parametros(0))) OrElse
                                   Not EstaDentroDeCarpeta(UserDir(), parametros(1)) Then
                                    Return "ERROR: Nombre de archivo no válido"
                                End If
                                If Not File.Exists(String.Concat(UpLoadDir, parametros(0))) Then
                                    FileCopy(String.Concat(DatosDir(""), empresa, "\", parametros(0)), String.Concat(UpLoadDir, parametros(0)))
                                End If
                                If Not Directory.Exists(parametros(1)) Then
                                    Directory.CreateDirectory(parametros(1))
                                End If
                                If Not File.Exists(String.Concat(parametros(1), parametros(0))) Then
                                    FileCopy(String.Concat(DatosDir(""), empresa, "\", parametros(0)), String.Concat(parametros(1), parametros(0)))
                                End If
                            Catch ex As Exception
                                Return String.Concat("ERROR: ", ex.ToString)
                            End Try
                            Return ""
                        Case "GETINFO"
                            XR.Read()
                            Return New WSGetInfo(ConfigDir, DatosRaiz, DatosDir, XR.Value, EmpName).GetWSInfo
                        Case "SETINFO"
                            XR.Read()
                            Return New WSGetInfo(ConfigDir, DatosRaiz, DatosDir, XR.Value, EmpName).SetWSInfo
                        Case "TEST"
                            Dim x As String = "" &
                        "SrvMapPath" & ControlChars.Tab & SvrMapPath() & ControlChars.CrLf &
                        "AppPath" & ControlChars.Tab & AppPath & ControlChars.CrLf &
                        "RootDir" & ControlChars.Tab & RootDir() & ControlChars.CrLf &
                        "UploadDir" & ControlChars.Tab & UpLoadDir() & ControlChars.CrLf &
                        "UploadDirExcel" & ControlChars.Tab & UpLoadDirExcel() & ControlChars.CrLf &
                        "ConfigDir" & ControlChars.Tab & ConfigDir() & ControlChars.CrLf

                            XR.Read()
                            Return x & New WSTest(DatosRaiz, ConfigDir, DatosDir, XR.Value, EmpName).EXE
                        Case "CONTEXTUAL"
                            XR.Read()
                            Dim myWSContextual = New WSContextual(ConfigDir, DatosDir, UpLoadDir, XR.Value, EmpName) _
                                    With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName}
                            Dim strBorrar As String = myWSContextual.EXE
                            If strBorrar.StartsWith("BORRAR") Then
                                Dim empcort = EmpName.Substring(EmpName.LastIndexOf("\") + 1)
                                empcort = empcort.Substring(0, empcort.Length - 4)
                                BorrarExtractos(empcort)
                                Return strBorrar.Substring(7)
                            Else
                                Return strBorrar
                            End If

                        Case "APUNTEMODELO"
                            XR.Read()
                            Return New WSApunteModelo(ConfigDir, DatosDir, XR.Value, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName}.EXE

                        Case "LPREVISIONLIQUIDEZ"
                            XR.Read()
                            Return New WsPrevisionLiquidez(ConfigDir, DatosDir, XR.Value, EmpName, RootDir).EjecutaFunction(XR.Value)
                        Case "LPARTIDASVIVAS"
                            XR.Read()
                            Return New WsPartidasVivas(ConfigDir, DatosDir, XR.Value, EmpName).EjecutaFunction(XR.Value)
                        Case "LPERIODIFICACIONES"
                            XR.Read()
                            Return New WsPeriodificaciones(ConfigDir, DatosDir, XR.Value, EmpName).EjecutaFunction(XR.Value)
                        Case "LCONCILIACIONBANCARIA"
                            XR.Read()
                            Return New WsConciliacion(ConfigDir, DatosDir, XR.Value, EmpName, Q43Dir(), Q43Dir("PlantillasExcel"), UpLoadDir) With {.User = Usuario}.EjecutaFunction(XR.Value)
                        Case "LPRESUPUESTOS"
                            XR.Read()
                            Return New WsPresupuestos(ConfigDir, DatosDir, XR.Value, EmpName).EjecutaFunction(XR.Value)
                        Case "LINFORMESV"
                            XR.Read()
                            Return New WsInformesV(ConfigDir, DatosDir, XR.Value, EmpName, RootDir).EjecutaFunction(XR.Value)

                        Case "CREA_ZONAS"
                            Return Crea_Zonas(GetEmpresa(XR))
                        Case "LHELPME"
                            XR.Read()
                            Return New WsHelpMe(ConfigDir, DatosDir, XR.Value, EmpName).EjecutaFunction(XR.Value)
                        Case "CONFIGURACION"
                            XR.Read()
                            Return New Configuracion(ConfigDir, DatosDir, EmpName, GlobalDataDir(""), DatosComunesDir) With {
                                    .User = Usuario, .UserName = UserName}.EjecutaFunction(XR.Value)

                        Case "MODULOELECTRICAS"
                            XR.Read()
                            Return New WsElectricas(ConfigDir, DatosDir, "", EmpName, GlobalDataDir(), DatosElectricasDir()).EjecutaFunction(XR.Value)
                        Case "LEERCECOS"
                            XR.Read()
                            Return New WsElectricas(ConfigDir, DatosDir, "", EmpName, GlobalDataDir(), DatosElectricasDir()).EjecutaFunction("LEERCECOS|")
                        Case "LNATURALEZADELASCUENTAS"
                            XR.Read()
                            Return New WsNaturalezaCuentas(ConfigDir, DatosDir, XR.Value, EmpName,
                                                           RootDir,
                                                           GetCuentasIVA).EjecutaFunction(XR.Value)
                        Case "LIBROIVA"
                            XR.Read()
                            Return New WSLibroIva(ConfigDir, DatosDir, XR.Value, EmpName).Exe
                        Case "ID"
                        Case "STATS"
                            Return Stats()
                        Case "GETTIPOUSER"
                            Return GetTipoUser(StrXML)
                        Case "COMANDO"
                            Return "DO COMANDO"
                        Case "MODIFICAIMAGENES"
                            XR.Read()
                        Case "MODIFICARTITULO"
                        Case "NSMENUJSON", "NSMENU"

                            If InStr(StrXML, "<FUNCT>ConfiguracionHTML2</FUNCT>") > 0 Then
                                Return GrabaConfigHtml(StrXML)
                            End If
                            Dim tmpTitulo As String = ""
                            If UCase(XR.Name) = "NSMENUJSON" Then
                                XR.Read()


                                Dim miMenu = New JavaScriptSerializer().Deserialize(Of Menu)(XR.Value)
                                If miMenu.FunctWS.Length > 0 Then
                                    miMenu.Funct = miMenu.FunctWS
                                End If
                                If miMenu.Empresa = "" Then
                                    miMenu.Empresa = GetEmpresa(XR)
                                End If
                                tmpTitulo = ProcessMenu(miMenu, Repetidor)
                            Else
                                tmpTitulo = ProcessMenu(XML2Menu(XR), Repetidor)

                            End If

                            If IsNothing(tmpTitulo) Then
                                Return ""
                            End If
                            If tmpTitulo.StartsWith("FAVORITO") Then
                                Try
                                    tmpTitulo = tmpTitulo.Substring(tmpTitulo.IndexOf(":") + 1)
                                    Dim tmpFav As String()
                                    tmpFav = Split(tmpTitulo, vbTab)

                                    Dim strDirFavoritos As String = String.Concat(ConfigDir, "FAVORITOS")
                                    If Not Directory.Exists(strDirFavoritos) Then
                                        Directory.CreateDirectory(strDirFavoritos)
                                    End If
                                    Dim strFichFavorito As String = String.Concat(strDirFavoritos, "\", tmpFav(1))
                                    If Not EstaDentroDeCarpeta(String.Concat(strDirFavoritos, "\"), strFichFavorito) Then
                                        Return "ERROR:Nombre de favorito no válido"
                                    End If
                                    System.IO.File.WriteAllText(strFichFavorito, StrXML)
                                    Dim myHV As New H_varios
                                    SetHV(myHV)
                                    myHV.PutFavorito(tmpTitulo, GetArchivoFavoritos("S"))
                                    myHV.PutFavorito(tmpTitulo, GetArchivoFavoritos("E"))
                                    Return "FAVORITO"
                                Catch ex As Exception
                                    Return "ERROR:" & ex.Message
                                End Try
                            Else
                                Return tmpTitulo
                            End If

                        Case "CNENLACE"
                            XR.Read()
                            Dim ElementoMenuLateral As String = XR.Value
                            Dim EnlaceAEmpresa As String = GetRDR(XR, "DATOS")
                            If Trim(ElementoMenuLateral.ToUpper) = "CONSULTARCARPETAS" Then
                                Return LeerCarpetasSelvoRio()
                            ElseIf Trim(ElementoMenuLateral.ToUpper) = "CONSULTAREMPRESAS" Then
                                If EnlaceAEmpresa.StartsWith("\") Then EnlaceAEmpresa = Mid(EnlaceAEmpresa, 2)
                                If EnlaceAEmpresa.EndsWith("\") Then EnlaceAEmpresa = Mid(EnlaceAEmpresa, 1, Len(EnlaceAEmpresa) - 1)
                                Return LeerEmpresasPorCarpeta2(EnlaceAEmpresa)
                            End If
                            With New WsEnlace(ConfigDir, GlobalDataDir, DatosDir, EmpName) _
                            With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName}
                                Select Case ElementoMenuLateral.ToUpper
                                    Case "LEERCENTROSCOSTO"
                                        Return LeerCentrosCosto("0", "9", "0", EmpName)
                                    Case "LEERTIPOSIVA"
                                        Return ClipTiposIva(EmpName)
                                    Case "LEERDIARIOS"
                                        Return AlriRia.MainMenu.SharedSubs.LeerConcepto2("DIARIOS", ConfigDir)
                                    Case "LEERCANALES"
                                        Return AlriRia.MainMenu.SharedSubs.LeerConcepto2("CANAL", ConfigDir)
                                    Case "GETTOTALWS"
                                        Return GetTotal(EnlaceAEmpresa)
                                    Case Else
                                        Return .MenuIntermedio(ElementoMenuLateral, EnlaceAEmpresa)
                                End Select
                            End With
                        Case "GRAFICOS"
                            XR.Read()
                            Return New WSChart(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName}.GraphVarios(XR.Value)
                        Case "RATIOS"
                            XR.Read()
                            Return New WSRatios(ConfigDir, DatosDir, VBADir(False), EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName}.Consultar(XR.Value)
                        Case "AMORT"
                            XR.Read()
                            Return New WSAmortizacion(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName, .GC = Me("ConfiguracionAmortizacion", "00")}.Consultar(XR.Value)
                        Case "RENUMERARCODIGOELEMENTOAMORTIZACION"
                            XR.Read()
                            Return New WSAmortizacion(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName, .GC = Me("ConfiguracionAmortizacion", "00")}.RENUMERARCODIGOELEMENTOAMORTIZACION(XR.Value)
                        Case "REVISARBAJASYFINALIZACION"
                            XR.Read()
                            Return New WSAmortizacion(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName, .GC = Me("ConfiguracionAmortizacion", "00")}.RevisarBajasyFinalizacion(XR.Value)
                        Case "CONTABILIZARBAJASYFINALIZACION"
                            XR.Read()
                            Dim strBajas As String = New WSAmortizacion(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName, .GC = Me("ConfiguracionAmortizacion", "00")}.ContabilizarBajas(XR.Value)
                            Return New WSGrabarAsiento(ConfigDir, DatosDir, EmpName, False).GrabaContaSec(strBajas, True)
                        Case "IGUALARCUENTAACTIVOCONCODIGO"
                            XR.Read()
                            Return New WSAmortizacion(ConfigDir, DatosDir, EmpName) With {.AppPath = AppPath, .Menu = Nothing, .ID = ID, .User = Usuario, .UserName = UserName, .GC = Me("ConfiguracionAmortizacion", "00")}.IgualarCuentaActivoConCodigo()
                        Case "BALSS"
                            XR.Read()
                            Return BalSS(XR.Value.Split(vbTab))
                        Case "GETSALDOS"
                            XR.Read()
                            Return GetSaldos(XR.Value)
                        Case "GETSALDOSORT"
                            XR.Read()
                            Return GetSaldoSort(XR.Value)
                        Case "PROCESSGRID"
                            XR.Read()
                            Dim gc As New GridCtrl
                            SetHV(gc)
                            Return gc.ProcessGrid(XR.Value)
                        Case "CREAREMPRESA"
                            XR.Read()
                            Dim EmpresaNueva As String = XR.Value
                            Dim EmpresaOrigen As String = GetEmpresa(XR)
                            Dim TextoProceso As String = GetRDR(XR, "VALOR")
                            Return NoStrict.CrearEmpresa(EmpresaNueva, TextoProceso, EmpresaOrigen, DatosDir, CommonDir)

                        Case "GRABARCONTASEC", "GRABARCONTASEC3"
                            If InStr(Trim(UCase(XR.Name)), "3") <> 0 Then
                                Return GrabarContaSec(XR, True)
                            Else
                                Return GrabarContaSec(XR)
                            End If
                        Case "GRABARCONTASEC2"
                            XR.Read()
                            Dim gctti As String = ""
                            Try
                                gctti = New WSGrabarAsiento(ConfigDir, DatosDir, EmpName, False).GrabaContaSec(XR.Value, False)
                            Catch ex2 As Exception
                                gctti = "ERROR" + ex2.Message
                            End Try
                            Return gctti
                        Case "GRABARPLANSEC"
                            Return GrabarPlanSec(XR)
                        Case "VISU"
                            XR.Read()
                            Dim strNREF As String = XR.Value
                            Return Visu(GetEmpresa(XR), strNREF)
                        Case "USERAGENT"
                            Return HttpContext.Current.Request.UserAgent
                        Case "FAVORITO"
                            Dim selectedOpt As String
                            XR.Read()
                            selectedOpt = XR.Value
                            Dim strDirFav As String = String.Concat(ConfigDir, "FAVORITOS\")
                            Dim strFichFav As String = String.Concat(strDirFav, selectedOpt)
                            If Not EstaDentroDeCarpeta(strDirFav, strFichFav) Then
                                Return "ERROR: Nombre de favorito no válido"
                            End If
                            StrXML = System.IO.File.ReadAllText(strFichFav)
                            EmpName = GetEmpresa(XR)
                            StrXML = XMLReplace(StrXML, "EMPRESA", EmpName)
                            Repetidor = True
                            GoTo VuelveAEmpezar

                        Case "GETFAVORITO", "GETFAVORITOM", "GETFAVORITOE"
                            Dim Archivo As String = GetArchivoFavoritos(XR.Name)
                            XR.Read()
                            Dim sComando = XR.Value
                            EmpName = GetEmpresa(XR)
                            Dim H_V As New H_varios
                            SetHV(H_V)
                            Dim Fav = New Favorito
                            Fav = H_V.GetFavorito(sComando, Archivo)
                            Return Fav.COMANDO + ControlChars.Tab + Fav.ARCHIVO + ControlChars.Tab + Fav.VARIOS + ControlChars.Tab + Fav.IP + ControlChars.Tab + Fav.IMAGE + ControlChars.Tab + Fav.TOOLTIP

                        Case "GETALLFAVORITOS", "GETALLFAVORITOSE", "GETALLFAVORITOSM"
                            Dim Archivo As String = GetArchivoFavoritos(XR.Name)
                            XR.Read()
                            Dim sEmpresa As String = XR.Value
                            EmpName = GetEmpresa(XR)
                            Dim H_V As New H_varios
                            SetHV(H_V)
                            Return H_V.GetAllFavoritos(Archivo)
                        Case "GETPREVIOASTO"
                            XR.Read()
                            Dim NumeroAsiento As String = XR.Value
                            Return GetPrevioAsiento(GetEmpresa(XR), NumeroAsiento)
                        Case "PUTFAVORITO"

                            Dim archivo As String = GetArchivoFavoritos(XR.Name)
                            XR.Read()
                            Dim Hv As New H_varios : SetHV(Hv)
                            Hv.PutFavorito(XR.Value, archivo)
                            Return Hv.PutFavorito(XR.Value, GetArchivoFavoritos("E"))

                        Case "PUTFAVORITOE", "PUTFAVORITOM"
                            Dim archivo As String = GetArchivoFavoritos(XR.Name)
                            XR.Read()
                            Dim Hv As New H_varios
                            SetHV(Hv)
                            Dim FavoritoPreExistente As String = Hv.GetFavoritoStandard(XR.Value)
                            If FavoritoPreExistente = "" Then
                                FavoritoPreExistente = Hv.GetFavoritoPersonal(XR.Value, GetArchivoFavoritos(""))
                            End If
                            If FavoritoPreExistente = "" Then
                                Return ""
                            Else
                                Return Hv.PutFavorito(FavoritoPreExistente, archivo)
                            End If


                        Case "ELIMINARFAVORITO", "ELIMINARFAVORITOE", "ELIMINARFAVORITOM"
                            Dim archivo As String = GetArchivoFavoritos(XR.Name)
                            XR.Read()
                            Dim Hv As New H_varios
                            SetHV(Hv)
                            Return Hv.EliminarFavorito(XR.Value, archivo)
                        Case "GETNOTAS"
                            XR.Read()
                            Return GetNotas(XR.Value)
                        Case "GETQ43"
                            Return GetQ43()
                        Case "GETQ43EXCEL"
                            Return GetQ43Excel()
                        Case "GETQ43PLANTILLASEXCEL"
                            Return GetQ43PlantillasExcel()
                        Case "MODIFICARPLAN"
                            Return ModificarPlan(XR, "PLANC")
                        Case "MODIFICARCENTRO"
                            Return ModificarPlan(XR, "COSTO")
                        Case "EXCEL"
                            XR.Read()
                            Dim IndicePersonalizado As String = XR.Value
                            If IndicePersonalizado.ToUpper.EndsWith(".XLSX") Then
                                Dim ex As New ExcelVBA
                                SetHV(ex)
                                Return ex.ProcesarExcelVBA(IndicePersonalizado, 0, Nothing)
                            Else

                                EmpName = GetEmpresa(XR)

                                Dim H_V As New H_varios
                                SetHV(H_V)
                                CleanUpDir(String.Concat(AppPath, "\", DownLoadDir))
                                Dim pRango(5) As String
                                Return H_V.ProcesarExcelHoja(EmpName, IndicePersonalizado, String.Concat(AppPath, "\", DownLoadDir, "\"), pRango)
                            End If
                        Case "RESTAURACOPIA"
                            Select Case Me("RESTAURACOPIA", "")
                                Case "2"
                                    Return RestauraCopia(2)
                                Case "3"
                                    Return RestauraCopia(3)
                                Case Else
                                    Return ""
                            End Select
                        Case "ULTIMOSAPUNTES"
                            Return UltimosApuntes(GetEmpresa(XR), True).Replace(vbNullChar, " ")
                        Case "ULTIMOSAPUNTES2"
                            Return UltimosApuntes(GetEmpresa(XR), False)
                        Case "BORRAREMPRESARELACIONADA"
                            XR.Read()
                            Dim egBorrar As String = XR.Value
                            Dim ic As Integer = 0
                            Dim EmpRelacionadas As New Text.StringBuilder
                            If Not GetTotal("EmpresasRelacionadasPorEmpresa") = "999" Then
                                Do
                                    ic += 1
                                    If GetTotal("EmpRelW" & ic).Contains(egBorrar) Then PutTotal("EmpRelW" & ic, "")

                                Loop While ic < 31
                                Dim EmpRelTmp As String = ""
                                Dim ja As Integer = 2
                                ic = 1
                                Do

                                    If GetTotal("EmpRelW" & ic) = "" Then
                                        EmpRelTmp = GetTotal("EmpRelW" & ja)
                                        While EmpRelTmp = ""
                                            ja += 1
                                            EmpRelTmp = GetTotal("EmpRelW" & ja)
                                            If ja > 30 Then Exit Do
                                        End While
                                        PutTotal("EmpRelW" & ic, EmpRelTmp)
                                        PutTotal("EmpRelW" & ja, "")
                                    End If
                                    ja += 1
                                    ic += 1
                                Loop While ic < 31
                                Main1.CopyEmpresasRelacionadas(DatosDir, EmpName)
                            Else
                                Dim EmpRelTmp As String = ""
                                Do
                                    ic += 1
                                    EmpRelTmp = Me("EmpRelW" & ic, "")
                                    If EmpRelTmp = "" Or EmpRelTmp.Contains("no existe") Then Exit Do

                                    EmpRelacionadas.Append(EmpRelTmp & "|")
                                Loop
                            End If
                            Return EmpRelacionadas.ToString
                        Case "GRABAREMPRESARELACIONADA"
                            XR.Read()
                            Dim EmpRelWTt As String = XR.Value
                            Dim egValor As String = EmpRelWTt.Substring(0, EmpRelWTt.IndexOf(vbTab))
                            Dim ig As Integer = 0
                            Dim EmpRelacionadas As New Text.StringBuilder
                            Dim EncontradoRepetido As Boolean = False
                            If Not GetTotal("EmpresasRelacionadasPorEmpresa") = "999" Then
                                Dim Empresaarelacionar As String
                                Do
                                    ig += 1
                                    Empresaarelacionar = GetTotal("EmpRelW" & ig)
                                    If Empresaarelacionar = "" Then Exit Do
                                    If Empresaarelacionar.Contains("no existe") Then Continue Do
                                    Dim empbase = Empresaarelacionar.Substring(0, Empresaarelacionar.IndexOf(vbTab))
                                    If Not IO.File.Exists(String.Concat(DatosDir, empbase, ".nst")) Then
                                        PutTotal("EmpRelW" & ig, "no existe")
                                    Else
                                        If empbase = egValor Then
                                            If EncontradoRepetido Then
                                                PutTotal("EmpRelW" & ig, "no existe")
                                            Else
                                                PutTotal("EmpRelW" & ig, EmpRelWTt)
                                                EncontradoRepetido = True
                                            End If
                                        End If
                                    End If

                                Loop
                                If EncontradoRepetido = False Then
                                    ig = 0
                                    Do
                                        ig += 1
                                        Empresaarelacionar = GetTotal("EmpRelW" & ig)
                                        If Empresaarelacionar = "" Or Empresaarelacionar.Contains("no existe") Then Exit Do
                                    Loop
                                    PutTotal("EmpRelW" & ig, EmpRelWTt)
                                End If

                                Dim EmpresasRelacionadas As String = Main1.GetEmpresasRelacionadas(DatosDir, EmpName)
                                Dim empnor = EmpName.Substring(EmpName.LastIndexOf("\") + 1)
                                empnor = empnor.Substring(0, empnor.Length - 4)

                                If Not EmpresasRelacionadas.Contains(empnor) Then
                                    Do
                                        ig += 1
                                        Empresaarelacionar = GetTotal("EmpRelW" & ig)
                                        If Empresaarelacionar = "" Or Empresaarelacionar.Contains("no existe") Then Exit Do
                                    Loop
                                    PutTotal("EmpRelW" & ig, String.Concat(empnor, vbTab, empnor))

                                End If
                                Main1.CopyEmpresasRelacionadas(DatosDir, EmpName)

                            Else

                                Dim EmpRelTmp = "x"
                                Do
                                    ig += 1
                                    EmpRelTmp = Me("EmpRelW" & ig, "")
                                    If EmpRelTmp = "" Or EmpRelTmp.Contains("no existe") Then Exit Do
                                    EmpRelacionadas.Append(EmpRelTmp & "|")
                                Loop
                            End If
                            Return EmpRelacionadas.ToString
                        Case "EMPRESASRELACIONADAS"
                            Dim ie As Integer = 0
                            Dim EmpRelacionadas As New Text.StringBuilder
                            If Not GetTotal("EmpresasRelacionadasPorEmpresa") = "999" Then
                                Return Main1.GetEmpresasRelacionadas(DatosDir, EmpName)
                            End If
                            Dim EmpRelTmp As String
                            Do
                                ie += 1
                                EmpRelTmp = Me("EmpRelW" & ie, "")
                                If EmpRelTmp = "" Or EmpRelTmp.Contains("no existe") Then Exit Do
                                EmpRelacionadas.Append(EmpRelTmp & "|")
                            Loop
                            Return EmpRelacionadas.ToString
                        Case "GETMAXAUX"
                            Return Main1.GetMaxAux(GetTotal("AUX", GetEmpresa(XR)))
                        Case "GETLISTASEXTRA"
                            Return Main1.GetListasExtra(ConfigDir)
                        Case "GETDATALISTAEXTRA"
                            XR.Read()
                            Return Main1.GetDataListaExtra(XR.Value, ConfigDir)
                        Case "PUTDATALISTAEXTRA"
                            Return Main1.PutDataListaExtra(XR, ConfigDir)
                        Case "BORRARLISTAEXTRA"
                            Return Main1.BorrarListaExtra(XR, ConfigDir)
                        Case "GRABARAMORT"
                            XR.Read()
                            Return Main1.GrabarAmort(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "DATOSAMORT"
                            XR.Read()
                            Return Main1.GetDatosAmort(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "GRABAAMORTCONFIG"
                            XR.Read()
                            Return Main1.GRABAAMORTCONFIG(XR.Value, GetEmpresa(XR), DatosDir, ConfigDir)
                        Case "GETCONFIGAMORT"
                            Dim pathDir As String = ""
                            Dim pathDirUsada As String = ConfigDir()
                            If Me("ConfiguracionAmortizacion", "00") = "1" Then
                                pathDirUsada = DatosDir()
                                pathDir = GetComun(GetEmpresa(XR))
                            End If
                            Return NoStrict.GetConfigAmort(pathDirUsada, ConfigDir, pathDir)
                        Case "BORRARELEMENTO"
                            XR.Read()
                            Return Main1.BORRARELEMENTO(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "GLOBALCONFIG"
                            XR.Read()
                            Return Me(XR.Value, "")
                        Case "WRITEGLOBALCONFIG"
                            XR.Read()
                            Dim myDatos As String() = Split(XR.Value, vbTab)
                            Dim Multitabla As Boolean = False
                            If (myDatos.Length = 3) Then
                                If (myDatos(2) = "1") Then
                                    Multitabla = True
                                End If
                            End If
                            If Multitabla Then
                                Dim ig As Integer = 0
                                Do
                                    Me(myDatos(0), Right("00" & ig, 2)) = myDatos(1)
                                    ig += 1
                                Loop While ig < 100

                            Else
                                Me(myDatos(0), "") = myDatos(1)
                            End If
                            Return ""
                        Case "DATOSDIR"
                            Return DatosDir()
                        Case "USERDIR"
                            Return UserDir()
                        Case "EMPRESAEXISTS"
                            XR.Read()
                            Try

                                Dim FicheroNST As String = String.Concat(DatosDir(), XR.Value)
                                If Not EstaDentroDeCarpeta(DatosDir(), FicheroNST) Then Return "NO"
                                If FicheroNST.Length <> FicheroNST.Trim.Length Then
                                    If File.Exists(String.Concat(FicheroNST, ".nst")) Then
                                        Rename(String.Concat(FicheroNST, ".nst"), String.Concat(FicheroNST.Trim, ".nst"))

                                    End If
                                End If
                                FicheroNST = String.Concat(FicheroNST.Trim, ".nst")
                                If Not File.Exists(FicheroNST) Then Return "NO"
                                Dim ArchivoNST As Integer = FreeFile()
                                Dim c As String = "  "
                                FileOpen(ArchivoNST, FicheroNST,
                                 OpenMode.Binary,
                                 OpenAccess.ReadWrite,
                                 OpenShare.Shared,
                                 -1)
                                FileGet(ArchivoNST, c, 1, False)
                                FileClose(ArchivoNST)
                                If c < "00" Or c > "99" Then
                                    File.Delete(FicheroNST)
                                    Return "NO"
                                End If

                                ' The stored password is not handed out: only whether there is one.
                                Return If(GetTotal("PASSWORD1", XR.Value).Trim = "", "", "CLAVE")
                            Catch ex As Exception
                                Return "ERROR:" & ex.Message
                            End Try

                        Case "ANALITICACUENTAS"
                            Return AnaliticaCuentas(XR)

                        Case "LEERANALITICAPORENLACE"
                            XR.Read()
                            Dim cuentaEnlaceAna As String = XR.Value
                            Dim FInta As NSFile = New NSFile("", "", False)
                            OpenTable2(FInta, EmpName, DatosDir, If(GET_TOTAL("ModuloElectricas", EmpName) = "1", "MELEC", "ANALI"))
                            Dim tContexto = LeerAnaliticaPorEnlace(FInta, 0, "0", cuentaEnlaceAna, DatosDir, EmpName, ConfigDir())
                            FInta.CloseDB()
                            Return tContexto.Datos
                        Case "LEERIVAENLACE"
                            XR.Read()
                            Dim cuentaEnlaceIva As String = XR.Value
                            Return LeerIVAEnlace("0", cuentaEnlaceIva, DatosDir, EmpName, ConfigDir())

                        Case "LEERCARTERAENLACE"
                            XR.Read()
                            Dim cuentaEnlaceCartera As String = XR.Value
                            Return LeerCARTERAEnlace(0, "0", cuentaEnlaceCartera, DatosDir, EmpName, ConfigDir()).Datos
                        Case "SHOWCOPIAS"
                            Return ShowCopias()
                        Case "SHOWARCHIVOS"
                            Return ShowArchivos()
                        Case "ALTAUSUARIO"
                            Return AltaUsuario(XR)
                        Case "CREARCTA"
                            Return CrearCTA(XR)
                        Case "LEERDIARIO"
                            Return LeerDiario(XR)
                        Case "MASDIARIO"
                            XR.Read()
                            Return MasDiario(XR.Value, GetEmpresa(XR))
                        Case "DOWNLOAD1"
                            XR.Read()
                        Case "DOWNLOAD2"
                            XR.Read()
                        Case "UPLOAD"
                            XR.Read()
                            Return UPLOAD(XR.Value, DatosDir, True)
                        Case "COPIARPDF"
                            XR.Read()
                            Try
                                Dim archivoMio As String = XR.Value
                                Dim empmia As String = GetEmpresa(XR)
                                If Not EstaDentroDeCarpeta(UpLoadDir, String.Concat(UpLoadDir, archivoMio)) OrElse
                                   Not EstaDentroDeCarpeta(String.Concat(DatosDir(), empmia, "\"), String.Concat(DatosDir(), empmia, "\", archivoMio)) Then
                                    Return "ERROR: Nombre de archivo no válido"
                                End If
                                If File.Exists(String.Concat(UpLoadDir, archivoMio)) Then
                                    If Not Directory.Exists(String.Concat(DatosDir(), empmia)) Then
                                        Directory.CreateDirectory(String.Concat(DatosDir(), empmia))
                                    End If
                                    FileCopy(String.Concat(UpLoadDir, archivoMio), String.Concat(DatosDir(), empmia, "\", archivoMio))
                                    File.Delete(String.Concat(UpLoadDir(), archivoMio))
                                End If
                            Catch ex As Exception
                                Return String.Concat("ERROR: ", ex.ToString)
                            End Try
                            Return ""
                        Case "COPIARPDF2"
                            XR.Read()
                            Try
                                Dim archivos As String() = XR.Value().Split(",")
                                Dim PdfDir As String = String.Concat(DatosDir, GetEmpresa(XR), "\")
                                If (IO.File.Exists((String.Concat(PdfDir, archivos(0))))) Then
                                    If Not EstaDentroDeCarpeta(PdfDir, String.Concat(PdfDir, archivos(0))) OrElse
                                       Not EstaDentroDeCarpeta(PdfDir, String.Concat(PdfDir, archivos(1))) Then
                                        Return "ERROR: Nombre de archivo no válido"
                                    End If
                                    If archivos(0) <> archivos(1) Then
                                        FileCopy(String.Concat(PdfDir, archivos(0)), String.Concat(PdfDir, archivos(1)))
                                    End If
                                End If
                            Catch ex As Exception
                                Return String.Concat("ERROR: ", ex.ToString)
                            End Try
                            Return ""
                        Case "COPIARIMAGE"
                            XR.Read()
                            Try
                                Dim archivoMio As String = XR.Value
                                Dim empmia As String = GetEmpresa(XR)
                                Dim dirdest As String = String.Concat(DatosDir, empmia, "\Images\", Format(Now, "yyMMdd"))
                                If Not EstaDentroDeCarpeta(UpLoadDir, String.Concat(UpLoadDir, archivoMio)) OrElse
                                   Not EstaDentroDeCarpeta(String.Concat(dirdest, "\"), String.Concat(dirdest, "\", archivoMio)) Then
                                    Return "ERROR: Nombre de archivo no válido"
                                End If
                                If File.Exists(String.Concat(UpLoadDir, archivoMio)) Then
                                    If Not Directory.Exists(dirdest) Then
                                        Directory.CreateDirectory(dirdest)
                                    End If
                                    FileCopy(String.Concat(UpLoadDir, archivoMio), String.Concat(dirdest, "\", archivoMio))
                                End If
                                File.Delete(String.Concat(UpLoadDir, archivoMio))
                            Catch ex As Exception
                                Return String.Concat("ERROR: ", ex.ToString)
                            End Try
                            Return ""
                        Case "COPIARASIENTO"
                            XR.Read()
                            Return CopiarAsiento(XR.Value)
                        Case "LEERFILTRO"
                            Return Main2.LeerFiltro(DatosDir)
                        Case "ANULARASIENTO"
                            Return AnularAsiento(XR)
                        Case "LEERASIENTO"
                            Return LeerAsiento(XR)
                        Case "GETTOTAL"
                            Return GetTotalX(XR)
                        Case "PUTTOTAL"
                            Return PutTotalX(XR)
                        Case "LEERCUENTA"
                            Return LeerCuenta(XR)
                        Case "LEERLIBROIVA"
                            Return LeerLibroIVA(XR)
                        Case "LEERPLAN"
                            Return LeerPlan(XR)
                        Case "LEERPLAN1"
                            Return LeerPlan1(XR)
                        Case "LEERPLAN2"
                            Return LeerPlan2(XR)
                        Case "LEERPLAN4"
                            Return LeerPlan4(XR)
                        Case "LEEREXTRACTO"
                            Return LeerExtracto(XR)
                        Case "LEEREXTRACTO1"
                            Return LeerExtracto1(XR)
                        Case "LEEREXTRACTO2"
                            Return LeerExtracto2(XR)
                        Case "LEEREXTRACTO3"
                            XR.Read()
                            Dim Plan As String = XR.Value
                            Dim Empresa As String = GetEmpresa(XR)
                            Dim AAsientos As String = LeerExtracto3(Plan, Empresa)
                            Dim titulos2 As String = "Cuenta,Fecha,Asiento,Descripcion,Referencia,Debe,Haber,Saldo"
                            Dim tamanos2 As String = "20,5,8,0,0,7,7,7"
                            If GetTotal("Referencia") <> "1" Then
                                titulos2 = Replace(titulos2, ",Referencia", "")
                                tamanos2 = Replace(tamanos2, ",0,0", ",0")
                            End If
                            Return Present(Plan & " - " & GetTitulo(Plan, Empresa), Empresa, Now.ToShortDateString, titulos2, AAsientos, tamanos2, "1")
                        Case "BUSCAR"
                            Return BUSCAR(XR)
                        Case "UPDATE"
                            Return UPDATE(XR)
                        Case "FILTERUPDATE"
                            Return FilterUpdate(XR)
                        Case "FILTERBORRAR"
                            Return FilterBorrar(XR)
                        Case "LEEREMPRESAS"
                            Return LeerEmpresas()
                        Case "GETEMPRESASPORCARPETA"
                            XR.Read()
                            Return LeerEmpresasPorCarpeta(XR.Value)
                        Case "SHOWPDF"
                            Return ShowPDF(XR)
                        Case "SHOWPDF2"
                            Return ShowPDF2(XR)
                        Case "LEERCARPETAS"
                            Return LeerCarpetas()
                        Case "LEERCARPETASSELVORIO"
                            Return LeerCarpetasSelvoRio()
                        Case "LEERCARPETASSELVORIO2"
                            Return LeerCarpetasSelvoRio2()
                        Case "ARCHIVOSEXCEL"
                            Return ArchivosExcel(XR)
                        Case "FIJARCARPETA"
                            XR.Read()
                            Return FijarCarpeta(XR.Value)
                        Case "FIJARCARPETABASE"
                            XR.Read()
                            Return FijarCarpetaBASE(XR.Value)
                        Case "CARPETA"
                            If TipoUser = "01" Then
                                Return Me(String.Concat("BASEDIR", Usuario), "00")
                            Else
                                Return Me(String.Concat("DATOSDIR", Usuario), "00")
                            End If
                        Case "BUSCARCUENTAS"
                            Return BuscarCuentas(XR)
                        Case "LEERDATOS"
                            Return LeerDatos(XR)
                        Case "LEERDATOS2"
                            Return LeerDatos2(XR)
                        Case "LEERDATOSCOMPLETO"
                            Return LeerDatosCompleto(XR)
                        Case "LEERDATOSSIMPLE"
                            XR.Read()
                            Return LeerDatosSimplificado(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "LEERTIPOSIVA"
                            GetEmpresa(XR)
                            Return LEERTIPOSIVA
                        Case "CLIPTIPOSIVA"
                            Dim strEmpresa = GetEmpresa(XR)
                            Return ClipTiposIva(strEmpresa)
                        Case "WSIVAIGIC"
                            XR.Read()
                            Return New WsIvaIgic(ConfigDir, DatosDir, "", EmpName).EjecutaFunction(XR.Value)
                        Case "PUTTIPOSIVA"
                            XR.Read()
                        Case "LISTABALANCES"
                            Return ListaBalances(XR)
                        Case "LEERCONCEPTO"
                            Return LeerConcepto(XR, ConfigDir)
                        Case "LEERCONCEPTO2"
                            Return LeerConcepto2(XR, ConfigDir)
                        Case "LEEREMPRESASPORCARPETAS"
                            XR.Read()
                            AuditFile("Datos Raiz" & DatosRaiz)
                            AuditFile("Datosdir" & DatosDir)
                            Dim Filtro As String() = Split(XR.Value.ToString, ",")
                            If Filtro.GetUpperBound(0) > 6 Then
                                If Filtro(7) = "X" And TipoUser = "00" Then
                                    Dim Resultado As String = GetFilesFromFolders(Filtro(0), DatosRaiz, 0, Filtro(1), "*.nst", False, Filtro(2), Filtro(3), Filtro(4), False, DatosRaiz, Filtro(5), Filtro(6), True)
                                    If Resultado = "Y" Then
                                        Resultado = GetFolders(Filtro(0), DatosRaiz, 0, Filtro(1), "*.nst", False, Filtro(2), Filtro(3), Filtro(4), False, DatosRaiz, Filtro(5), Filtro(6), True)
                                    End If
                                    Return Resultado
                                End If
                            End If
                            Return GetFilesFromFolders(Filtro(0), DatosRaiz, 0, Filtro(1), "*.nst", False, Filtro(2), Filtro(3), Filtro(4), False, DatosRaiz, Filtro(5), Filtro(6))
                        Case "LEERMONEDA"
                            Return LeerMoneda()
                        Case "LEERCANALALFA"
                            Return LeerCanalAlfa()
                        Case "LEERMODELOTREE"
                            Dim devOriginal As String = ReadDirs(ModeloDir, 0)
                            While devOriginal = "X"
                                Dim Limpieza As String = CleanSpacesFromFiles(ModeloDir, 0)
                                If Limpieza <> "" Then Return Limpieza
                                devOriginal = ReadDirs(ModeloDir, 0)
                            End While
                            Return devOriginal
                        Case "LEERMODELOTREE2"
                            XR.Read()
                            Dim Filtro As String() = Split(XR.Value.ToString, ",")
                            Try
                                Dim webcli As New WebClient
                                ' The CN_MODELO_URL setting names the server of the model entries.
                                Dim miServidor As String = If(Environment.GetEnvironmentVariable("CN_MODELO_URL"), "https://updates.example/modelo/")
                                Dim miUrl = miServidor & "apmodelo.txt"
                                Dim miFile As String = miUrl.Substring(miUrl.LastIndexOf("/") + 1)
                                Dim miuriptmp As String = String.Concat(ModeloDir, miFile)
                                If Not FileIO.FileSystem.DirectoryExists(ModeloDir()) Then FileIO.FileSystem.CreateDirectory(ModeloDir)
                                webcli.DownloadFile(miUrl, String.Concat(ModeloDir, miFile))
                                Dim texto = Replace(File.ReadAllText(String.Concat(ModeloDir, miFile)), vbTab, "||").Replace(vbCr, "")
                                Dim lineas = Split(texto, vbLf)
                                Dim Vuelta As Boolean = False
                                Dim iga As Integer
                                Dim Direc As String = ""
                                For iga = 0 To UBound(lineas)
                                    Vuelta = False
                                    If lineas(iga).Trim <> "" Then
                                        Dim fila = Split(lineas(iga), "||")
                                        If File.Exists(String.Concat(ModeloDir, (fila(0)))) Then
                                            If FileLen(String.Concat(ModeloDir, (fila(0)))) <> Val(fila(1)) Then Vuelta = True
                                        Else
                                            Vuelta = True
                                        End If
                                        If Vuelta Then
                                            miUrl = miServidor & Replace(fila(0), "\", "/")
                                            Dim Direc2 As String = ""
                                            Dim Direc3 As String = ""
                                            m_Separate(fila(0), Direc, Direc2, Direc3)
                                            If Not Directory.Exists(String.Concat(ModeloDir(), Direc)) Then Directory.CreateDirectory(String.Concat(ModeloDir(), Direc))

                                            Try
                                                webcli.DownloadFile(miUrl, String.Concat(ModeloDir, fila(0)))
                                            Catch exsubfolder As Exception

                                            End Try
                                        End If
                                    End If
                                Next

                            Catch exc As Exception
                            End Try
                            Return GetFilesFromFolders(Filtro(0), ModeloDir, 0, Filtro(1), "*.nsm", False, Filtro(2), Filtro(3), Filtro(4), True, ModeloDir, "", "0", True)
                        Case "LEERIMAGETREE"
                            XR.Read()
                            Dim Filtro As String() = Split(XR.Value.ToString, ",")
                            Return GetFilesFromFolders(Filtro(0), Image2Dir, 0, Filtro(1), "*.pdf", False, Filtro(2), Filtro(3), Filtro(4), True, Image2Dir, "", "0", True)
                        Case "LEERCARPETASMODELO"
                            Return ReadDirs3(ModeloDir, 0)
                        Case "LEERMODELO"
                            Return LeerModelo(XR)
                        Case "LEERMODELOVARS"
                            Return LeerModeloVars(StrXML)
                        Case "GRABARASIENTO"
                            Return GrabarAsiento(XR)
                        Case "LEERCONFIGHTML"
                            Return LeerConfigHTML(ConfigDir)
                        Case "LOADFACTURAS"
                            Return LoadFacturas(XR)
                        Case "INICIO"
                            Return FechaInicio(XR)
                        Case "FIN"
                            Return FechaFin(XR)
                        Case "FILTRO"
                            Return FILTRO(XR)
                        Case "LEERMEMORIA"
                            XR.Read()
                            Return LEERMEMORIA(XR.Value)
                        Case "WRITEMEMORIA"
                            Return WRITEMEMORIA(XR)
                        Case "GRABARTIPOSIVA"
                            Return GrabarTiposIva(XR, ConfigDir)
                        Case "CHECKCLAVEIP"
                            Return CheckClaveIP(XR)
                        Case "READCLAVEIP"
                            Return ReadClaveIP()
                        Case "READREG"
                            Return ReadRegx(XR)
                        Case "WRITEREG"
                            Return WriteRegx(XR)
                        Case "GETTITULOCUENTA"
                            Return GetTituloCuenta(XR)
                        Case "BORRARCUENTA"
                            Return BorrarCuenta(XR)
                        Case "GETCOINCIDENTES"
                            Return GetCoincidentes(XR)
                        Case "GETTITULOANALI"
                            Return GetTituloANALI(XR)
                        Case "GETCOINCIDENTESANALI"
                            Return GetCoincidentesanali(XR)
                        Case "CREARCTAANALI"
                            Return CrearCtaAnali(XR)
                        Case "GETCONFIG"
                            Return GetConfig(XR)
                        Case "ISANALITICA"
                            Return GetIsAnalitica(XR)
                        Case "ISPRESUPUESTOANALITICO"
                            Return GetTotal("presupuestoanalitico", GetEmpresa(XR))
                        Case "LEERPRESUDEUDOR"
                            Return GetTotal("PresuDeudor", GetEmpresa(XR))
                        Case "LEERPRESUACREEDOR"
                            Return GetTotal("PresuAcreedor", GetEmpresa(XR))
                        Case "LOADPRESUPUESTOS"
                            XR.Read()
                            Dim Grupo As String = XR.Value
                            Return LoadPresupuestos(GetEmpresa(XR), Grupo)
                        Case "GRABARPRESUPUESTOS"
                        Case "LEERCENTROCOSTO"
                            Return VisuCostos(XR)
                        Case "LEERCENTROCOSTO2"
                            Return GetCentroCosto(XR)
                        Case "LEERCENTROSCOSTO3"
                            XR.Read()
                            Dim Fechas() As String = XR.Value.Split(",")
                            Return LeerCentrosCosto(Fechas(0), Fechas(1), Fechas(2), GetEmpresa(XR))
                        Case "COSTOVERIFICA"
                            Return CostoVerificaCta(XR)
                        Case "BUSCARCOSTO"
                            Return BuscarCosto(XR)
                        Case "GETMAXANALI"
                            Return CStr(CInt(Right("00" + GetTotal("NivelesCosto", ""), 2)))
                        Case "CREARDIRECTORIOMODELO"
                            XR.Read()
                            Dim hV As New H_varios
                            SetHV(hV)
                            Return hV.CrearDirectorioModelo(XR.Value, ModeloDir)
                        Case "VERSION"
                            Return FileVersionInfo.GetVersionInfo(String.Concat(AppPath, "\bin\AlriRia.dll")).ProductVersion

                        Case "GETCONTRAPARTIDA"
                            XR.Read()
                            Return GetContrapartida(XR.Value, GetEmpresa(XR))

                        Case "SETCONTRAPARTIDA"
                            XR.Read()
                            Return SaveContrapartida(XR.Value, GetEmpresa(XR))

                        Case "ARCHIVOSCERRADOS"
                            Try
                                Return ARCHIVOSCERRADOS(GetEmpresa(XR))
                            Catch ex As Exception
                                Return "Error " + ex.Message
                            End Try
                        Case "EMPRESARELACIONADA"
                            XR.Read()
                            Return EmpresaRelacionada(XR.Value, GetEmpresa(XR))
                        Case "SETUPDOWNLOAD"
                            XR.Read()
                            Return SetupDownload(XR.Value)
                        Case "MSI"
                            Return "ERROR: MSI remoto deshabilitado"
                        Case "GETFECHAS"
                            Return GetFechas(GetRDR(XR, {"EMPRESA", "ASIENTO"}))
                        Case "GETASIENTOS"
                            Return GetAsientos(GetRDR(XR, {"EMPRESA", "GUID"}))
                        Case "SETGUID"
                            Return SetGuid(GetRDR(XR, {"EMPRESA", "ASIENTO", "VALOR"}))
                        Case "GETGUID"
                            Return GetGUID(GetRDR(XR, {"EMPRESA", "ASIENTO"}))
                        Case "NUMEROSLIBRES"
                            Return GetNumerosLibres()
                        Case "VISUALIZARAMORTIZACIONES"

                        Case "VISUALIZAACTUAL"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()

                            Return Am.VisualizarlaAmortizacion(elemento, Dirdatos, GetEmpresa(XR))
                        Case "REVERTIRFECHA"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()
                            Return Am.RevertirFecha(elemento, Dirdatos, GetEmpresa(XR))
                        Case "COMPROBARAMORTIZACIONES"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()
                            Return Am.ComprobarAmortizaciones(elemento, Dirdatos, GetEmpresa(XR))

                        Case "LEERCAMPOSTABLA"
                            XR.Read()
                            Dim tbl As String = XR.Value
                            Dim empy As String = GetEmpresa(XR)
                            Dim ddt As String = DatosDir()
                            Return GetCamposdeTabla(tbl, empy, ddt)
                        Case "IMPRIMIRINFORMEPERSONALIZADO"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()
                            Return Am.InformeSobreTablas(elemento, Dirdatos, GetEmpresa(XR))
                        Case "GRABARIMAGENAMORTIZACION"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()
                            Return Am.GrabaImagenAmortizacion(elemento, Dirdatos, GetEmpresa(XR))
                        Case "LEERIMAGENAMORTIZACION"
                            Dim Am As New NsAmortizaciones
                            Dim upDir As String = String.Concat(AppPath, "\", DownLoadDir, "\")
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()

                            Return Am.LeerImagenAmortizacion(elemento, Dirdatos, GetEmpresa(XR), upDir)
                        Case "BORRARIMAGENAMORTIZACION"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim elemento As String = XR.Value
                            Dim Dirdatos As String = DatosDir()
                            Return Am.BORRARIMAGENAMORTIZACION(elemento, Dirdatos, GetEmpresa(XR))
                        Case "PDFAMORTIZACIONES"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Dim upDir2 As String = UpLoadDir
                            Dim elemento2 As String = XR.Value
                            Dim Dirdatos2 As String = DatosDir()
                            Return Am.GrabaImagenAmortizacion(elemento2, Dirdatos2, GetEmpresa(XR))
                        Case "CREARDATOSGLOBALES"
                            XR.Read()
                            Dim DatosArg As String() = Split("idx:lg,,White,aquivalaruta.aspx,lafuncion,,1", ",")
                            Dim gasto As String = GetFilesFromFolders(DatosArg(0), DatosRaiz, 0, DatosArg(1), "*.nst", False, DatosArg(2), DatosArg(3), DatosArg(4), False, DatosRaiz, DatosArg(5), DatosArg(6))
                            If gasto.Trim <> "" Then
                                Return CrearDatosGlobales(gasto, DatosRaiz, GlobalDataDir)
                            Else
                                Return "ERROR: NO SE ENCUENTRAN LAS EMPRESAS"
                            End If
                        Case "CORREGIRNIFPLAN"

                            XR.Read()
                            Return PasarNifDatosSupletoriosAPlan(DatosDir(), GetEmpresa(XR))
                        Case "AUDITORIAYREINDEXACION"
                            XR.Read()
                            Return AUDITORIAyREINDEXACION(GetEmpresa(XR))
                        Case "RECALCULOAUDITORIA"
                            XR.Read()
                            Dim gcm As New Menu
                            gcm.Empresa = GetEmpresa(XR)
                            Return Recalculo(gcm)
                        Case "COMPROBARNIF"
                            XR.Read()
                            If m_ComprobarNif(XR.Value) Then Return "" Else Return "ERROR: NIF INCORRECTO"
                        Case "INFORMECOMPROBACION"
                            XR.Read()
                            Return InformeBajaNoIdentificado(XR.Value, DatosDir, GlobalDataDir, GetEmpresa(XR), ConfigDir())
                        Case "READPROGRESS"
                            Try
                                Dim eFich As String = String.Concat(ConfigDir, "Progress.txt")
                                If IO.File.Exists(eFich) Then
                                    Return ReadProgress(eFich)
                                Else
                                    Return ""
                                End If
                            Catch ex As Exception
                                Return ""
                            End Try
                        Case "UNDO"
                            XR.Read()
                            Dim algo As String = XR.Value()
                            Return New WSGrabarAsiento(ConfigDir, DatosDir, GetEmpresa(XR), False).GrabaContaSec(algo, False)
                        Case "ISSERIALGOOD"
                            XR.Read()
                            Return Trim(IsSerialGood(XR.Value))
                        Case "CHECKSERIAL"
                            XR.Read()
                            Dim parametros As String() = XR.Value.Split("|")
                            Return CheckSerial(parametros(0), parametros(1))

                        Case "IMPRIMIRDESDETABLA"
                            XR.Read()
                            Return ReadTableInfo(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "IMPRIMIRPDFDESDETABLA"
                            XR.Read()
                            Dim parametros As String() = XR.Value.Split("|")
                            Return Present(parametros(0), GetEmpresa(XR), Now.ToShortDateString, parametros(1), parametros(2), parametros(3), "2")

                        Case "EXPORTARDESDETABLA"
                            XR.Read()
                            Dim parametros As String() = XR.Value.Split("|")
                            Return ExportTableInfo(parametros(0), parametros(1), parametros(2), GetEmpresa(XR), DatosDir, False)

                        Case "TIPOIVAPOREMPRESA"
                            XR.Read()
                            Return PutTotal("IVAPOREMPRESA", XR.Value)
                        Case "BUSCAREGISTRORETENCION"
                            XR.Read()
                            Dim p As String = XR.Value
                            Return LeerRegistroLibroRetenciones(p, GetEmpresa(XR))
                        Case "CABECERASIVA"
                            XR.Read()
                            Return CABECERASIVA(GetEmpresa(XR))
                        Case "CABECERASRETENCION"
                            XR.Read()
                            Return CABECERASRETENCION(GetEmpresa(XR), DatosDir)
                        Case "BALANCEAPRM"
                            XR.Read()
                            Return BALANCEAPRM(XR.Value, GetEmpresa(XR), String.Concat(AppPath, "\Common\"), DatosDir)
                        Case "REGISTROMERCANTILPLANTILLAS"
                            Return ListarPlantillasRegistroMercantil()
                        Case "LEERCONFIGURACIONRETENCIONES"
                            XR.Read()
                            Return LEERCONFIGURACIONRETENCIONES(GetEmpresa(XR), DatosDir)
                        Case "GETCLAVERETENCIONES"
                            XR.Read()
                            Return GetClaveRetenciones(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "GETSUBCLAVERETENCIONES"
                            XR.Read()
                            Return GetSubclavesRetenciones(XR.Value)
                        Case "BORRARCLAVERETENCIONES"
                            XR.Read()
                            Return BorrarClaveRetenciones(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "GETCLAVESRETENCIONES"
                            XR.Read()
                            Return GetClavesRetenciones()


                        Case "COTEJARRETENCIONES"
                            Return CotejarRetenciones(GetEmpresa(XR), DatosDir)
                        Case "LEERCONFIGURACIONNATURALEZA"
                            XR.Read()
                            Return LEERCONFIGURACIONNATURALEZA(GetEmpresa(XR), DatosDir, GetCuentasIVA)
                        Case "GETCLAVENATURALEZACUENTAS"
                            XR.Read()
                            Return GetClaveNaturalezaCuentas(XR.Value, GetEmpresa(XR), DatosDir)
                        Case "GETNATURALEZACUENTAS"
                            XR.Read()
                            Return CompruebaNaturalezaCuentas(XR.Value, DatosDir, GetEmpresa(XR), GetCuentasIVA)
                        Case "ESTACUENTABLOQUEADA"
                            XR.Read()
                            Return Estacuentabloqueada(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "BLOQUEARCUENTAPLAN"
                            XR.Read()
                            Return BloquearCuentaPlan(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "RESUMENLIBROREQUERIMIENTOS"
                            XR.Read()
                            Return ResumenLibroRequerimientos(DatosDir, GetEmpresa(XR))
                        Case "CREARLIBROREQUERIMIENTOS"
                            XR.Read()
                            Return InformeRequerimientos(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir, GetCuentasIVA, ClipTiposIva(GetEmpresa(XR)))
                        Case "CAPACIDADDEEMPRESAS"
                            XR.Read()
                            Return InformeCapacidadEmpresas(DatosDir)
                        Case "ACTUALIZARAPMODELO"
                            Dim LoqueDe As New H_varios
                            SetHV(LoqueDe)
                            Return LoqueDe.CrearDirectorioModelo(LoqueDe.ConfigDir, ModeloDir())
                        Case "COMPROBARASIENTOSVACIOS"
                            XR.Read()
                            Return ComprobarAsientosVacios(DatosDir(), GetEmpresa(XR))
                        Case "GUARDARPERIODIFICACIONES"
                            XR.Read()
                            Return GuardaPeriodificaciones(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "LEERPERIODIFICACION"
                            XR.Read()
                            Return LeerPeriodificacion(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "BUSCARPERIODIFICACIONES"
                            XR.Read()
                            Return ListaPeriodificaciones(DatosDir(), GetEmpresa(XR))
                        Case "BORRAPERIODIFICACION"
                            XR.Read()
                            Return BorraPeriodificacion(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "CUADRODEPERIODIFICACION"
                            XR.Read()
                            Return CuadroPeriodificacion(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "CONTABILIZARPERIODIFICACIONES"
                            XR.Read()
                            Dim r2 As String = XR.Value
                            Dim r3 As String = GetEmpresa(XR)
                            Dim r4 As String = CuadroPeriodificacion(r2, DatosDir(), r3)
                            Return New WSGrabarAsiento(ConfigDir, DatosDir, EmpName, False).GrabaContaSec(r4, True)
                        Case "LEERIDIOMA"
                            Return LeerIdioma(ConfigDir)
                        Case "LIBROIVADESCUADRES"
                            XR.Read()
                            Return InformeDescuadres(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "LIBROIVADESCUADRESPROV"
                            XR.Read()
                            Return InformeDescuadresXCuentasProv(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "CREARIVACERO"
                            XR.Read()
                            Return CrearIvaCero(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "DESCUADRESPORCUENTAIVAYTIPO"
                            XR.Read()
                            Return ComprobarCuentaIvaconTipo(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "MENUBUSCARDESCUADRES"
                            XR.Read()
                            Return BuscarDescuadresM(XR.Value, DatosDir(), GetEmpresa(XR))
                        Case "CREARIVAINEXISTENTES"
                            XR.Read()
                            Return CrearIvaInexistente(XR.Value, DatosDir(), GetEmpresa(XR), ConfigDir)
                        Case "GETCONCEPTOSNATURALEZA"
                            XR.Read()
                            Return LeeConceptosNaturaleza(XR.Value)

                        Case "GRABARCAMPOSACUMULADOS"
                            XR.Read()
                            Return GrabaCamposAcumulados(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "SHOWCARTERA"
                            XR.Read()
                            Return WsCartera.ShowCartera(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "ANULARCARTERA"
                            XR.Read()
                            Return WsCartera.AnularCartera(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "GRABACARTERA"
                            XR.Read()
                            Return WsCartera.GrabarCartera(XR.Value, DatosDir, GetEmpresa(XR), False)
                        Case "MODIFICACARTERA"
                            XR.Read()
                            Return WsCartera.GrabarCartera(XR.Value, DatosDir, GetEmpresa(XR), True)
                        Case "LEEREGISTROCARTERA"
                            XR.Read()
                            Return WsCartera.LeerRegistroCartera(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "LEERVENCIMIENTOSCARTERA"
                            XR.Read()
                            Return WsCartera.LeerVencimientosCartera(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "BORRAREGISTROCARTERA"
                            XR.Read()
                            Return WsCartera.BorrarRegistroCartera(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "LEECUENTASBANCARIAS"
                            XR.Read()
                            Return WsCartera.LeerCuentasBancarias(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "GRABACUENTABANCARIA"
                            XR.Read()
                            Return WsCartera.GrabarCuentasBancarias(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir, ConfigDir, False)
                        Case "MODIFICACUENTABANCARIA"
                            XR.Read()
                            Return WsCartera.GrabarCuentasBancarias(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir, ConfigDir, True)
                        Case "BORRACUENTABANCARIA"
                            XR.Read()
                            Return WsCartera.BorrarCuentasBancarias(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "LEECUENTABANCARIA"
                            XR.Read()
                            Return WsCartera.LeerRegistroCCC(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "GRABAPAGOCARTERA"
                            XR.Read()
                            Dim mystr As String = XR.Value
                            Dim mystrE As String = GetEmpresa(XR)
                            Dim r2 As String = WsCartera.ContabilizarCartera(mystr, DatosDir, mystrE, ConfigDir)
                            If r2.StartsWith("ERROR:") Then
                                Return r2
                            Else
                                Return New WSGrabarAsiento(ConfigDir, DatosDir, EmpName, False).GrabaContaSec(r2, True)
                            End If
                        Case "COMPRUEBACCCENCUENTAS"
                            XR.Read()
                            Return WsCartera.ComprobarCCCenCuentas(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "LEENIF"
                            XR.Read()
                            Return GetNif(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "GRABACONCEPTO2"
                            XR.Read()
                            Return GrabarConcepto2(XR.Value)
                        Case "GRABACONFIG2"
                            XR.Read()
                            Return WsCartera.Grabarconfig2(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "LEECONFIG2"
                            XR.Read()
                            Return WsCartera.LeerConfig2(XR.Value, DatosDir, GetEmpresa(XR))
                        Case "GETCONTADOR"
                            XR.Read()
                            Return WsCartera.Getcontador2(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "SETCONTADOR"
                            XR.Read()
                            Return WsCartera.Setcontador2(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "DOQ19XMLSEPA"
                            XR.Read()
                            Return WsCartera.DOQ19XMLSEPA(XR.Value, DatosDir, GetEmpresa(XR), GlobalDataDir)
                        Case "INFORMEVALIDACIONELEMENTOS"
                            Dim Am As New NsAmortizaciones
                            XR.Read()
                            Return Am.InformeValidacionElementos(XR.Value, DatosDir(), GetEmpresa(XR), GlobalDataDir())
                        Case "COPIASEGURIDAD"
                            XR.Read()
                            Return New WsCopiaSeguridad(ConfigDir, DatosDir, XR.Value, DownLoadDir, AppPath).EjecutaFunction(XR.Value)
                        Case Else
                            Return "ERROR: " & XR.Name & " No existe"
                    End Select
                End If
            End While

            Return ""
        Catch ex As Exception
            If Err.Number = 9 Then
                Return "ERROR: El formato no es correcto"
            End If

            Return "ERROR:" & ex.Message
        End Try
    End Function

    Private Shared Function EstaDentroDeCarpeta(ByVal carpetaBase As String, ByVal ruta As String) As Boolean
        Dim raiz As String = Path.GetFullPath(If(String.IsNullOrEmpty(carpetaBase), ".", carpetaBase))
        If Not raiz.EndsWith(Path.DirectorySeparatorChar.ToString()) Then raiz &= Path.DirectorySeparatorChar
        Dim completa As String = Path.GetFullPath(ruta)
        Return completa.StartsWith(raiz, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
