Imports NSFileControl4

Friend Partial Class H_varios

    Public Function CorrigeMayorCentroCostos(cuenta As String, Nsf As NSFile, CostoFin As Integer, CuentaCosto As Array) As String
        Dim I As Integer
        Dim K As Integer
        Dim Cta As String
        Dim Ccosto As String
        Dim ND As String
        Dim Tipo As String
        Dim j As Integer
        Dim SaldoC1() As Double
        Dim SaldoC2() As Double
        Dim SaldoC(,) As Double

        ReDim SaldoC1(0 To 12)
        ReDim SaldoC2(0 To 12)
        ReDim SaldoC(0 To 6, 0 To CostoFin)

        Nsf.MoveFirst()
        For I = 1 To CostoFin
            Cta = Trim(Nsf.KField(1))
            Ccosto = Nsf.KField(3)
            ND = Nsf.KField(5)
            Cta = Trim(Left(Nsf.KField(1), Len(cuenta)))
            Tipo = Nsf.KField(8)
            If Ccosto = "0" And Trim(Left(Nsf.KField(1), Len(cuenta))) = cuenta Then
                j = Array.IndexOf(CuentaCosto, cuenta)
                For K = 1 To 12
                    If K > 1 AndAlso (UCase(Tipo) = "A" OrElse UCase(Tipo) = "B" OrElse UCase(Tipo) = "C") Then Continue For
                    Select Case UCase(Tipo)
                        Case "A"
                            If ND = "1" Then
                                SaldoC(1, j) += Nsf.KField(12)
                            Else
                                SaldoC(2, j) += Nsf.KField(13)
                            End If
                        Case "B"
                            If ND = "1" Then
                                SaldoC(3, j) += Nsf.KField(12, 13)
                            Else
                                SaldoC(4, j) += Nsf.KField(13, 13)
                            End If
                        Case "C"
                            If ND = "1" Then
                                SaldoC(5, j) += Nsf.KField(12, 14)
                            Else
                                SaldoC(6, j) += Nsf.KField(13, 14)
                            End If
                        Case Else
                            SaldoC1(K) += Nsf.KField(12, K)
                            SaldoC2(K) += Nsf.KField(13, K)
                    End Select
                Next
            End If
            Nsf.MoveNext(True)
        Next
        Nsf.SeekKey(cuenta, NSFile.SeekEnum.adseekfirsteq)
        If Nsf.BookMark > 0 Then
            Nsf.Edit()
            j = Array.IndexOf(CuentaCosto, cuenta)
            Nsf.KField(12) = SaldoC(1, j)
            Nsf.KField(13) = SaldoC(2, j)
            Nsf.KField(12, 13) = SaldoC(3, j)
            Nsf.KField(13, 13) = SaldoC(4, j)
            Nsf.KField(12, 14) = SaldoC(5, j)
            Nsf.KField(13, 14) = SaldoC(6, j)
            For K = 1 To 12
                Nsf.KField(12, K) = SaldoC1(K)
                Nsf.KField(13, K) = SaldoC2(K)
            Next
            Nsf.Update()
        End If
        Return ""
    End Function

    Public Function PresentaExtracto(m As Menu) As String
        Const strNull As String = ChrW(160)
        Dim Cta, Titulo As String
        Dim CtaDesde As String, CtaHasta As String
        Dim Desde As String, Hasta As String
        Dim sb As Text.StringBuilder
        Dim Nsf As NSFile, CostoF As NSFile, Nsf2 As NSFile
        Dim Debe As Boolean
        Dim DebTit, HabTit As Double
        Dim DebTot, HabTot, sum_S As Double
        Dim aSaldo() As String
        Dim I, J, s As Integer
        Dim Subt As String

        CtaDesde = m.GetValue(0)
        CtaHasta = m.GetValue(1)
        Desde = m.GetValue(2)
        Hasta = m.GetValue(3)

        If CDate(Desde) > CDate(Hasta) Then
            Return "ERROR Verifique bien las fechas"
        End If
        sb = New Text.StringBuilder
        Nsf = New NSFile
        CostoF = New NSFile
        Nsf2 = New NSFile
        MainMenu.SharedSubs.OpenTable(Nsf2, m.Empresa, "Anali", DatosDir)
        MainMenu.SharedSubs.OpenTable(Nsf, m.Empresa, "Anali", DatosDir)
        MainMenu.SharedSubs.OpenTable(CostoF, m.Empresa, "Costo", DatosDir)
        CostoF.Filter("Nivel = 0")
        CostoF.Sort("cuenta")
        CostoF.MoveFirst()
        DebTot = 0
        HabTot = 0
        sum_S = 0
        s = 0
        ReDim Preserve aSaldo(0)
        While Not CostoF.Eof
            sum_S = 0
            Debe = False
            DebTit = 0
            HabTit = 0
            Subt = ""
            Cta = Trim(CostoF.KField(1))
            Titulo = Trim(CostoF.KField(2))
            Nsf.Filter("cuenta analítica = " & Cta & " and Fecha  >= " & Desde & " And Fecha <= " & Hasta & " and cuenta analítica >= " & CtaDesde & " and cuenta analítica <= " & CtaHasta)
            Nsf.Sort("cuenta analítica+fecha")
            Nsf.MoveFirst()
            While Not Nsf.Eof
                J += 1
                s = 1
                If Not Debe OrElse Subt <> Trim(Nsf.KField(19)) Then
                    Debe = True
                    Subt = Trim(Nsf.KField(19))
                    sb.Append(Cta & vbTab)
                    sb.Append(Titulo & vbTab)
                    aSaldo = Split(Saldo_anterior(Desde, Cta, m.Empresa, Nsf2), " ")
                    If aSaldo(0) <> "0" Or aSaldo(1) <> "0" Then
                        sb.Append(strNull & vbTab)
                        sb.Append(strNull & vbTab)
                        sb.Append("Saldo Anterior" & strNull & vbTab)
                        If aSaldo(0) <> "0" Then
                            sb.Append(aSaldo(0) & vbTab)
                        Else
                            sb.Append(strNull & vbTab)
                        End If
                        If aSaldo(1) <> "0" Then
                            sb.Append(aSaldo(1) & vbTab)
                        Else
                            sb.Append(strNull & vbTab)
                        End If
                        sum_S = CDbl(aSaldo(0)) + CDbl(aSaldo(1))
                        sb.Append(sum_S & vbTab)
                        sb.Append(strNull & vbCr)
                        sb.Append(strNull & vbTab)
                        sb.Append(strNull & vbTab)
                    End If
                    sb.Append(Nsf.KField(1) & vbTab)
                    sb.Append(Trim(Nsf.KField(3)) & vbTab)
                    sb.Append(Trim(Nsf.KField(4)) & vbTab)
                    If Nsf.KField(5) = "1" Then
                        sb.Append(Nsf.KField(6) & vbTab)
                        sum_S += Nsf.KField(6)
                        DebTit += Nsf.KField(6)
                        sb.Append(strNull & vbTab)
                    Else
                        sb.Append(strNull & vbTab)
                        sb.Append(Nsf.KField(6) & vbTab)
                        sum_S += Nsf.KField(6)
                        HabTit += Nsf.KField(6)
                    End If

                    sb.Append(sum_S & vbTab)
                    sb.Append(Nsf.KField(2) & vbCr)
                Else
                    sb.Append(strNull & vbTab)
                    sb.Append(strNull & vbTab)
                    sb.Append(Nsf.KField(1) & vbTab)
                    sb.Append(Trim(Nsf.KField(3)) & vbTab)
                    sb.Append(Trim(Nsf.KField(4)) & vbTab)
                    If Nsf.KField(5) = "1" Then
                        sb.Append(Nsf.KField(6) & vbTab)
                        sum_S += Nsf.KField(6)
                        DebTit += Nsf.KField(6)
                        sb.Append(strNull & vbTab)
                    Else
                        sb.Append(strNull & vbTab)
                        sb.Append(Nsf.KField(6) & vbTab)
                        HabTit += Nsf.KField(6)
                        sum_S += Nsf.KField(6)
                    End If

                    sb.Append(sum_S & vbTab)
                    sb.Append(Nsf.KField(2) & vbCr)
                    Debe = True
                End If

                Nsf.MoveNext(True)
            End While
            If Debe Then
                If aSaldo(0) <> "0" Or aSaldo(1) <> "0" Then
                    Subt = "Total Periodo"
                Else
                    Subt = "Total Mayor"
                End If
                sb.Append("*" & vbTab)
                sb.Append(strNull & vbTab)
                sb.Append(strNull & vbTab)
                sb.Append(strNull & vbTab)
                sb.Append(Subt & vbTab)
                If DebTit <> 0 Then
                    sb.Append(DebTit & vbTab)
                Else
                    sb.Append(strNull & vbTab)
                End If
                If HabTit <> 0 Then
                    sb.Append(HabTit & vbTab)
                Else
                    sb.Append(strNull & vbTab)
                End If

                sb.Append(DebTit + HabTit & vbTab)
                sb.Append(strNull & vbCr)
                If Subt = "Total Mayor" Then
                    For I = 1 To 8
                        sb.Append(strNull & vbTab)
                    Next
                    sb.Append(strNull & vbCr)
                End If
                DebTot = DebTot + DebTit + CDbl(aSaldo(0))
                HabTot = HabTot + HabTit + CDbl(aSaldo(1))
                If aSaldo(0) <> "0" Or aSaldo(1) <> "0" Then
                    sb.Append("*" & vbTab)
                    sb.Append(strNull & vbTab)
                    sb.Append(strNull & vbTab)
                    sb.Append(strNull & vbTab)
                    sb.Append("Total Mayor" & vbTab)
                    If DebTit <> 0 Then
                        sb.Append(DebTit + CDbl(aSaldo(0)) & vbTab)
                    ElseIf DebTit = 0 Then
                        If aSaldo(0) <> "0" Then
                            sb.Append(aSaldo(0) & vbTab)
                        Else
                            sb.Append(strNull & vbTab)
                        End If
                    Else
                        sb.Append(strNull & vbTab)
                    End If
                    If HabTit <> 0 Then
                        sb.Append(HabTit + CDbl(aSaldo(1)) & vbTab)
                    ElseIf HabTit = 0 Then
                        If aSaldo(1) <> "0" Then
                            sb.Append(aSaldo(1) & vbTab)
                        Else
                            sb.Append(strNull & vbTab)
                        End If

                    Else
                        sb.Append(strNull & vbTab)
                    End If

                    sb.Append(DebTit + HabTit + CDbl(aSaldo(0)) + CDbl(aSaldo(1)) & vbTab)
                    sb.Append(strNull & vbCr)
                    For I = 1 To 8
                        sb.Append(strNull & vbTab)
                    Next
                    sb.Append(strNull & vbCr)
                End If
            End If
            If J > MaxLines Then
                Exit While
            End If
            CostoF.MoveNext(True)
        End While
        Nsf.CloseDB()
        CostoF.CloseDB()
        Nsf2.CloseDB()
        If s > 0 Then
            sb.Append("_" & strNull & vbCr)
            sb.Append("*" & vbTab)
            For I = 1 To 3
                sb.Append(strNull & vbTab)
            Next

            sb.Append("Total General" & strNull & vbTab)
            If DebTot <> 0 Then
                sb.Append(DebTot & vbTab)
            Else
                sb.Append(strNull & vbTab)
            End If
            If HabTot <> 0 Then
                sb.Append(HabTot & vbTab)
            Else
                sb.Append(strNull & vbTab)
            End If
            sb.Append(DebTot + HabTot & vbTab)
            sb.Append(strNull & vbCr)
            Return NSMenus.Present("Mayor de Centros de Costos desde " & Desde & " hasta " & Hasta, m.Empresa, Date.Today.ToShortDateString, _
                                   "Cuenta,Titulo,Fecha,Asiento,Descripción,Debe,Haber,Saldo,Cuenta", _
                                   sb.ToString, _
                                  "36,0,0,63,0,3,3,3,20", ConfigDir, User, "", "00")
        Else
            Return "MSG:No hay datos"
        End If

    End Function
    Public Function Saldo_anterior(desde As String, cta As String, empresa As String, Nsf As NSFile) As String
        Dim SumaH As Double
        Dim Haber As Double
        Dim I As Integer
        Nsf.Filter("cuenta analítica = " & cta & " and Fecha < " & desde)
        SumaH = 0
        Haber = 0
        For I = 1 To Nsf.RecordCount
            If Nsf.KField(5) = "1" Then
                SumaH += Nsf.KField(6)
            Else
                Haber += Nsf.KField(6)
            End If
            Nsf.MoveNext(True)
        Next

        Return SumaH & " " & Haber

    End Function
    Public Function VisualizarCentosDeCosto(m As Menu) As String
        Dim Cost As New NSFile
        Dim sb = New Text.StringBuilder

        MainMenu.SharedSubs.OpenTable(Cost, m.Empresa, "COSTO", DatosDir)
        Cost.MoveFirst()
        Do While Not Cost.Eof
            sb.Append(Cost.KField(1) & vbTab)
            sb.Append(Cost.KField(2) & vbTab)
            sb.Append(Cost.KField(3) & vbCr)
            Cost.MoveNext(True)
        Loop
        Cost.CloseDB()
        If Cost.RecordCount > 0 Then
            Return NSMenus.Present("Centros de Costo", m.Empresa, Date.Today.ToShortDateString, _
                                      "Cuenta,Descripción,NIVEL", _
                                      sb.ToString, _
                                      "0,0,3", ConfigDir, User, "", "00")
        Else
            Return "MSG:No hay datos"
        End If
    End Function
End Class
