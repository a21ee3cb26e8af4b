Imports System.Xml
Imports NSCsv
Imports NSSqlFile
Imports NSFileControl4
Imports Microsoft.Office.Interop
Imports System.Drawing
Imports NCn
Imports System.Web
Imports Infragistics.Excel.v3
Imports System.Web.Services
Imports System.Web.Script.Serialization


Partial Class ObviNor

    Private Function GrabarAsiento(ByVal RDR As XmlTextReader) As String
        Dim CadenaRetorno As String
        CadenaRetorno = ""
        Dim EndOfAsiento As String
        EndOfAsiento = ""
        Dim AtIndex As Integer
        Dim EmpresaName As String = ""
        Dim FechaAsiento As String = ""

        Dim ListaApuntes As New Microsoft.VisualBasic.Collection
        Dim ListaIvas As New Microsoft.VisualBasic.Collection
        Dim ListaVencimientos As New Microsoft.VisualBasic.Collection
        Dim ListaAnaliticas As New Microsoft.VisualBasic.Collection
        Dim ListaRetenciones As New Microsoft.VisualBasic.Collection

        Try


            While RDR.Read()
                RDR.MoveToContent()

                If RDR.NodeType = XmlNodeType.Element Then


                    Select Case UCase(RDR.Name)

                        Case "EMPRESA"
                            RDR.Read()
                            EmpresaName = Me.getEmp(RDR)
                            If Not RutaDentroDeDatos(DatosDir(""), DatosDir("") & EmpresaName & ".nst") Then
                                GrabarAsiento = "ERROR Empresa no válida: " & EmpresaName
                                Exit Function
                            End If
                            Me.EmpName = DatosDir("") & EmpresaName & ".nst"

                        Case "ASIENTO"

                            If RDR.HasAttributes Then

                                RDR.MoveToAttribute("NUMERO")
                                If RDR.Name = "NUMERO" Then
                                    CadenaRetorno = Trim(RDR.Value)
                                End If
                                RDR.MoveToAttribute("FECHA")
                                If RDR.Name = "FECHA" Then
                                    FechaAsiento = Trim(RDR.Value)
                                    If Len(FechaAsiento) = 5 Then
                                        FechaAsiento = FechaAsiento & "/" & GetTotal("Año", "")

                                    End If
                                    If Not IsDate(FechaAsiento) Then
                                        GrabarAsiento = "ERROR Fecha no válida: " & FechaAsiento
                                        Exit Function
                                    End If
                                    Dim FechaLimite As String
                                    FechaLimite = GetTotal("FechaLimite", "")
                                    If (IsDate(FechaLimite)) Then
                                        If CDate(FechaAsiento) <= CDate(FechaLimite) Then
                                            GrabarAsiento = "ERROR No se puede contabilizar antes de " & CDate(GetTotal("FechaLimite", ""))
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End If


                        Case "APUNTE"
                            If RDR.HasAttributes Then
                                Try
                                    Dim ApunteClass As New ApunteClass
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "CUENTA"
                                                ApunteClass.Cuenta = RDR.Value
                                            Case "FECHA"

                                            Case "ASTO"
                                                ApunteClass.Asto = RDR.Value
                                            Case "DESCRIPCION"
                                                ApunteClass.Descripcion = RDR.Value

                                            Case "TIPO"
                                                Select Case RDR.Value
                                                    Case "D", "1"
                                                        ApunteClass.Tipo = "1"
                                                    Case "H", "2"
                                                        ApunteClass.Tipo = "2"

                                                End Select


                                            Case "IMPORTE"
                                                ApunteClass.Importe = RDR.Value

                                            Case "DIARIO"
                                                If Trim(RDR.Value) = "" Then
                                                    ApunteClass.Diario = "1"
                                                Else
                                                    ApunteClass.Diario = RDR.Value
                                                End If
                                            Case "CANAL"
                                                If Trim(RDR.Value) = "" Then
                                                    ApunteClass.Canal = "000"
                                                Else
                                                    ApunteClass.Canal = RDR.Value
                                                End If
                                            Case "PUNTEO"
                                                ApunteClass.Punteo = RDR.Value
                                            Case "REFERENCIA"
                                                ApunteClass.Referencia = RDR.Value
                                            Case "NOTAS"
                                                ApunteClass.Notas = RDR.Value
                                            Case "SCAN"
                                                If RDR.Value = "" Then
                                                    ApunteClass.Scan = ""
                                                Else
                                                    If RDR.Value.ToUpper.EndsWith(".PDF") Then
                                                        ApunteClass.Scan = RDR.Value
                                                    Else
                                                        ApunteClass.Scan = RDR.Value.Substring(0, RDR.Value.LastIndexOf(".")) & ".PDF"
                                                    End If

                                                End If
                                        End Select
                                        AtIndex = AtIndex + 1
                                    End While
                                    ListaApuntes.Add(ApunteClass)
                                Catch Ex As Exception
                                    GrabarAsiento = "ERROR: " & Ex.Message
                                    Exit Function
                                End Try
                            End If
                        Case "IVA"
                            If RDR.HasAttributes Then
                                Dim ApunteClass As New IvaClass
                                Try
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "CUENTA"
                                                ApunteClass.CuentaClienteProveedor = RDR.Value
                                            Case "TITULO"
                                                ApunteClass.Titulo = RDR.Value
                                            Case "NIF"
                                                ApunteClass.NIF = RDR.Value
                                            Case "FACTURA"
                                                ApunteClass.Factura = RDR.Value
                                                ApunteClass.SII_FacturaExtendida = RDR.Value
                                            Case "BASE"
                                                ApunteClass.Base = RDR.Value
                                            Case "TIPO"
                                                ApunteClass.TipoIva = RDR.Value
                                            Case "PRO"
                                                ApunteClass.Prorata = RDR.Value
                                            Case "ASTO"
                                                ApunteClass.Asto = RDR.Value
                                            Case "CTA_IVA"
                                                ApunteClass.CuentaIVA = RDR.Value
                                            Case "SRTC"
                                                ApunteClass.SRTC = RDR.Value
                                            Case "FECHA_FRA"
                                                ApunteClass.FechaFactura = RDR.Value
                                            Case "ORDEN"
                                                ApunteClass.NumeroOrden = RDR.Value
                                            Case "P_IVA"
                                            Case "P_RECARGO"
                                            Case "TOTAL"
                                                ApunteClass.Total = RDR.Value
                                            Case "SERIEFACTURAS"
                                                ApunteClass.SerieFacturas = RDR.Value
                                            Case "CLAVEOPERACION"
                                                ApunteClass.CLAVEOPERACION = RDR.Value
                                            Case "DESCRIPCION_SII"
                                                ApunteClass.SII_DescripcionDocumento = RDR.Value.Trim()
                                            Case "FACTURAEXTENDIDA"
                                                If Trim(RDR.Value) <> "" Then ApunteClass.SII_FacturaExtendida = RDR.Value
                                            Case "FACTURARECTIFICATIVA"
                                                ApunteClass.SII_FacturaRectificativa_DUA = RDR.Value
                                            Case "RETENCION"
                                                ApunteClass.PorcRetencion = RDR.Value
                                            Case "TIPOFACTURA"
                                                ApunteClass.TipoFactura = RDR.Value
                                            Case "TIPOINGGASTO"
                                                ApunteClass.TipoIng_Gast = RDR.Value
                                        End Select
                                        If Val(GetTotal("CriteriodeCaja", "")) = 1 Then
                                            ApunteClass.CLAVEOPERACION = "Z"
                                        End If
                                        AtIndex = AtIndex + 1

                                    End While
                                    If ApunteClass.Base <> "" Then
                                        If CDbl(ApunteClass.Base) <> 0 Then
                                            If ApunteClass.SRTC = "" Then
                                                ApunteClass.SRTC = Me.GetSRTC(ApunteClass.CuentaClienteProveedor)
                                            End If
                                            ListaIvas.Add(ApunteClass)
                                        End If
                                    End If

                                Catch Ex As Exception
                                    GrabarAsiento = "ERROR: " & Ex.Message
                                    Exit Function
                                End Try
                            End If
                        Case "CARTERA"
                            If RDR.HasAttributes Then
                                Try
                                    Dim VencimientoClass As New CarteraClass
                                    Dim MultiVto As Boolean = False
                                    Dim FechasVto As String = ""
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "CUENTA"
                                                VencimientoClass.Cuenta = RDR.Value
                                            Case "FECHA_VTO"
                                                VencimientoClass.FechaVencimiento = RDR.Value
                                            Case "TITULO"
                                                VencimientoClass.Titulo = RDR.Value
                                            Case "CA"
                                                VencimientoClass.Cartera = RDR.Value
                                            Case "TOTAL"
                                                VencimientoClass.Importe = RDR.Value
                                            Case "MARCA"
                                                VencimientoClass.Marca = RDR.Value
                                            Case "NOTAS"
                                                VencimientoClass.Notas = RDR.Value
                                            Case "VTOS"

                                                If RDR.Value <> "" Then
                                                    'MultiVto
                                                    FechasVto = RDR.Value
                                                    MultiVto = True
                                                End If

                                        End Select
                                        AtIndex = AtIndex + 1
                                    End While
                                    If MultiVto Then
                                        Dim MiFechaVto As Date
                                        Dim FechasDeVto() As String
                                        FechasDeVto = Split(FechasVto, ",")
                                        Dim ImporteTotal As Double = VencimientoClass.Importe
                                        Dim Importesplit As Double = Main1.RoundD(ImporteTotal / FechasDeVto.Length, 2)
                                        Dim x As Integer
                                        Dim Datos(9) As String
                                        Datos(2) = VencimientoClass.Cuenta
                                        Datos(3) = VencimientoClass.Titulo
                                        Datos(4) = VencimientoClass.Cartera
                                        Datos(5) = VencimientoClass.Notas
                                        Datos(7) = VencimientoClass.Marca
                                        For x = 0 To UBound(FechasDeVto)
                                            MiFechaVto = CDate(FechaAsiento)
                                            VencimientoClass.FechaVencimiento = MiFechaVto.AddDays(Val(FechasDeVto(x))).ToString("dd/MM/yy")
                                            VencimientoClass.Cuenta = Datos(2)
                                            VencimientoClass.Titulo = Datos(3)
                                            VencimientoClass.Cartera = Datos(4)
                                            VencimientoClass.Notas = Datos(5)
                                            If x = UBound(FechasDeVto) Then
                                                VencimientoClass.Importe = ImporteTotal.ToString
                                            Else
                                                VencimientoClass.Importe = Importesplit.ToString
                                            End If
                                            VencimientoClass.Marca = Datos(7)
                                            ImporteTotal = Main1.RoundD(Main1.RoundD(ImporteTotal, 2) - Importesplit, 2)

                                            ListaVencimientos.Add(VencimientoClass)
                                            VencimientoClass = New CarteraClass

                                        Next

                                    Else

                                        ListaVencimientos.Add(VencimientoClass)
                                    End If
                                Catch Ex As Exception
                                End Try
                            End If
                        Case "ANALI"
                            If RDR.HasAttributes Then
                                Dim AnaliticaClass As New AnaliticaClass
                                Try
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "GRD"
                                                AnaliticaClass.GRD = RDR.Value
                                            Case "CUENTA"
                                                AnaliticaClass.CuentaContable = RDR.Value
                                            Case "CODANALI"
                                                AnaliticaClass.CuentaAnalitica = RDR.Value
                                            Case "CECO"
                                                AnaliticaClass.Ceco = RDR.Value
                                            Case "COCO"
                                                AnaliticaClass.Coco = RDR.Value
                                            Case "CINI"
                                                AnaliticaClass.Cini = RDR.Value
                                            Case "IMPORTE"
                                                AnaliticaClass.Importe = RDR.Value
                                            Case "DESCRIPCION"
                                                AnaliticaClass.Descripción = RDR.Value
                                        End Select
                                        AtIndex = AtIndex + 1

                                    End While
                                    ListaAnaliticas.Add(AnaliticaClass)
                                Catch Ex As Exception
                                End Try
                            End If
                        Case "IMAGE"

                        Case "RETENCIONES"
                            If RDR.HasAttributes Then
                                Dim RetencionesClass As New RetencionesClass
                                Try
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "CODIGO"
                                                RetencionesClass.CLIENTE_PROVEEDOR = RDR.Value
                                            Case "NOMBRE"
                                                RetencionesClass.NOMBRE = RDR.Value
                                            Case "N_NIF"
                                                RetencionesClass.NIF = RDR.Value
                                            Case "FACTURA"
                                                RetencionesClass.FACTURA_N = RDR.Value
                                            Case "BASE"
                                                RetencionesClass.BASE = RDR.Value
                                            Case "CLAVE"
                                                RetencionesClass.CLAVE = RDR.Value
                                            Case "DOC"
                                                RetencionesClass.ASIENTO_CONTABLE = RDR.Value
                                            Case "CTA_RET"
                                                RetencionesClass.CUENTA_RETENCION = RDR.Value
                                            Case "CTA_ESPECIE"
                                                RetencionesClass.CTA_RET_ESPECIE = RDR.Value
                                            Case "FECHA_FACTURA"
                                                RetencionesClass.FECHA_FACTURA = RDR.Value
                                            Case "X3"
                                            Case "TIPO_RET"
                                                RetencionesClass.Porc_RETENCION = RDR.Value
                                            Case "TIPO_ESPECIE"
                                                RetencionesClass.PORC_RET_ESPECIE = RDR.Value
                                            Case "PROVINCIA"
                                                RetencionesClass.PROVINCIA = RDR.Value
                                            Case "EJERCICIODEVENGO"
                                                RetencionesClass.EJERCICIO_DEVENGO = RDR.Value
                                            Case "CTA_BASE_ESPECIE"
                                                RetencionesClass.CTA_BASE_ESPECIE = RDR.Value
                                            Case "PUNTEO"
                                                RetencionesClass.PUNTEO = RDR.Value
                                            Case "FECHA_CONTABLE"
                                                RetencionesClass.FECHA_CONTABLE = RDR.Value
                                            Case "SERIE"
                                                RetencionesClass.SERIE_FACTURAS = RDR.Value
                                            Case "SUBCLAVE"
                                                RetencionesClass.SUBCLAVE = RDR.Value
                                            Case "FECHA_RETENCIONES"
                                                RetencionesClass.FECHA_COBRO_PAGO = RDR.Value
                                            Case "BASE_ESPECIE"
                                                RetencionesClass.BASE_ESPECIE = RDR.Value
                                            Case "RETENCION"
                                                RetencionesClass.RETENCION = RDR.Value
                                            Case "RET_ESPECIE"
                                                RetencionesClass.RET_ESPECIE = RDR.Value
                                            Case "TOTAL"
                                                RetencionesClass.LIQUIDO = RDR.Value
                                            Case "REF_CATASTRAL"
                                                RetencionesClass.REFERENCIA_CATASTRAL = RDR.Value
                                        End Select
                                        AtIndex = AtIndex + 1

                                    End While
                                    ListaRetenciones.Add(RetencionesClass)
                                Catch Ex As Exception
                                End Try
                            End If
                        Case "CRITERIOCAJA"
                            Dim TTpagosCobros As New NSFileControl4.NSFile("", "", False)
                            Dim NFPago As New NSFileControl4.NSFile("", "", False)
                            Dim NFIvaCriterioCaja As New NSFileControl4.NSFile("", "", False)
                            If RDR.HasAttributes Then
                                Try
                                    Dim ApPago As New ApunteClass
                                    Dim ApCobro As New ApunteClass
                                    Dim FacturaCobroPago As String = ""
                                    Dim TipoApunte As String = ""
                                    Dim CuentaCobroPago As String = ""
                                    Dim FechaCobro As String = ""
                                    Dim ClaveOperacion As String = ""
                                    Dim MedioPago As String = ""
                                    Dim FechaPago As String = ""
                                    Dim DescripcionMedioPago As String = ""
                                    Dim BaseTotal As Double = 0
                                    Dim BaseParcial As Double = 0
                                    Dim BaseParcialAcumulado As Double = 0
                                    Dim CuotaParcial As Double = 0
                                    Dim CuotaAcumulada As Double = 0
                                    Dim TotalParcial As Double = 0
                                    Dim TotalAcumulado As Double = 0
                                    Dim CS_Contable_RESTO As Double = 0
                                    Dim FechaContableVto As String = FechaCobro
                                    Dim IVA_Contrapartida As String = ""
                                    Dim BaseLiquidacion As Double = 0
                                    Dim CuotaLiquidacion As Double = 0
                                    Dim ImporteTotalLiquidacion As Double
                                    Dim ImportePorcentajeLiquidacion As Double = 0
                                    Dim FacturaCobroPagoPAID As Boolean
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1


                                        RDR.MoveToAttribute(AtIndex)
                                        Select Case RDR.Name
                                            Case "CODIGO"
                                                ApPago.Cuenta = RDR.Value
                                                If Mid(ApPago.Cuenta, 1, 2) = "43" Then
                                                    TipoApunte = "1"
                                                    ApPago.Tipo = "2"
                                                Else
                                                    TipoApunte = "2"
                                                    ApPago.Tipo = "1"
                                                End If
                                                CuentaCobroPago = ApPago.Cuenta
                                            Case "FACTURA"
                                                ApPago.Referencia = RDR.Value
                                                If ApPago.Tipo = "1" Then
                                                    ApPago.Descripcion = "Pago Factura " & RDR.Value
                                                Else
                                                    ApPago.Descripcion = "Cobro Factura " & RDR.Value
                                                End If
                                                Dim FraFecha() As String
                                                FraFecha = Split(ApPago.Referencia, "~")
                                                FacturaCobroPago = Trim(FraFecha(0))
                                                FechaCobro = Trim(FraFecha(1))
                                            Case "IMPORTE"
                                                ApPago.Importe = RDR.Value
                                                ImporteTotalLiquidacion = RDR.Value
                                        End Select
                                        AtIndex = AtIndex + 1
                                    End While
                                    ListaApuntes.Add(ApPago)
                                    ApCobro.Tipo = TipoApunte
                                    AtIndex = 0
                                    While AtIndex <= RDR.AttributeCount - 1
                                        RDR.MoveToAttribute(AtIndex)

                                        Select Case RDR.Name
                                            Case "FACTURA"
                                                ApCobro.Referencia = RDR.Value
                                                If TipoApunte = "1" Then
                                                    ApCobro.Descripcion = "Cobro Factura " & RDR.Value
                                                Else
                                                    ApCobro.Descripcion = "Pago Factura " & RDR.Value
                                                End If
                                                Dim FraFecha() As String
                                                FraFecha = Split(ApCobro.Referencia, "~")
                                                FacturaCobroPago = Trim(FraFecha(0))
                                                FechaCobro = Trim(FraFecha(1))
                                            Case "IMPORTE"
                                                ApCobro.Importe = RDR.Value
                                                ImporteTotalLiquidacion = RDR.Value
                                            Case "CONTRAPARTIDA"
                                                ApCobro.Cuenta = RDR.Value
                                            Case "CLAVEOPERACIÓN"
                                                ClaveOperacion = RDR.Value
                                            Case "FECHA"
                                                FechaAsiento = RDR.Value
                                                FechaPago = RDR.Value
                                            Case "MEDIODELPAGO"
                                                MedioPago = RDR.Value
                                            Case "DESCRIPCIONMEDIOPAGO"
                                                DescripcionMedioPago = RDR.Value
                                            Case "TITULO"

                                        End Select
                                        AtIndex = AtIndex + 1
                                    End While
                                    ListaApuntes.Add(ApCobro)
                                    CadenaRetorno = MainMenu.SharedSubs.SumarTotal("DOCUMENTO", Me.EmpName)
                                    OpenTable(TTpagosCobros, Me.EmpName, "IVA01")
                                    OpenTable(NFPago, Me.EmpName, "IVA01")
                                    OpenTable(NFIvaCriterioCaja, Me.EmpName, "iva01")
                                    TTpagosCobros.Filter("CLIENTE/PROVEEDOR = " & CuentaCobroPago & " And factura No. = " & FacturaCobroPago & " And FECHA FACTURA = " & FechaCobro, 0, 2000000000, "", "")
                                    TTpagosCobros.MoveFirst()
                                    If Trim(FechaCobro) <> "" Then
                                        FechaContableVto = FechaCobro
                                    End If
                                    If TTpagosCobros.RecordCount = 0 Then
                                        TTpagosCobros.CloseDB()
                                        NFIvaCriterioCaja.CloseDB()
                                        Dim EmpresaAnterior As String
                                        EmpresaAnterior = Main1.GET_TOTAL("Empresa anterior", Me.EmpName)
                                        OpenTable(TTpagosCobros, DatosDir("") & EmpresaAnterior, "IVA01")
                                        OpenTable(NFIvaCriterioCaja, DatosDir("") & EmpresaAnterior, "iva01")
                                        TTpagosCobros.Filter("CLIENTE/PROVEEDOR = " & CuentaCobroPago & " And factura No. = " & FacturaCobroPago & " And FECHA FACTURA = " & FechaCobro, 0, 2000000000, "", "")
                                        TTpagosCobros.MoveFirst()
                                    End If
                                    If TTpagosCobros.RecordCount <> 0 Then
                                        While TTpagosCobros.Eof = False
                                            If IsDate(TTpagosCobros.KField(26, 0)) And InStr("VWXY", TTpagosCobros.KField(10, 0).ToUpper) <> 0 Then
                                                If Trim(FechaContableVto) = "" Then
                                                    FechaContableVto = TTpagosCobros.KField(11, 0)
                                                End If
                                                If CDate(TTpagosCobros.KField(11, 0)) = CDate(FechaContableVto) Then
                                                    BaseParcialAcumulado = BaseParcialAcumulado + TTpagosCobros.KField(31, 0)
                                                    TotalAcumulado = TotalAcumulado + TTpagosCobros.KField(17, 0)
                                                End If
                                            Else
                                                BaseTotal = BaseTotal + TTpagosCobros.KField(15, 0)
                                                CuotaAcumulada = CuotaAcumulada + TTpagosCobros.KField(6, 0)
                                                If TTpagosCobros.KField(31, 0) = 0 Then
                                                    CS_Contable_RESTO = CS_Contable_RESTO + TTpagosCobros.KField(15, 0) - TTpagosCobros.KField(29, 0)
                                                Else
                                                    CS_Contable_RESTO = CS_Contable_RESTO + TTpagosCobros.KField(31, 0)
                                                End If

                                                TotalParcial = TotalParcial + TTpagosCobros.KField(17, 0)
                                                If Trim(FechaContableVto) = "" Then
                                                    FechaContableVto = TTpagosCobros.KField(11, 0)
                                                End If
                                                IVA_Contrapartida = TTpagosCobros.KField(10, 0)
                                                If TTpagosCobros.KField(29, 0) <> 0 Then
                                                    BaseLiquidacion = TTpagosCobros.KField(29, 0)
                                                    CuotaLiquidacion = TTpagosCobros.KField(6, 0)
                                                End If
                                            End If
                                            TTpagosCobros.MoveNext(True)
                                        End While
                                        Dim SaldoTotal As Double
                                        Dim SaldoParcial, ImporteCobro As Double
                                        If Main1.RoundD(ImportePorcentajeLiquidacion, 2) <> 0 Then
                                            SaldoTotal = CS_Contable_RESTO
                                        Else
                                            SaldoTotal = Main1.RoundD(BaseTotal, 2)
                                        End If
                                        SaldoParcial = BaseParcialAcumulado
                                        ImporteCobro = CDbl(ImporteTotalLiquidacion)

                                        If SaldoTotal < ImporteCobro Then
                                            Return "ERROR: El Importe del cobro es superior al importe de la factura"
                                        End If
                                        If (Main1.RoundD(Main1.RoundD(SaldoTotal, 2) - Main1.RoundD(SaldoParcial, 2), 2)) - Main1.RoundD(ImporteCobro, 2) < 0 Then
                                            Return "ERROR: El Importe del cobro es superior al importe restante de la factura"
                                        End If
                                        If (SaldoTotal - SaldoParcial - ImporteCobro) = 0 Then
                                            FacturaCobroPagoPAID = True
                                        End If
                                        If CS_Contable_RESTO = 0 Then
                                            CS_Contable_RESTO = BaseTotal
                                        End If
                                        TTpagosCobros.Filter("CLIENTE/PROVEEDOR = " & CuentaCobroPago & " and factura No. = " & FacturaCobroPago & " AND S/R/T/C = " & IVA_Contrapartida, 0, 2000000000, "", "")
                                        TTpagosCobros.MoveFirst()


                                        While TTpagosCobros.Eof = False
                                            NFPago.AddNew()
                                            For AtIndex = 1 To 32
                                                NFPago.Fields(AtIndex) = TTpagosCobros.Fields(AtIndex).Trim
                                            Next
                                            NFPago.KField(11, 0) = FechaCobro

                                            If CS_Contable_RESTO = 0 Then
                                                CS_Contable_RESTO = BaseTotal
                                            End If
                                            ImportePorcentajeLiquidacion = Main1.RoundD(Main1.RoundD(ImporteCobro, 2) / Main1.RoundD(CS_Contable_RESTO, 2), 2)
                                            Dim Iva_comprobacion As Double
                                            If FacturaCobroPagoPAID Then
                                                'para el ultimo cobro/pago
                                                NFIvaCriterioCaja.Filter("CLIENTE/PROVEEDOR = " & CuentaCobroPago & " and factura No. =" & FacturaCobroPago & " and TIPO IVA/IGIC =" & TTpagosCobros.KField(7, 0), 0, 2000000000, "", "")
                                                NFIvaCriterioCaja.MoveFirst()
                                                Dim COLIQUIDACION As Double = 0
                                                Dim CGLIQUIDACION As Double = 0
                                                Dim CRLIQUIDACION As Double = 0
                                                Dim CLIQUIDACION As Double = 0
                                                While NFIvaCriterioCaja.Eof = False
                                                    If IsDate(NFIvaCriterioCaja.KField(26, 0)) Then
                                                        If CDate(NFIvaCriterioCaja.KField(11, 0)) = CDate(FechaCobro) Then
                                                            COLIQUIDACION = COLIQUIDACION - Main1.RoundD(NFIvaCriterioCaja.KField(6, 0), 2)
                                                            CGLIQUIDACION = CGLIQUIDACION - Main1.RoundD(NFIvaCriterioCaja.KField(17, 0), 2)
                                                            CRLIQUIDACION = CRLIQUIDACION - Main1.RoundD(NFIvaCriterioCaja.KField(15, 0), 2)
                                                            CLIQUIDACION = CLIQUIDACION - Main1.RoundD(NFIvaCriterioCaja.KField(31, 0), 2)
                                                        End If
                                                    Else
                                                        If CDate(NFIvaCriterioCaja.KField(11, 0)) = CDate(FechaCobro) Then
                                                            COLIQUIDACION = COLIQUIDACION + Main1.RoundD(NFIvaCriterioCaja.KField(6, 0), 2)
                                                            CGLIQUIDACION = CGLIQUIDACION + Main1.RoundD(NFIvaCriterioCaja.KField(17, 0), 2)
                                                            CRLIQUIDACION = CRLIQUIDACION + Main1.RoundD(NFIvaCriterioCaja.KField(15, 0), 2)
                                                            CLIQUIDACION = CLIQUIDACION + Main1.RoundD(NFIvaCriterioCaja.KField(31, 0), 2)
                                                        End If

                                                    End If

                                                    NFIvaCriterioCaja.MoveNext(True)
                                                End While
                                                NFPago.KField(6, 0) = Main1.RoundD(COLIQUIDACION, 2).ToString
                                                NFPago.KField(15, 0) = Main1.RoundD(CRLIQUIDACION, 2).ToString
                                                NFPago.KField(17, 0) = Main1.RoundD(CGLIQUIDACION, 2).ToString
                                                If CLIQUIDACION = 0 Then
                                                    CLIQUIDACION = CRLIQUIDACION
                                                End If
                                                NFPago.KField(31, 0) = Main1.RoundD(CLIQUIDACION, 2).ToString


                                            Else
                                                'calcular los cobros/pagos por porcentajes

                                                ImportePorcentajeLiquidacion = ImporteCobro / CS_Contable_RESTO
                                                BaseParcial = TTpagosCobros.KField(6, 0) * ImportePorcentajeLiquidacion
                                                NFPago.KField(6, 0) = Main1.RoundD(BaseParcial, 2).ToString
                                                TotalParcial = NFPago.KField(6, 0) * ((CDbl(TTpagosCobros.KField(13, 0)) + CDbl(TTpagosCobros.KField(14, 0))) * 0.01 + 1)
                                                NFPago.KField(15, 0) = Main1.RoundD(TotalParcial, 2).ToString
                                                CuotaParcial = NFPago.KField(15, 0) - NFPago.KField(6, 0)
                                                NFPago.KField(17, 0) = Main1.RoundD(CuotaParcial, 2).ToString

                                                NFPago.KField(15, 0) = Main1.RoundD(NFPago.KField(15, 0), 2).ToString

                                                NFPago.KField(17, 0) = Main1.RoundD(CuotaParcial, 2).ToString
                                                If TTpagosCobros.KField(31, 0) <> 0 Then
                                                    NFPago.KField(31, 0) = (TTpagosCobros.KField(31, 0) * ImportePorcentajeLiquidacion).ToString
                                                Else
                                                    NFPago.KField(31, 0) = (TTpagosCobros.KField(15, 0) * ImportePorcentajeLiquidacion).ToString

                                                End If
                                                If CDbl(NFPago.KField(15, 0)) <> CDbl(NFPago.KField(31, 0)) Then
                                                    Iva_comprobacion = NFPago.KField(31, 0) - NFPago.KField(15, 0)
                                                    Iva_comprobacion = Main1.RoundD(Iva_comprobacion, 2)
                                                    NFPago.KField(15, 0) = NFPago.KField(31, 0)
                                                    NFPago.KField(17, 0) = (CDbl(NFPago.KField(17, 0)) + Iva_comprobacion).ToString
                                                End If

                                            End If

                                            NFPago.KField(21, 0) = FechaPago
                                            NFPago.KField(8, 0) = CadenaRetorno
                                            NFPago.KField(10, 0) = Mid("VWXYWVYX", InStr("SRTCFGKL", TTpagosCobros.KField(10, 0), CompareMethod.Binary), 1)
                                            NFPago.KField(12, 0) = MainMenu.SharedSubs.GetOrden(EmpresaName, NFPago.KField(10, 0), DatosDir(""))
                                            If Trim(TTpagosCobros.KField(22, 0)) = "" Then
                                                NFPago.KField(22, 0) = Trim(FacturaCobroPago)
                                            Else
                                                NFPago.KField(22, 0) = Trim(TTpagosCobros.KField(22, 0))
                                            End If

                                            If Val(Mid(ClaveOperacion, 1, 1)) = 0 Then
                                                NFPago.KField(25, 0) = "Z"
                                            Else
                                                NFPago.KField(25, 0) = ClaveOperacion
                                            End If
                                            NFPago.KField(26, 0) = FechaPago

                                            If Len(Trim(MedioPago)) > 1 Then
                                                MedioPago = Mid(MedioPago, 1, 1)
                                            End If
                                            Select Case MedioPago
                                                Case "0"
                                                    NFPago.KField(27, 0) = "C"
                                                Case "1"
                                                    NFPago.KField(27, 0) = "T"
                                                Case "2", "3"
                                                    NFPago.KField(27, 0) = "O"
                                                Case "4"
                                                    NFPago.KField(27, 0) = "N"
                                                Case "5"
                                                    NFPago.KField(27, 0) = "D"
                                            End Select
                                            NFPago.KField(28, 0) = DescripcionMedioPago
                                            NFPago.Update()
                                            TTpagosCobros.MoveNext(True)
                                        End While
                                    End If


                                Catch ex As Exception
                                    GrabarAsiento = "ERROR: " & Err.Description
                                    Exit Function
                                Finally
                                    TTpagosCobros.CloseDB()
                                    NFPago.CloseDB()
                                    NFIvaCriterioCaja.CloseDB()
                                End Try
                            End If


                    End Select
                Else
                    If RDR.NodeType = XmlNodeType.EndElement AndAlso UCase(RDR.Name) = "ASIENTO" Then
                        Me.AuditFile("Grabar Asiento enter")
                        EndOfAsiento = Me.GrabaAsiento(EmpresaName, FechaAsiento, CadenaRetorno, ListaApuntes, ListaIvas, ListaVencimientos, ListaAnaliticas, ListaRetenciones)
                        Me.AuditFile("Grabar Asiento leave")
                    End If
                End If

            End While
        Catch ex As Exception
            GrabarAsiento = "ERROR:  " & ex.Message
            Exit Function
        End Try


        Return "OK " & vbTab & FechaAsiento & vbTab & EndOfAsiento

    End Function

    Private Function RutaDentroDeDatos(ByVal Prefijo As String, ByVal Ruta As String) As Boolean
        Dim Carpeta As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Prefijo & "_"))
        If Not Carpeta.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            Carpeta = Carpeta & System.IO.Path.DirectorySeparatorChar
        End If
        Dim Completa As String = System.IO.Path.GetFullPath(Ruta)
        Return Completa.StartsWith(Carpeta, StringComparison.OrdinalIgnoreCase)
    End Function


End Class
