Imports NSFileControl4.NSFile
Imports NSAplicUtilities.NSCommand
Imports NSBalances3.Balance
Imports NSMaint3.NSMantenimiento
Imports System.Text
Imports System
Imports System.Text.Encoding
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Newtonsoft.Json.JsonConvert
Imports CNUtilidadesFichero.Fichero
Imports System.Math
Imports System.Runtime.ExceptionServices
Imports System.Web.Script.Serialization
Imports System.Net.Mime.MediaTypeNames
Imports System.Web
Imports Newtonsoft.Json
Imports NSCommon.Global_presentar
Imports NSFileControl4
Imports CNExcel
Imports Google.Protobuf.WellKnownTypes
Imports NSCommon
Imports NSCommon.NUMEROS
Imports NSCommon.FICHEROS
Imports NSCommon.General
Imports NSCommon.FECHASCERO
Imports NSCommon.Data
Imports NSCommon.Modelo_349
Imports NSDeclaraciones
Imports AlriRia.MainMenu
Imports AlriRia.MainMenu.SharedSubs
Imports Infragistics.Win
Imports Microsoft.VisualBasic.FileSystem

Friend Partial Class H_varios

#Region "Generic Subs"


#Region "Mayor por cuentas Analiticas"

    Public Function PresentaExtracto2xx(ByVal m As Menu) As String
        Dim Resultado As String
        Dim Cta1, Cta2, Fechaf1, Fechaf2 As String
        Dim MasDatos As Boolean
        Dim Ta As Double
        Dim SaldoAcreedor As Double
        Dim SaldoDeudor As Double
        Dim SaldoAcreedor2 As Double
        Dim SaldoDeudor2 As Double
        Dim Analitica1, Analitica2 As String

        Cta1 = m.GetValue(2)
        Cta2 = m.GetValue(3)
        Analitica1 = m.GetValue(4)
        Analitica2 = m.GetValue(5)
        Fechaf1 = m.GetValue(6)
        Fechaf2 = m.GetValue(7)

        Dim Total As Double
        Dim Total2 As Double
        Total = 0
        Total2 = 0
        Dim ArrayCuenta(), ArrayAnali() As String
        ReDim Preserve ArrayAnali(0)
        ReDim Preserve ArrayCuenta(0)

        Dim i As Integer
        Dim Cta As String
        Dim intj As Integer
        Dim intk As Integer
        Dim contador2 As Integer = 0
        If CDate(m.GetValue(6)) > CDate(m.GetValue(7)) Then
            Return "ERROR Verifique bien las fechas"
        End If

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim nsgev As New NSFile("", "", False)
        Dim nsanali As New NSFile("", "", False)
        Dim nsplc As New NSFile("", "", False)
        OpenTable(nsplc, m.Empresa, "Planc", DatosDir)
        OpenTable(nsgev, m.Empresa, "Costo", DatosDir)
        OpenTable(nsanali, m.Empresa, "Anali", DatosDir)
        Dim p As Integer = 0
        Dim cuentas(), contractuentas(), ctas(), Titulos() As String
        ReDim Preserve contractuentas(0)
        ReDim Preserve cuentas(0)
        ReDim Preserve ctas(0)
        ReDim Preserve Titulos(0)
        nsgev.MoveFirst()

        Do While Not nsgev.Eof
            If nsgev.KField(3, 0) = "0" Then
                p += 1
                ReDim Preserve cuentas(p)
                ReDim Preserve contractuentas(p)
                cuentas(p) = nsgev.KField(1, 0)
                contractuentas(p) = nsgev.KField(2, 0)
            End If
            nsgev.MoveNext(True)
        Loop
        nsgev.MoveFirst()
        p = 0

        nsplc.MoveFirst()
        Do While Not nsplc.Eof
            p += 1
            ReDim Preserve ctas(p)
            ReDim Preserve Titulos(p)
            ctas(p) = nsplc.KField(1, 0)
            Titulos(p) = nsplc.KField(2, 0)
            nsplc.MoveNext(True)
        Loop

        Array.Sort(ctas, Titulos)
        Array.Sort(cuentas, contractuentas)
        nsplc.MoveFirst()
        Dim salir As Boolean = True


        nsanali.Filter("cuenta analítica >= " & Analitica1 & " and cuenta analítica <= " & Analitica2 & " and Fecha >= " & CDate(Fechaf1) & " And Fecha <= " & CDate(Fechaf2) & " and cuenta contable >= " & Cta1 & " and cuenta contable <= " & Cta2, 0, 2000000000, "", "")




        Dim MaxReg As Integer = nsanali.RecordCount

        If MaxReg > MaxLines * 2 Then MaxReg = MaxLines * 2 : MasDatos = True
        ReDim Preserve ArrayAnalitica(MaxReg)
        If MaxReg = 0 Then
            nsanali.CloseDB()
            nsgev.CloseDB()
            nsplc.CloseDB()
            Return "MSG:No hay datos"
        End If
        For i = 1 To MaxReg
            ArrayAnalitica(i).CtaContable = nsanali.KField(2, 0)
            ArrayAnalitica(i).CtaAnalitica = nsanali.KField(19, 0)
            ArrayAnalitica(i).FechaAnalitica = nsanali.KField(1, 0)
            ArrayAnalitica(i).Analitica = nsanali.KField(18, 0)
            ArrayAnalitica(i).ValorIntroducido = nsanali.KField(13, 0)
            ArrayAnalitica(i).TipoDebeHaber = nsanali.KField(5, 0)
            ArrayAnalitica(i).AnaliDescripcion = nsanali.KField(4, 0)
            nsanali.MoveNext(True)
            contador2 += 1
        Next i

        nsanali.MoveFirst()
        Dim x As New OrdenarAnalitica
        Array.Sort(ArrayAnalitica, x)

        Dim p2 As Integer = 0
        Dim p3 As Integer = 0

        For i = 1 To MaxReg
            If i = 1 Then
                p3 += 1
                ReDim Preserve ArrayAnali(p3)
                ArrayAnali(p3) = ArrayAnalitica(i).CtaAnalitica
                p2 += 1
                ReDim Preserve ArrayCuenta(p2)
                ArrayCuenta(p2) = ArrayAnalitica(i).CtaContable
            Else
                salir = True
                For intj = 1 To p3
                    If ArrayAnalitica(i).CtaAnalitica = ArrayAnali(intj) Then salir = False
                Next intj
                If salir Then
                    p3 += 1
                    ReDim Preserve ArrayAnali(p3)
                    ArrayAnali(p3) = ArrayAnalitica(i).CtaAnalitica
                End If
                salir = True
                For intj = 1 To p2
                    If ArrayAnalitica(i).CtaContable = ArrayCuenta(intj) Then salir = False
                Next intj
                If salir Then
                    p2 += 1
                    ReDim Preserve ArrayCuenta(p2)
                    ArrayCuenta(p2) = ArrayAnalitica(i).CtaContable
                End If
                salir = True
            End If
        Next i

        Array.Sort(ArrayCuenta)
        If m.GetValue(0) = "1" Then

            If p2 > 0 Then
                For intj = 1 To p2

                    Cta = ArrayCuenta(intj)
                    SaldoDeudor = 0
                    SaldoAcreedor = 0
                    sb.Append(Cta + vbTab)
                    intk = Array.BinarySearch(ctas, Cta)
                    If intk < 0 Then intk = 0
                    Dim Titulo As String = IIf(intk = 0, "Sin Título", Titulos(intk))
                    sb.Append(Titulo + vbCr)
                    For k = 1 To p3
                        Ta = 0
                        For i = 1 To MaxReg
                            If ArrayAnali(k) = ArrayAnalitica(i).CtaAnalitica And Cta = ArrayAnalitica(i).CtaContable Then
                                Ta += ArrayAnalitica(i).ValorIntroducido
                            End If
                        Next i
                        If Ta Then
                            sb.Append(" " + vbTab)
                            sb.Append(" " + vbTab)
                            sb.Append(ArrayAnali(k) + vbTab)
                            intk = Array.BinarySearch(cuentas, ArrayAnali(k))
                            If intk < 0 Then intk = 0
                            Dim Titulo2 As String = IIf(intk = 0, "Sin Título", contractuentas(intk))
                            sb.Append(Titulo2 + vbTab)
                            If Ta < 0 Then
                                sb.Append(" " + vbTab)
                                sb.Append(Ta & vbCr)
                                SaldoAcreedor += Ta
                            Else
                                sb.Append(Ta & vbTab)
                                sb.Append(" " + vbCr)
                                SaldoDeudor += Ta
                            End If
                        End If

                    Next k
                    sb.Append("*" + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append("Total Cuenta" + vbTab)
                    If SaldoDeudor Then
                        sb.Append(SaldoDeudor & vbTab)
                        Total2 += SaldoDeudor
                    Else
                        sb.Append(" " + vbTab)
                    End If
                    If SaldoAcreedor Then
                        sb.Append(SaldoAcreedor & vbCr)
                        Total += SaldoAcreedor
                    Else
                        sb.Append(" " + vbCr)
                    End If
                    If SaldoAcreedor <> 0 And SaldoDeudor <> 0 Then
                        sb.Append(" " + vbTab)
                        sb.Append(" " + vbTab)
                        sb.Append(" " + vbTab)
                        sb.Append("Diferencia" + vbTab)
                        If SaldoDeudor + SaldoAcreedor > 0 Then
                            SaldoDeudor2 += SaldoDeudor + SaldoAcreedor
                            sb.Append(SaldoDeudor + SaldoAcreedor & vbTab)
                            sb.Append(" " + vbCr)
                        Else
                            sb.Append(" " + vbTab)
                            SaldoAcreedor2 += SaldoDeudor + SaldoAcreedor
                            sb.Append(SaldoDeudor + SaldoAcreedor & vbCr)
                        End If
                    End If

                Next intj

                For intk = 1 To 5
                    sb.Append(" " + vbTab)
                Next intk
                sb.Append(" " + vbCr)
                sb.Append("*" + vbTab)
                sb.Append(" " + vbTab)
                sb.Append(" " + vbTab)
                sb.Append("Total General" + vbTab)
                If Total2 Then
                    sb.Append(Total2 & vbTab)
                Else
                    sb.Append(" " + vbTab)
                End If
                If Total Then
                    sb.Append(Total & vbCr)
                Else
                    sb.Append(" " + vbCr)
                End If


                If Total <> 0 And Total2 <> 0 Then
                    sb.Append(" " + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append("Diferencia" + vbTab)
                    If Total + Total2 > 0 Then
                        sb.Append(Total2 + Total & vbTab)
                        sb.Append(" " + vbCr)
                    Else
                        sb.Append(" " + vbTab)
                        sb.Append(Total + Total2 & vbCr)
                    End If
                End If


                If MasDatos = True Then sb.Append(vbTab & vbTab & vbTab & "Hay más datos..." & vbCrLf)
                nsanali.CloseDB()
                nsgev.CloseDB()
                nsplc.CloseDB()
                Resultado = NSMenus.Present("Mayor de Centros de Costos desde " & Fechaf1 & " hasta " & Fechaf2, m.Empresa, Today.ToShortDateString, "Cuenta,Titulo,Cuenta,Centro de Costos,Saldo Deudor,Saldo Acreedor", sb.ToString, "20,0,36,0,3,3", ConfigDir, User, "", "00")
            Else
                Resultado = ""
            End If
        Else

            Total = 0
            Total2 = 0

            For k = 1 To p3
                SaldoDeudor = 0
                SaldoAcreedor = 0
                Cta = ArrayAnali(k)
                sb.Append(Cta + vbTab)
                intk = Array.BinarySearch(cuentas, Cta)
                If intk < 0 Then intk = 0
                Dim Titulo As String = IIf(intk = 0, "Sin Título", contractuentas(intk))
                sb.Append(Titulo + vbCr)
                For intj = 1 To p2
                    Dim tempcta As String = ArrayCuenta(intj)
                    For i = 1 To MaxReg
                        If Cta = ArrayAnalitica(i).CtaAnalitica And tempcta = ArrayAnalitica(i).CtaContable Then
                            Ta += ArrayAnalitica(i).ValorIntroducido
                        End If
                    Next i
                    If Ta Then
                        sb.Append(" " + vbTab)
                        sb.Append(" " + vbTab)
                        sb.Append(tempcta + vbTab)
                        intk = Array.BinarySearch(ctas, tempcta)
                        If intk < 0 Then intk = 0
                        Dim Titulo2 As String = IIf(intk = 0, "Sin Título", Titulos(intk))
                        sb.Append(Titulo2 + vbTab)
                        If Ta < 0 Then
                            sb.Append(" " + vbTab)
                            sb.Append(Ta & vbCr)
                            SaldoAcreedor += Ta
                            Total += Ta
                        Else
                            sb.Append(Ta & vbTab)
                            sb.Append(" " + vbCr)
                            SaldoDeudor += Ta
                            Total2 += Ta
                        End If
                    End If
                    Ta = 0
                Next intj

                sb.Append("*" + vbTab)
                sb.Append(" " + vbTab)
                sb.Append(" " + vbTab)
                sb.Append("Total Cuenta" + vbTab)
                If SaldoDeudor Then
                    sb.Append(SaldoDeudor & vbTab)
                Else
                    sb.Append(" " + vbTab)
                End If
                If SaldoAcreedor Then
                    sb.Append(SaldoAcreedor & vbCr)
                Else
                    sb.Append(" " + vbCr)
                End If
                If SaldoAcreedor <> 0 And SaldoDeudor <> 0 Then
                    sb.Append(" " + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append(" " + vbTab)
                    sb.Append("Diferencia" + vbTab)
                    If SaldoDeudor + SaldoAcreedor < 0 Then
                        SaldoAcreedor2 += SaldoDeudor + SaldoAcreedor
                        sb.Append(" " + vbTab)
                        sb.Append(SaldoDeudor + SaldoAcreedor & vbCr)
                    Else
                        SaldoDeudor2 += SaldoDeudor + SaldoAcreedor
                        sb.Append(SaldoDeudor + SaldoAcreedor & vbTab)
                        sb.Append(" " + vbCr)

                    End If
                End If
            Next k
            sb.Append(" " + vbCr)

            sb.Append("*" + vbTab)
            sb.Append(" " + vbTab)
            sb.Append(" " + vbTab)
            sb.Append("Total General" + vbTab)
            If Total2 Then
                sb.Append(Total2 & vbTab)
            Else
                sb.Append(" " + vbTab)
            End If
            If Total Then
                sb.Append(Total & vbCr)
            Else
                sb.Append(" " + vbCr)
            End If


            If Total <> 0 And Total2 <> 0 Then
                sb.Append(" " + vbTab)
                sb.Append(" " + vbTab)
                sb.Append(" " + vbTab)
                sb.Append("Diferencia" + vbTab)
                Dim added As Double = Total + Total2
                If added > 0 Then
                    sb.Append(added & vbTab)
                    sb.Append(" " + vbCr)
                Else
                    sb.Append(" " + vbTab)
                    sb.Append(added & vbCr)
                End If
            End If


            nsanali.CloseDB()
            nsgev.CloseDB()
            nsplc.CloseDB()
            If MasDatos = True Then sb.Append(vbTab & vbTab & vbTab & "Hay más datos..." & vbCrLf)
            Resultado = NSMenus.Present("Mayor de Centros de Costos desde " & Fechaf1 & " hasta " & Fechaf2, m.Empresa, Today.ToShortDateString, "Cuenta,Centro Costo,Cuenta,Titulo,Saldo Deudor,Saldo Acreedor", sb.ToString, "36,0,20,0,3,3", ConfigDir, User, "", "00")

        End If
        Return Resultado
    End Function

#End Region

#Region "Control analitica"
    Public Function VisualizaControlAnalitica(ByVal m As Menu) As String
        Dim nsf As New NSFile("", "", False)

        OpenTable(nsf, m.Empresa, "Planc", DatosDir)
        If m.GetValue(0) = "1" Then
            nsf.Filter("NIVEL = 0 and analitica = 1", 0, 2000000000, "", "")
        Else
            nsf.Filter("analitica = 1", 0, 2000000000, "", "")
        End If

        Dim Maxreg As Integer = nsf.RecordCount
        nsf.MoveFirst()
        nsf.Sort("CUENTA")
        nsf.MoveFirst()
        Dim Sb As New StringBuilder
        Do While Not nsf.Eof
            Sb.Append(nsf.KField(1, 0) & vbTab)
            Sb.Append(nsf.KField(2, 0) & vbCr)
            nsf.MoveNext(True)
        Loop
        nsf.CloseDB()
        If Maxreg > 0 Then
            Return NSMenus.Present("Control de Cuentas Analítica ", m.Empresa, Today.ToShortDateString, "Cuenta,Centro Costo", Sb.ToString, "0,0", ConfigDir, User, "", "00")
        Else
            Return "MSG:No hay cuentas que Controlen la Analìtica"
        End If
    End Function
#End Region

#Region "Comprueba centros de costo"

    Public Function CompruebaCentrosDeCosto(ByVal m As Menu) As String
        Dim nsanali As New NSFile("", "", False)
        Dim nsfextra As New NSFile("", "", False)
        Dim nsplc As New NSFile("", "", False)
        Dim Sb As New StringBuilder
        Dim Ta, Cta, Empresa, Asiento, addicional As String
        Dim Primero As Boolean = False
        Dim SinRelacion As Boolean = False


        OpenTable(nsplc, m.Empresa, "planc", DatosDir)
        OpenTable(nsfextra, m.Empresa, "EXTRA", DatosDir)
        OpenTable(nsanali, m.Empresa, "anali", DatosDir)

        nsfextra.MoveFirst()
        nsfextra.Filter("ENLACE ANALITICA  > 0", 0, 2000000000, "", "")

        Do While Not nsfextra.Eof
            addicional = nsfextra.KField(6, 0)
            Ta = nsfextra.KField(18, 0)
            Cta = nsfextra.KField(3, 0)
            Empresa = nsfextra.KField(2, 0)
            Asiento = nsfextra.KField(1, 0)
            nsanali.Filter("ANALITICA  = " & Ta, 0, 2000000000, "", "")
            nsplc.SeekKey(Empresa, SeekEnum.adseekfirsteq)
            If nsplc.BookMark > 0 Then
                If nsplc.KField(6, 0) <> "1" Then
                    Sb.Append("Hay apuntes de centros de costes y no es una cuenta de analitica" + vbTab)
                    Sb.Append(Asiento + vbTab)
                    Sb.Append(Cta + vbTab)
                    Sb.Append(Empresa + vbTab)
                    Primero = True
                    If m.GetValue(1) = "1" Then
                        nsanali.Delete(-1, False)
                        nsfextra.Edit()
                        nsfextra.KField(18, 0) = ""
                        nsfextra.Update()
                        Sb.Append(addicional + vbTab)
                        Sb.Append("*" + vbCr)
                    Else
                        Sb.Append(addicional + vbCr)
                    End If
                ElseIf nsanali.sum("VALOR INTRODUCIDO") <> addicional Then
                    Sb.Append("No coincide el importe" + vbTab)
                    Sb.Append(Asiento + vbTab)
                    Sb.Append(Cta + vbTab)
                    Sb.Append(Empresa + vbTab)
                    Sb.Append(addicional + vbCr)
                    Primero = True
                End If
            End If
            nsfextra.MoveNext(True)

        Loop
        Dim nsanaliemp As New NSFile("", "", False)

        OpenTable(nsanaliemp, m.Empresa, "anali", DatosDir)

        nsanaliemp.MoveFirst()
        Dim saltar() As String
        ReDim Preserve saltar(0)
        Dim contador As Integer = 0
        Dim indice As Integer
        Dim saltar2 As Boolean = True
        Dim vanali As String
        nsfextra.MoveFirst()
        nsanali.Filter("", 0, 2000000000, "", "")
        Do While Not nsanaliemp.Eof
            vanali = nsanaliemp.KField(18, 0)
            nsfextra.Filter("ENLACE ANALITICA  = " & vanali, 0, 2000000000, "", "")
            If nsfextra.RecordCount = 0 Then
                SinRelacion = True
                Sb.Append("Apuntes en Centro de Costes Sin Relación con Diario" + vbTab)
                Sb.Append(nsanaliemp.KField(1, 0) + vbTab)
                Sb.Append(nsanaliemp.KField(3, 0) + vbTab)
                Sb.Append(nsanaliemp.KField(2, 0) + vbTab)
                Sb.Append(nsanaliemp.KField(13, 0) + vbTab)
                Sb.Append(nsanaliemp.KField(4, 0) + vbTab)
                Sb.Append(nsanaliemp.KField(19, 0) + vbTab)
                If m.GetValue(2) = "1" Then
                    If contador > 0 Then
                        saltar2 = True
                        For indice = 1 To contador
                            If saltar(indice) = nsanaliemp.KField(18, 0) Then saltar2 = False
                        Next indice
                        If saltar2 Then
                            contador += 1
                            ReDim Preserve saltar(contador)
                            saltar(contador) = nsanaliemp.KField(18, 0)
                        End If
                    Else
                        contador += 1
                        ReDim Preserve saltar(contador)
                        saltar(contador) = nsanaliemp.KField(18, 0)
                    End If
                    Sb.Append("*" + vbCr)
                Else
                    Sb.Append(" " + vbCr)
                End If
            End If
            nsanaliemp.MoveNext(True)
        Loop
        If contador > 0 And m.GetValue(2) = "1" Then
            For indice = 1 To contador
                nsanali.MoveFirst()
                nsanaliemp.Filter("ANALITICA = " & saltar(indice), 0, 2000000000, "", "")
                nsanaliemp.Delete(-1, False)
            Next indice
        End If
        nsplc.Filter("NIVEL = 0 and analitica = 1", 0, 2000000000, "", "")
        nsplc.MoveFirst()
        Dim cuenta1 As String
        Dim imprimiodatos As Boolean = False
        Do While Not nsplc.Eof
            cuenta1 = nsplc.KField(1, 0)
            nsfextra.Filter("CUENTA = " & cuenta1, 0, 2000000000, "", "")
            nsfextra.MoveFirst()
            nsfextra.Sort("fecha")
            Do While Not nsfextra.Eof
                If Len(Trim(nsfextra.KField(18, 0))) = 0 Then
                    imprimiodatos = True
                    Sb.Append("No Hay apuntes de Centro de Costes" + vbTab)
                    Sb.Append(nsfextra.KField(1, 0) + vbTab)
                    Sb.Append(nsfextra.KField(3, 0) + vbTab)
                    Sb.Append(nsfextra.KField(2, 0) + vbTab)
                    Sb.Append(nsfextra.KField(6, 0) + vbCr)
                End If
                nsfextra.MoveNext(True)
            Loop
            nsplc.MoveNext(True)
        Loop
        nsanaliemp.CloseDB()
        nsfextra.CloseDB()
        nsplc.CloseDB()
        nsanali.CloseDB()

        If Primero Or SinRelacion Or imprimiodatos Then
            If SinRelacion Then Return NSMenus.Present("Registro de errores en Centros de Costo ", m.Empresa, Today.ToShortDateString, "Observación,Fecha,Asiento,Cuenta,Importe,Descripción,Cta.Analìtica,*", Sb.ToString, "0,0,63,0,3,0,0,0", ConfigDir, User, "", "00")
            Return NSMenus.Present("Registro de errores en Centros de Costo ", m.Empresa, Today.ToShortDateString, "Descripcion,Fecha,Asiento,Cuenta,Importe,*", Sb.ToString, "0,0,63,0,3,0", ConfigDir, User, "", "00")
        Else
            Return "MSG:No se encontraron errores en el Centro de Costos"
        End If

    End Function
#End Region

    Public Function TituloPlan(ByVal cuenta As String, ByVal m As Menu, ByVal nsf As NSFile) As String
        nsf.SeekKey(cuenta, SeekEnum.adseekfirsteq)
        If nsf.BookMark > 0 Then Return Trim(nsf.KField(2, 0)) Else Return "Sin Título"

    End Function


#End Region


End Class
