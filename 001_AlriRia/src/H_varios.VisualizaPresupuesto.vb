Partial Friend Class H_varios

    'VISUALIZA EL PRESUPUESTO
    Function VisualizaPresupuesto(ByVal m As Menu) As String
        Dim Mensa As String
        Dim IsData As Boolean = False
        Dim Consolidado As Boolean = False
        Dim W_analitica As String = GetTotal2("presupuestoanalitico", "")

        Dim PresuM As Double
        Dim I As Integer

        Dim SQLData As New System.Text.StringBuilder
        Dim Filtro As String = ""
        Dim W_presu As New NSFileControl4.NSFile("", "", False)
        If m.GetValue(4) = "1" Then Consolidado = True
        Try
            MainMenu.SharedSubs.OpenTable(W_presu, m.Empresa, "presu", DatosDir)
            Filtro = Filtro & "Cuenta Like " & Lik(Trim(m.GetValue(0)))
            If m.GetOption = 1 Then
                Filtro = Filtro & " and nivel = 0"
            ElseIf m.GetOption = 2 Then
                Filtro = Filtro & " and nivel > 0"
            End If
            W_presu.Filter(Filtro, 0, 2000000000, "", "")
            W_presu.MoveFirst()
            Dim Total12M As Double = 0
            While Not W_presu.Eof
                PresuM = W_presu.KField(3, 0)
                For I = 1 To 11
                    PresuM = PresuM + W_presu.KField(3, I)
                Next
                If Not Consolidado Then
                    SQLData.Append(Trim(W_presu.KField(1, 0)) & vbTab)
                    SQLData.Append(W_presu.KField(2, 0) & vbTab)
                    SQLData.Append(PresuM & vbTab)
                    For I = 0 To 11
                        If I < 11 Then
                            SQLData.Append(W_presu.KField(3, I) & vbTab)
                        Else
                            SQLData.Append(W_presu.KField(3, I) & vbCr)
                        End If
                    Next
                    IsData = True
                    Total12M = Total12M + PresuM
                Else
                    If PresuM <> 0.0 Then
                        SQLData.Append(Trim(W_presu.KField(1, 0)) & vbTab)
                        SQLData.Append(W_presu.KField(2, 0) & vbTab)
                        SQLData.Append(PresuM & vbTab)
                        For I = 0 To 11
                            If I < 11 Then
                                SQLData.Append(W_presu.KField(3, I) & vbTab)
                            Else
                                SQLData.Append(W_presu.KField(3, I) & vbCr)
                            End If
                        Next
                        IsData = True
                        Total12M = Total12M + PresuM
                    End If
                End If
                W_presu.MoveNext(True)
            End While
            W_presu.CloseDB()
            If IsData Then
                Mensa = NSMenus.Present("Planificación Presupuestaria", m.Empresa, System.DateTime.Today.ToShortDateString, "Código,Título,Total,Ene,Feb,Mar,Abr,May,Jun,Jul,Ago,Sep,Oct,Nov,Dic", SQLData.ToString, "0,0,3,3,3,3,3,3,3,3,3,3,3,3,3", ConfigDir, User, "", "00")
            Else
                Mensa = "MSG:No hay datos"
            End If
        Catch ex As Exception
            W_presu.CloseDB()
            Mensa = "ERROR:" & ex.ToString
        End Try
        Return Mensa
    End Function

    'GENERA UNA VISTA QUE CONTIENE EL PRESUPUESTO Y SALDOS DEL PERIODO 
    Function VisualizaPresupuesto2(ByVal m As Menu) As String
        Dim Mensa As String
        Dim ContGrupo As Integer = 0
        Dim j As Integer = 0
        Dim Diferencia As Double
        Dim SinPresu(3) As Double
        Dim cVarDeudor As String = GetTotal2("PresuDeudor", "")
        Dim cVarAcreedor As String = GetTotal2("Presuacreedor", "")
        Dim G0 As String = ""
        Dim S As String = ""
        Dim Str As String
        Dim VDD As String() = Trim(cVarDeudor).Split(New Char() {" "c, ","c, "."c, ":"c})
        Dim Filtro, Tabla, KeyS, Mascara As String
        Dim P, N1 As Integer
        Dim AL_Presu As Integer
        Dim IsPos As Boolean = False
        Dim Consolidada As Boolean = False
        Dim REnlace As New NSFileControl4.NSFile("", "", False)
        Dim RCuentas As New NSFileControl4.NSFile("", "", False)
        Dim SQLData As New System.Text.StringBuilder
        Try
            For Each Str In VDD
                Dim Dato As String = Str
                If Dato.Trim <> "" Then
                End If
            Next
            Array.Sort(VDD)
            Dim VAA As String() = Trim(cVarAcreedor).Split(New Char() {" "c, ","c, "."c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each Str In VAA
                Dim Dato As String = Str
                If Dato.Trim <> "" Then
                End If
            Next
            Array.Sort(VAA)
            Filtro = ""
            P = CType(m.GetValue(0), Integer)
            N1 = CType(m.GetValue(1), Integer)
            G0 = GetTotal2("Apertura", "")
            If (P > N1) And (G0 = "01") Then
                Return "ERROR Verifique bien los meses de consulta"
            End If
            'condiciones menu
            Dim Cta1, Cta2 As String
            Cta1 = CType(m.GetValue(2), String)
            Cta2 = CType(m.GetValue(3), String)
            Mascara = CType(m.GetValue(4), String)
            Dim Mensual As String = CType(m.GetValue(5), String)
            KeyS = CType(m.GetValue(7), String)
            Dim Refrescar As String = CType(m.GetValue(8), String)
            Dim W_analitica As String = GetTotal2("presupuestoanalitico", "")
            Dim W_NivelC As String
            Dim W_NP1, W_NP2, W_NP3, W_NP4 As String
            If W_analitica = "1" Then
                Tabla = "COSTO"
                Filtro = Filtro & " and ANALITICA = 1"
                W_NivelC = GetTotal2("NivelesCosto", "")
                W_NP1 = Mid(W_NivelC, 1, 1)
                W_NP2 = Mid(W_NivelC, 2, 1)
                W_NP3 = Mid(W_NivelC, 3, 1)
                W_NP4 = Mid(W_NivelC, 4, 2)
                If W_NP1 <> "0" Then
                    AL_Presu = CType(W_NP1, Integer)
                ElseIf W_NP2 <> "0" Then
                    AL_Presu = CType(W_NP2, Integer)
                ElseIf W_NP3 <> "0" Then
                    AL_Presu = CType(W_NP3, Integer)
                End If
            Else
                Tabla = "PLANC"
                Filtro = Filtro & " and ANALITICA = 0"
                Dim W_niv, W_aux As String
                W_niv = GetTotal2("NIVEL", "")
                j = 1
                Dim W_nP As String
                W_niv = W_niv & GetTotal2("AUX", "")
                W_aux = GetTotal2("AUX", "")
                For j = 1 To 5
                    W_nP = Mid(W_niv, j, 1)
                    If IsNumeric(W_nP) And W_nP <> "0" Then S = S & W_nP & ","
                Next j
                For j = 1 To 2
                    W_nP = Mid(W_aux, j, 1)
                    If IsNumeric(W_nP) And W_nP <> "0" Then S = S & W_nP & ","
                Next j
                W_nP = Mid(W_aux, 3, 2)
                If IsNumeric(W_nP) And W_nP <> "00" Then S = S & Mid(W_aux, 3, 2)
                Dim Vsub() As String = S.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Array.Sort(Vsub, Function(a As String, b As String) CInt(a).CompareTo(CInt(b)))
                AL_Presu = CType(Vsub(0), Integer)
            End If
            MainMenu.SharedSubs.OpenTable(REnlace, m.Empresa, "Presu", DatosDir)
            Select Case UCase(KeyS)
                Case "SOLO MAYORES" : Filtro = Filtro & " and NIVEL > 0"
                Case "SOLO AUXILIARES" : Filtro = Filtro & " and NIVEL = 0"
                Case "NIVEL 1" : Filtro = Filtro & " and NIVEL = 1"
                Case "NIVEL 2" : Filtro = Filtro & " and NIVEL = 2"
                Case "NIVEL 3" : Filtro = Filtro & " and NIVEL = 3"
                Case "NIVEL 4" : Filtro = Filtro & " and NIVEL = 4"
                Case "NIVEL 5" : Filtro = Filtro & " and NIVEL = 5"
            End Select
            If Filtro <> "" Then
                Filtro = Mid(Filtro, 6, Len(Filtro))
            End If
            Filtro = Filtro & " and Cuenta Like " & Lik(Trim(m.GetValue(6)))
            Filtro = Filtro & " and cuenta >= " & Cta1
            Filtro = Filtro & " and cuenta <= " & Cta2
            Dim PresuT As Double
            Dim Total1, Total2, Total4, Total5 As Double
            Dim CtaAnt As String
            Dim NReg As Integer
            MainMenu.SharedSubs.OpenTable(RCuentas, m.Empresa, Tabla, DatosDir)
            RCuentas.MoveFirst()
            If Mensual <> "1" Then
                REnlace.Filter(Filtro, 0, 2000000000, "", "")
            Else
                If Tabla = "COSTO" Then
                    Filtro = "ANALITICA = 1"
                Else
                    Filtro = "ANALITICA = 0"
                End If
                REnlace.Filter(Filtro, 0, 2000000000, "", "")
            End If
            REnlace.MoveFirst()
            REnlace.Sort("cuenta")
            NReg = REnlace.RecordCount
            CtaAnt = ChrW(160) & ChrW(160)
            Total1 = 0
            Total2 = 0
            Total4 = 0
            Total5 = 0
            Dim Cta As String
            Dim carga As Boolean
            Dim i As Integer
            Dim BD, BS As String
            Dim PM As Double
            If Tabla = "PLANC" Then
                Select Case P
                    Case 0 : P = CType(G0, Integer)
                    Case 13, 14
                        P = UltimoMes(CType(G0, Integer))
                End Select
                Select Case N1
                    Case 0 : N1 = CType(G0, Integer)
                    Case 13, 14
                        N1 = UltimoMes(CType(G0, Integer))
                End Select
            End If
            While Not REnlace.Eof
                carga = True
                Consolidada = False
                Dim Grabar As Boolean = False
                PresuT = 0
                Dim Grupo As Boolean = False
                Cta = Trim(REnlace.KField(1, 0))
                PresuT = PresuT + GetDHSPresu(REnlace, P, N1, G0)
                If Tabla = "PLANC" Then
                    If REnlace.KField(5, 0) = "0" Then
                        For i = 0 To UBound(VAA)
                            BD = VAA(i)
                            If Left(Cta, Len(BD)) = BD Then
                                Grupo = True
                                Exit For
                            End If
                        Next i
                    End If
                End If
                RCuentas.SeekKey(Cta)
                If RCuentas.BookMark > 0 Then
                    GetDHS(RCuentas, P, N1, SinPresu, G0)
                    PM = Main1.RoundD((SinPresu(0) + SinPresu(1)), 2)
                    carga = True
                Else
                    PM = 0.0
                    carga = False
                End If

                If Refrescar = "0" Then
                    Consolidada = True
                Else
                    If Refrescar = "1" Then
                        If (Main1.RoundD(PresuT, 2) <> 0.0) Or (Main1.RoundD(PM, 2) <> 0.0) Then
                            Consolidada = True
                        Else
                            Consolidada = False
                        End If
                    Else
                        Consolidada = True
                    End If
                End If
                If Tabla = "COSTO" Then
                    Grupo = False
                End If
                If Consolidada Then
                    If Mensual = "1" Then
                        If Len(Trim(Cta)) = CInt(Trim(Mascara)) Then Grabar = True
                    Else
                        Grabar = True
                    End If
                    If Grabar Then
                        ContGrupo += 1
                        If ContGrupo = 1 Then
                            CtaAnt = Trim(Cta)
                        Else
                            If Left(CtaAnt, AL_Presu) <> Left(Trim(Cta), AL_Presu) Then
                                If CtaAnt <> ChrW(160) & ChrW(160) Then
                                    Dim SubT As Double
                                    If Total1 <> 0.0 Then SubT = Total2 / Total1 * 100 - 100 Else SubT = 0
                                    If SubT < 0 Then SubT = SubT * -1
                                    If Tabla = "PLANC" Then
                                        BS = Left(CtaAnt, AL_Presu)
                                        Dim GrupoAnt As Boolean = False
                                        For i = 0 To UBound(VAA)
                                            BD = VAA(i)
                                            If Left(CtaAnt, Len(BD)) = BD Then
                                                GrupoAnt = True
                                                Exit For
                                            End If
                                        Next i
                                        BS = Left(CtaAnt, AL_Presu)
                                        SQLData.Append(ChrW(160) & vbTab)
                                        SQLData.Append("Total Grupo" & ChrW(160) & BS & vbTab)
                                        SQLData.Append(Total1 & vbTab)
                                        SQLData.Append(Total2 & vbTab)
                                        If GrupoAnt Then
                                            Diferencia = Total1 - Total2
                                            If Diferencia < 0 Then Diferencia = Diferencia * -1
                                            If Total2 > Total1 Then
                                                SQLData.Append(ChrW(160) & vbTab)
                                                SQLData.Append(ChrW(160) & vbTab)
                                                SQLData.Append(SubT & vbTab)
                                                SQLData.Append(Diferencia & vbCr)
                                            Else
                                                SQLData.Append(SubT & vbTab)
                                                SQLData.Append(Diferencia & vbCr)
                                            End If
                                        Else
                                            Diferencia = Total2 - Total1
                                            If Diferencia < 0 Then Diferencia = Diferencia * -1
                                            If Total1 > Total2 Then
                                                SQLData.Append(ChrW(160) & vbTab)
                                                SQLData.Append(ChrW(160) & vbTab)
                                                SQLData.Append(SubT & vbTab)
                                                SQLData.Append(Diferencia & vbCr)
                                            Else
                                                SQLData.Append(SubT & vbTab)
                                                SQLData.Append(Diferencia & vbCr)
                                            End If
                                        End If
                                        Total4 += Total1
                                        Total5 += Total2
                                        SQLData.Append("_" & ChrW(160) & vbCr)
                                        Total1 = 0
                                        Total2 = 0
                                    Else
                                        BS = Left(CtaAnt, AL_Presu)
                                        SQLData.Append(ChrW(160) & vbTab)
                                        SQLData.Append("Total Grupo" & ChrW(160) & BS & vbTab)
                                        SQLData.Append(Total1 & vbTab)
                                        SQLData.Append(Total2 & vbTab)
                                        Diferencia = Total1 - Total2
                                        If Diferencia < 0 Then Diferencia = Diferencia * -1
                                        If Total2 > Total1 Then
                                            SQLData.Append(ChrW(160) & vbTab)
                                            SQLData.Append(ChrW(160) & vbTab)
                                            SQLData.Append(SubT & vbTab)
                                            SQLData.Append(Diferencia & vbCr)
                                        Else
                                            SQLData.Append(SubT & vbTab)
                                            SQLData.Append(Diferencia & vbCr)
                                        End If
                                        SQLData.Append("_" & ChrW(160) & vbCr)
                                        Total4 += Total1
                                        Total5 += Total2
                                        Total1 = 0
                                        Total2 = 0
                                    End If
                                End If
                                CtaAnt = Trim(Cta)
                            End If
                        End If
                        SQLData.Append(Cta & vbTab)
                        If InStr(UCase(Trim(REnlace.KField(2, 0))), "CUENTA SIN") <> 0 Then
                            Dim Titulo As String = LgVarios.GetTitulo(Cta, DatosDir, Empresa)
                            SQLData.Append(Trim(Titulo) & vbTab)
                        Else
                            SQLData.Append(Trim(REnlace.KField(2, 0)) & vbTab)
                        End If
                        If Grupo Then PresuT = PresuT * -1
                        If Main1.RoundD(PresuT, 2) <> 0.0 Then
                            SQLData.Append(PresuT & vbTab)
                        Else
                            SQLData.Append(ChrW(160) & vbTab)
                        End If
                        If carga Then
                            If Grupo Then
                                If PM <> 0.0 Then
                                    SQLData.Append(PM & vbTab)
                                Else
                                    SQLData.Append(ChrW(160) & vbTab)
                                End If
                            Else
                                If PM <> 0.0 Then
                                    SQLData.Append(PM & vbTab)
                                Else
                                    SQLData.Append(ChrW(160) & vbTab)
                                End If
                            End If
                        Else
                            SQLData.Append(ChrW(160) & vbTab)
                        End If
                        Total1 += PresuT
                        Total2 += PM
                        If Grupo Then
                            PM = -PM
                            PresuT = -PresuT
                        End If
                        Dim SubT2 As Double
                        If PresuT <> 0.0 Then SubT2 = PM / PresuT * 100 - 100 Else SubT2 = 0
                        If SubT2 < 0 Then SubT2 = SubT2 * -1
                        IsPos = False
                        If PM > PresuT Then IsPos = True
                        If IsPos Then
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(ChrW(160) & vbTab)
                            If (Main1.RoundD(PM - PresuT, 2) = 0.0) Then
                                SQLData.Append(ChrW(160) & vbTab)
                            Else
                                SQLData.Append(SubT2 & vbTab)
                            End If
                            If (PM - PresuT) < 0 Then
                                SQLData.Append(((PM - PresuT) * -1) & vbTab)
                            ElseIf (PM - PresuT) > 0 Then
                                SQLData.Append(PM - PresuT & vbTab)
                            Else
                                SQLData.Append(ChrW(160) & vbTab)
                            End If
                        Else
                            If (Main1.RoundD(PM - PresuT, 2) = 0.0) Then
                                SQLData.Append(ChrW(160) & vbTab)
                            Else
                                SQLData.Append(SubT2 & vbTab)
                            End If
                            If (PM - PresuT) < 0 Then
                                SQLData.Append(((PM - PresuT) * -1) & vbTab)
                            ElseIf (PM - PresuT) > 0 Then
                                SQLData.Append(PM - PresuT & vbTab)
                            Else
                                SQLData.Append(ChrW(160) & vbTab)
                            End If
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(ChrW(160) & vbTab)
                        End If
                        If carga Then
                            SQLData.Append(ChrW(160) & vbCr)
                        Else
                            SQLData.Append("*" & vbCr)
                        End If
                    End If
                End If
                REnlace.MoveNext(True)
            End While
            If ContGrupo > 0 Then
                Dim Grupo As Boolean = False
                If Tabla = "PLANC" Then
                    Dim W_ctaC As String
                    W_ctaC = Left(CtaAnt, AL_Presu)
                    For i = 0 To UBound(VAA)
                        BD = VAA(i)
                        If Left(CtaAnt, Len(BD)) = BD Then
                            Grupo = True
                            Exit For
                        End If
                    Next i
                End If
                BS = Left(CtaAnt, AL_Presu)
                SQLData.Append(ChrW(160) & vbTab)
                SQLData.Append("Total Grupo" & ChrW(160) & BS & vbTab)
                Total4 += Total1
                Total5 += Total2
                SQLData.Append(Total1 & vbTab)
                SQLData.Append(Total2 & vbTab)

                Dim SubT As Double
                If Total1 <> 0.0 Then SubT = Total2 / Total1 * 100 - 100 Else SubT = 0
                If SubT < 0 Then SubT = -SubT
                If Tabla = "COSTO" Then
                    If Total2 > Total1 Then
                        SQLData.Append(ChrW(160) & vbTab)
                        SQLData.Append(ChrW(160) & vbTab)
                        SQLData.Append(SubT & vbTab)
                        SQLData.Append(Total2 - Total1 & vbCr)
                    Else
                        SQLData.Append(SubT & vbTab)
                        SQLData.Append(Total1 - Total2 & vbCr)
                    End If
                Else
                    If Grupo Then
                        Diferencia = Total1 - Total2
                        If Diferencia < 0 Then Diferencia = -Diferencia
                        If Total2 < Total1 Then
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(SubT & vbTab)
                            SQLData.Append(Diferencia & vbCr)
                        Else
                            SQLData.Append(SubT & vbTab)
                            SQLData.Append(Diferencia & vbCr)
                        End If
                    Else
                        Diferencia = Total2 - Total1
                        If Diferencia < 0 Then Diferencia = -Diferencia
                        If Total1 > Total2 Then
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(ChrW(160) & vbTab)
                            SQLData.Append(SubT & vbTab)
                            SQLData.Append(Diferencia & vbCr)
                        Else
                            SQLData.Append(SubT & vbTab)
                            SQLData.Append(Diferencia & vbCr)
                        End If
                    End If
                End If
                SQLData.Append("_" & ChrW(160) & vbCr)
                SQLData.Append(ChrW(160) & vbTab)
                SQLData.Append("Total General" & ChrW(160) & vbTab)
                SQLData.Append(Total4 & vbTab)
                SQLData.Append(Total5 & vbTab)
                If Total5 > Total4 Then
                    SQLData.Append(ChrW(160) & vbTab)
                    SQLData.Append(ChrW(160) & vbTab)
                    SQLData.Append(vbTab)
                    SQLData.Append(Total5 - Total4 & vbCr)
                Else
                    SQLData.Append(ChrW(160) & vbTab)
                    SQLData.Append(Total4 - Total5 & vbCr)
                End If
            End If
            RCuentas.CloseDB()
            REnlace.CloseDB()
            If (NReg > 0) And ContGrupo > 0 Then
                Mensa = NSMenus.Present("Presupuestos", m.Empresa, System.DateTime.Today.ToShortDateString, "Cuenta,Titulo,Presupuesto,Real,%Menos,Menos,%Excedido,Excedido,*", SQLData.ToString, "20,0,3,3,3,3,3,3,0", ConfigDir, User, "", "00")
            Else
                Mensa = "MSG:No hay datos"
            End If
        Catch ex As Exception
            RCuentas.CloseDB()
            REnlace.CloseDB()
            Mensa = "ERROR: " & ex.ToString
        End Try
        Return Mensa
    End Function

End Class
