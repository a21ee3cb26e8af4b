' Builds three tab-separated accounting listings from per-company tables opened with OpenTable: a
' journal of entries between two date and entry positions, a per-account statement with opening
' and running balances, and a portfolio of items by due date. Each method filters or seeks its
' NSFile tables and appends one text row per record to a StringBuilder, with header rows prefixed
' by "*". It then hands that text and a comma-separated list of per-column codes to Present, or
' returns a "MSG" string when nothing qualified. MaxLineas caps the output of each method. The
' journal can also emit a "MAS" link that carries its cursor and running totals forward. Every
' opened table is closed with CloseDB once the loops end.
Imports System.Web

Partial Class ObviNor

    ''' <summary>
    ''' Walks the Extra table from a start key to an end date and entry, writing one row per line
    ''' whose diary code passes the filter. Rows are grouped by entry number (KField(3)), with a
    ''' "Total Asiento" row at each change when SaltoAsiento is set. TDebe, THaber and Apte arrive
    ''' as starting values, so a continued listing resumes numbering and totals where the previous
    ''' page stopped.
    ''' </summary>
    Function GetDatosDiario(ByVal Salida As String, ByVal Empresa As String, ByVal DesdeFecha As String, ByVal HastaFecha1 As String, ByVal DesdeAsiento As String, ByVal HastaAsiento As String, Optional ByVal FechaDiario As String = "", Optional ByVal DesdeDiario As String = "0", Optional ByVal HastaDiario As String = "z", Optional ByVal IncluirDiario As Boolean = True, Optional ByVal IncluirRef As Boolean = False, Optional ByVal IncluirCanal As Boolean = False, Optional ByVal Apte As Integer = 0, Optional ByVal TDebe As Double = 0, Optional ByVal THaber As Double = 0, Optional ByVal SaltoAsiento As Boolean = True, Optional ByVal TituloDiario As String = "Diario", Optional ByVal OrdenarPorAsiento As Boolean = False, Optional ByVal IncluirFechaModificacion As Boolean = False, Optional ByVal IncluirCentroCosto As Boolean = False) As String

        Dim TDebeAsiento As Double
        Dim THaberAsiento As Double
        Dim DiarioE As String
        Dim Cta As String
        Dim Titulo As String = ""
        Dim LineasTotales As Integer
        Dim FechaAsiento As Date
        Dim CumpleCondiciones As Boolean
        Dim FilasCentros As String

        ' Both bounds must parse as dates, because FechaFinal is later compared against each row's
        ' date; otherwise the error text is returned and no table is opened.
        If Not IsDate(HastaFecha1) Or Not IsDate(DesdeFecha) Then
            GetDatosDiario = "ERROR - Fecha erronea"
            Exit Function
        End If


        Dim FechaFinal As Date
        FechaFinal = CDate(HastaFecha1)

        Dim Total1 As String

        Dim DiarioRef As String = ""
        Dim DiarioCAN As String = ""

        Dim Debesw As Boolean
        Dim CuentaPres As String = ""

        Dim MaxLineas1 As Integer

        DatosDir("")

        Dim Nombre As String = ""
        Dim FiltrarDiario As Boolean

        MaxLineas1 = MaxLineas(False)

        Dim FilasFecha1 As String

        Dim FilasDiario As String
        Dim FilasCentros1 As String

        If LocalIp AndAlso Browser = "IE" Then
            If BrowserVersion = "9" Then
            End If
        End If

        ' An empty Salida is read from the object's default indexer, then falls back to "0"; "7",
        ' "3" and "1" change the output further down.
        If Salida = "" Then Salida = Me("Salida", "")
        If Salida = "" Then Salida = "0"

        Dim SalidaDirecta As Boolean
        SalidaDirecta = Salida = "0" Or Salida = "4"

        If FechaDiario = "" Then FechaDiario = Now.ToShortDateString

        ' Only the exact pair "1"/"C" turns the diary filter off; the defaults "0"/"z" leave it
        ' on.
        If DesdeDiario = "1" And HastaDiario = "C" Then
            FiltrarDiario = False
        Else
            FiltrarDiario = True
        End If

        Dim IVA1 As String = GetTotal("IVA1", "").Trim
        Dim IVA4 As String = GetTotal("IVA4", "").Trim
        Dim Efectos1 As String = GetTotal("EFECTOS1", "").Trim
        Dim Efectos2 As String = GetTotal("EFECTOS2", "").Trim

        If IVA4.Length = 0 Then IVA4 = "z"
        If IVA1.Length = 0 Then IVA1 = "z"
        If Efectos1.Length = 0 Then Efectos1 = "z"
        If Efectos2.Length = 0 Then Efectos2 = "z"

        Dim Contenido As New System.Text.StringBuilder

        Dim MyExtraF As New NSFileControl4.NSFile("", "", False)
        Dim MyPlancF As New NSFileControl4.NSFile("", "", False)
        Dim MyAnaliF As New NSFileControl4.NSFile("", "", False)
        OpenTable(MyExtraF, Empresa, "Extra")
        OpenTable(MyPlancF, Empresa, "Planc")
        OpenTable(MyAnaliF, Empresa, "Anali")

        ' The seek key follows the index order: index 3 is keyed by entry then date, index 1 by
        ' date then entry. A five-character date such as "01/03" gets "/" and the stored year
        ' appended before seeking.
        Dim ks(1) As String
        If OrdenarPorAsiento Then
            ks(0) = DesdeAsiento : ks(1) = DesdeFecha
            If Len(ks(1)) = 5 Then ks(1) += "/" & GetTotal("AÑO", "")
            MyExtraF.Index = 3
        Else
            ks(0) = DesdeFecha : ks(1) = DesdeAsiento
            If Len(ks(0)) = 5 Then ks(0) += "/" & GetTotal("AÑO", "")
            MyExtraF.Index = 1
        End If

        MyExtraF.SeekKey(ks, NSFileControl4.NSFile.SeekEnum.adSeekAfterEQ)

        MyExtraF.Filter("From (Fecha = " & DesdeFecha & " and Asiento = " & DesdeAsiento & ") to (Fecha = " & FechaFinal & " and Asiento = " & HastaAsiento & ")")

        If IncluirRef Then DiarioRef = vbTab & "Referencia"
        If IncluirCanal Then DiarioCAN = vbTab & "Canal"
        If IncluirDiario Then Titulo = vbTab & "Diario"
        If IncluirFechaModificacion Then FilasFecha1 = vbTab & "Fecha G" & vbTab & "Fecha M"

        ' When cost centres are requested, the header needs room for the largest number of
        ' analytic rows attached to any single line.
        If IncluirCentroCosto = True Then
            Dim maxE As Integer = 0
            Dim maxL As Integer = 0
            Dim maxAsient As String = ""

            'CALCULAMOS EL MÁXIMO DE ANALÍTICA DE UN APUNTE
            MyAnaliF.Sort("Analitica") : MyAnaliF.MoveFirst()
            ' With Anali sorted on its analytic key, consecutive equal keys (KField(18)) are
            ' counted, and maxL keeps the longest run. For keys A, A, B the runs are 2 and 1, so
            ' maxL = 2.
            Do Until MyAnaliF.EOF
                If maxAsient <> MyAnaliF.KField(18) Then
                    maxAsient = MyAnaliF.KField(18)
                    If maxE > maxL Then maxL = maxE
                    maxE = 1
                Else : maxE += 1
                End If
                MyAnaliF.MoveNext()
            Loop
            If maxE > maxL Then maxL = maxE
            ' The loop runs from 0 to maxL, so it adds maxL + 1 "Centro/Importe" column pairs.
            For X As Integer = 0 To maxL
                FilasCentros1 += vbTab & "Centro" & vbTab & "Importe"
            Next
        Else
            FilasCentros1 = ""
        End If

        Dim filtro3 As String

        ' This header row and Total1, built near the end, must stay in step: each header column
        ' needs exactly one entry in the format list.
        filtro3 = "*Apte" & vbTab & "Cuenta" & vbTab & "Titulo" & vbTab & "Fecha" & vbTab & "Asiento" & vbTab & "Descripción" & DiarioRef & DiarioCAN & Titulo & vbTab & "Debe" & vbTab & "Haber" & FilasFecha1 & FilasCentros1

        ' A page that continues an earlier one opens with the totals carried in. The optional
        ' columns are reduced to bare tabs so the figures land under Debe and Haber.
        If TDebe <> 0 Or THaber <> 0 Then
            If IncluirRef Then DiarioRef = vbTab
            If IncluirCanal Then DiarioCAN = vbTab
            If IncluirDiario Then Titulo = vbTab

            Contenido.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Acumulados anteriores" & DiarioRef & DiarioCAN & Titulo & vbTab & TDebe & vbTab & THaber & vbCr)
        End If

        ' ks(0) is reused here to hold the entry number of the current group, so a change of value
        ' marks an entry boundary.
        ks(0) = MyExtraF.KField(3)
        Do Until MyExtraF.EOF
            If MyExtraF.KField(3) <> ks(0) Then
                If SaltoAsiento Then
                    ' An entry whose debit and credit totals are both zero gets no total row.
                    ' Debesw records that a total was just written, which the final total after
                    ' the loop relies on.
                    If Not (TDebeAsiento = 0 And THaberAsiento = 0) Then
                        Debesw = True
                        If IncluirRef Then DiarioRef = vbTab
                        If IncluirCanal Then DiarioCAN = vbTab
                        If IncluirDiario Then Titulo = vbTab
                        If IncluirFechaModificacion Then FilasFecha1 = vbTab & ";" & vbTab

                        ' For screen output (Salida "1") past the line cap, the total row carries
                        ' a "MAS" link. Its values follow this function's parameter order from
                        ' DesdeFecha to SaltoAsiento, taking the current row's date and entry as
                        ' the new start and the running Apte, TDebe and THaber.
                        If LineasTotales > MaxLineas1 And Salida = "1" Then

                            CuentaPres = MyExtraF.KField(1) & ";" & HastaFecha1 & ";" & MyExtraF.KField(3) & ";" & HastaAsiento & ";" & FechaDiario & ";" & DesdeDiario & ";" & HastaDiario & ";" & IncluirDiario & ";" & IncluirRef & ";" & IncluirCanal & ";" & Apte & ";" & TDebe & ";" & THaber & ";" & SaltoAsiento
                            CuentaPres = HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(CuentaPres).Replace("%", "\u0025"))
                            CuentaPres = "<a href=""javascript:NS.AceptarAjax(701,'" & CuentaPres & "')"">MAS</a>"
                        Else

                            CuentaPres = ""
                        End If

                        Contenido.Append(vbTab & vbTab & CuentaPres & vbTab & vbTab & vbTab & "Total Asiento" & DiarioRef & DiarioCAN & Titulo & vbTab & TDebeAsiento & vbTab & THaberAsiento & vbCr)

                        Contenido.Append(ControlChars.Cr)

                        TDebeAsiento = 0
                        THaberAsiento = 0
                    End If
                End If

                ks(0) = MyExtraF.KField(3)

                ' The cap is only checked at an entry boundary, so an entry is never split across
                ' pages even if it pushes LineasTotales past MaxLineas1.
                If LineasTotales > MaxLineas1 Then
                    Exit Do
                End If
            End If

            ' The scan stops on an empty date, a date after FechaFinal, or, on the final date, an
            ' entry number above HastaAsiento. A date that fails conversion is ignored and the row
            ' is still processed.
            Try
                If MyExtraF.KField(1) = "" Then
                    Exit Do
                Else
                    FechaAsiento = MyExtraF.KField(1)
                    If (FechaAsiento > FechaFinal) Then
                        Exit Do
                    Else
                        If FechaAsiento = FechaFinal Then
                            If MyExtraF.KField(3) > HastaAsiento Then
                                'Pasado asiento final
                                Exit Do
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Despite the name, True means excluded: a row whose diary code (KField(8)) falls
            ' outside DesdeDiario..HastaDiario is skipped.
            CumpleCondiciones = False
            If FiltrarDiario Then
                FilasDiario = MyExtraF.KField(8)

                If FilasDiario < DesdeDiario Or FilasDiario > HastaDiario Then
                    CumpleCondiciones = True
                End If
            End If


            If Not CumpleCondiciones Then

                ' Every included row counts toward the cap and the Apte numbering, even when its
                ' KField(5) is neither "1" nor "2" and so prints nothing.
                LineasTotales += 1

                Apte += 1

                Cta = MyExtraF.KField(2)
                ' A missing account is still listed, with a placeholder name, rather than being
                ' skipped.
                MyPlancF.SeekKey(Cta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq)
                If MyPlancF.BookMark Then
                    Nombre = MyPlancF.KField(2)
                Else
                    Nombre = "Cuenta inexistente"
                End If

                Debesw = False
                If IncluirCanal Then DiarioCAN = vbTab & MyExtraF.KField(14)
                If IncluirRef Then DiarioRef = vbTab & MyExtraF.KField(22)
                If IncluirDiario Then Titulo = vbTab & MyExtraF.KField(8)

                If IncluirCentroCosto Then
                    FilasCentros = ""
                    If Trim(MyExtraF.KField(18)) <> "" Then
                        ' Each analytic row linked to this line adds a centre and amount pair
                        ' after the fixed columns.
                        MyAnaliF.Filter("analitica" & "=" & MyExtraF.KField(18))

                        MyAnaliF.MoveFirst()
                        Do Until MyAnaliF.EOF
                            FilasCentros &= vbTab & MyAnaliF.KField(19) & vbTab & MyAnaliF.KField(6)
                            MyAnaliF.MoveNext()
                        Loop
                    Else
                        ' A line without analytic data gets the header string with the words
                        ' removed, leaving only its tabs. For example, vbTab & "Centro" & vbTab &
                        ' "Importe" becomes two tabs, which keeps later columns aligned.
                        FilasCentros = Replace(FilasCentros1.ToUpper, "CENTRO", "") : FilasCentros = Replace(FilasCentros.ToUpper, "IMPORTE", "")
                    End If
                End If

                If IncluirFechaModificacion Then
                    If MyExtraF.KField(25).Trim <> "" And Val(MyExtraF.KField(25)) <> 0 Then
                        ' Column 25 holds an OLE Automation date number; zero or blank leaves the
                        ' modification date cell empty.
                        Dim f As Date : f = Date.FromOADate(MyExtraF.KField(25))
                        FilasFecha1 = vbTab & MyExtraF.KField(20) & vbTab & f.ToShortDateString
                    Else
                        FilasFecha1 = vbTab & MyExtraF.KField(20) & vbTab
                    End If
                End If

                DiarioE = MyExtraF.KField(4)

                ' KField(5) picks the side: "1" puts the amount under Debe, "2" under Haber, each
                ' adding to both the entry total and the running journal total.
                Select Case MyExtraF.KField(5)
                    Case "1"

                        Contenido.Append(Apte & vbTab & MyExtraF.KField(2) & vbTab & Nombre & vbTab & MyExtraF.KField(1) & vbTab & MyExtraF.KField(3) & vbTab & DiarioE & DiarioRef & DiarioCAN & Titulo & vbTab & MyExtraF.KField(6) & vbTab & FilasFecha1 & FilasCentros & vbCr)

                        TDebeAsiento = TDebeAsiento + MyExtraF.KField(6)
                        TDebe = TDebe + MyExtraF.KField(6)
                    Case "2"

                        Contenido.Append(Apte & vbTab & MyExtraF.KField(2) & vbTab & Nombre & vbTab & MyExtraF.KField(1) & vbTab & MyExtraF.KField(3) & vbTab & DiarioE & DiarioRef & DiarioCAN & Titulo & vbTab & vbTab & MyExtraF.KField(6) & FilasFecha1 & FilasCentros & vbCr)

                        THaberAsiento = THaberAsiento + MyExtraF.KField(6)
                        THaber = THaber + MyExtraF.KField(6)
                End Select

            End If
            MyExtraF.MoveNext()
        Loop

        MyExtraF.CloseDB()
        MyPlancF.CloseDB()
        MyAnaliF.CloseDB()

        If IncluirRef Then DiarioRef = vbTab
        If IncluirCanal Then DiarioCAN = vbTab
        If IncluirDiario Then Titulo = vbTab

        ' If the loop ended without a pending total having been written (Debesw false), the last
        ' open entry still gets its total row.
        If SaltoAsiento And Not Debesw Then
            Contenido.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Asiento" & DiarioRef & DiarioCAN & Titulo & vbTab & TDebeAsiento & vbTab & THaberAsiento & vbCr)
        End If

        ' The journal total is only shown when the request spanned more than one entry number.
        If DesdeAsiento <> HastaAsiento Then
            Contenido.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Diario" & DiarioRef & DiarioCAN & Titulo & vbTab & TDebe & vbTab & THaber & vbCr)
        End If

        ' These lines rebuild the optional columns as format codes: ",0" for each text column and
        ' ",5,5" for the two date columns. Each "Centro/Importe" pair becomes ",0,3".
        If IncluirRef Then DiarioRef = ",0"
        If IncluirCanal Then DiarioCAN = ",0"
        If IncluirDiario Then Titulo = ",0"
        If IncluirFechaModificacion Then FilasFecha1 = ",5,5"

        If IncluirCentroCosto Then
            FilasCentros1 = Replace(FilasCentros1, vbTab, ",")

            FilasCentros1 = Replace(FilasCentros1.ToUpper, "CENTRO", "0")
            FilasCentros1 = Replace(FilasCentros1.ToUpper, "IMPORTE", "3")
        Else
            FilasCentros1 = ""
        End If

        Total1 = "0,20,0,0,63,0" & DiarioRef & DiarioCAN & Titulo & ",3,3" & FilasFecha1 & FilasCentros1

        ' "7" returns the format list, the header and the rows joined by "|". "3" passes the
        ' header comma-separated, and every other value passes it tab-separated.
        If LineasTotales = 0 Then
            GetDatosDiario = "MSG No hay datos"
            Exit Function
        Else
            Select Case Salida

                Case "7"
                    GetDatosDiario = Total1 & "|" & filtro3 & "|" & Contenido.ToString
                Case "3"

                    GetDatosDiario = Present(TituloDiario, Empresa, FechaDiario, filtro3.Replace(vbTab, ","), Contenido.ToString, Total1, Salida, TipoUser)
                    Exit Function
                Case Else
                    GetDatosDiario = Present(TituloDiario, Empresa, FechaDiario, filtro3, Contenido.ToString, Total1, Salida, TipoUser)

            End Select

        End If

        Exit Function

    End Function


    ''' <summary>
    ''' Lists, for each level-0 account in the menu's range, the movements between two dates. Each
    ''' list starts with the balance before the period and carries a running balance. Values 4 and 5
    ''' of the menu choose whether accounts with zero balance or no movements appear. Value 8 names
    ''' an optional account list.
    ''' </summary>
    Function Extracto(ByVal m As Menu) As String

        Dim FechaDesde As String
        Dim FechaHasta As String
        Dim Saldoshh2 As Boolean
        Dim Pendientes As Boolean
        Dim SaldoCta2(1) As Double
        Dim TotalT1(1) As Double
        Dim TotalGeneral(1) As Double
        Dim TotalT As Double
        Dim Contenido As New System.Text.StringBuilder
        Dim Linea As Integer

        FechaDesde = m.GetValue(2)
        FechaHasta = m.GetValue(3)


        If m.GetValue(4) = "1" Then Saldoshh2 = True
        If m.GetValue(5) = "1" Then Pendientes = True

        Dim contador1 As Long
        Dim contador2 As Long

        Dim VNumLineas As Integer
        Dim Saldo As Double

        Dim ExtraF As New NSFileControl4.NSFile("", "", False)
        OpenTable(ExtraF, m.Empresa, "Planc")
        Dim ExtraF2 As New NSFileControl4.NSFile("", "", False)
        OpenTable(ExtraF2, m.Empresa, "Extra")

        Dim Imprimir As Boolean

        Dim LisTrans As Boolean = False
        Dim sLista As String = m.GetValue(8)
        ' Once an account list is given, an account is included when its code appears anywhere in
        ' the text returned by GetDataListaExtra, matched as a substring.
        If sLista.Length > 0 Then
            LisTrans = True
            sLista = Main1.GetDataListaExtra(sLista, ConfigDir)
        End If

        Dim Imptr As Boolean = True
        ExtraF.Filter("Cuenta =" & ">" & m.GetValue(0) & " AND CUENTA <= " & m.GetValue(1) & " AND NIVEL = " & 0)

        contador2 = ExtraF.RecordCount
        ExtraF.MoveFirst()
        Do Until ExtraF.EOF
            If LisTrans Then
                If sLista.Contains(ExtraF.KField(1)) Then
                    Imptr = True
                Else
                    Imptr = False
                End If
            Else
                Imptr = True
            End If

            If Imptr Then
                contador1 += 1
                Linea = 0

                ' The first filter sums everything before FechaDesde as the opening balance. The
                ' second leaves ExtraF2 positioned on the period's rows, which the detail loop
                ' below walks.
                ExtraF2.Filter("Cuenta = " & Trim(ExtraF.Fields(1)) & " AND FECHA < " & FechaDesde)
                SaldoCta2(0) = ExtraF2.sum("Importe")

                Linea += ExtraF2.RecordCount

                ExtraF2.Filter("Cuenta = " & Trim(ExtraF.Fields(1)) & " AND FECHA >= " & FechaDesde & " AND FECHA <=" & FechaHasta)

                Linea += ExtraF2.RecordCount
                SaldoCta2(1) = Main1.RoundD(ExtraF2.sum("Importe"), 2)

                TotalT = Main1.RoundD(SaldoCta2(0) + SaldoCta2(1), 2)
                Imprimir = False

                ' An account with no rows at all prints only when Pendientes is set. One with rows
                ' prints when its balance is non-zero, or whenever Saldoshh2 is off.
                If Linea = 0 Then
                    If Pendientes Then Imprimir = True
                Else
                    If TotalT <> 0 Then
                        Imprimir = True
                    Else
                        If Not Saldoshh2 Then Imprimir = True
                    End If
                End If

                If Imprimir Then


                    Contenido.Append("_" & ExtraF.KField(1) & " " & ExtraF.KField(2) & vbCr)
                    Contenido.Append("*Fecha" & vbTab & "Asiento" & vbTab & "Descripción" & vbTab & "Ref." & vbTab & "P" & vbTab & "Debe" & vbTab & "Haber" & vbTab & "Saldo" & vbCr)

                    TotalT1(0) = 0
                    TotalT1(1) = 0

                    ' A positive opening balance seeds the debit accumulator and shows under Debe;
                    ' a negative one seeds the credit accumulator and shows under Haber. The
                    ' running balance is always the sum of both.
                    If SaldoCta2(0) > 0 Then
                        TotalT1(0) = SaldoCta2(0)
                        Contenido.Append(vbTab & vbTab & "Saldo anterior" & vbTab & vbTab & vbTab & SaldoCta2(0) & vbTab & vbTab & SaldoCta2(0) & vbCr)
                    ElseIf SaldoCta2(0) < 0 Then
                        TotalT1(1) = SaldoCta2(0)
                        Contenido.Append(vbTab & vbTab & "Saldo anterior" & vbTab & vbTab & vbTab & vbTab & SaldoCta2(0) & vbTab & SaldoCta2(0) & vbCr)
                    End If

                    ExtraF2.MoveFirst()
                    Do Until ExtraF2.EOF
                        If ExtraF2.KField(5) = "1" Then

                            TotalT1(0) = TotalT1(0) + ExtraF2.KField(6)

                            Contenido.Append(ExtraF2.KField(1) & vbTab & ExtraF2.KField(3) & vbTab & ExtraF2.KField(4) & vbTab & ExtraF2.KField(22) & vbTab & ExtraF2.KField(7) & vbTab & ExtraF2.KField(6) & vbTab & vbTab & Main1.RoundD(TotalT1(0) + TotalT1(1), 2) & vbCr)

                        ElseIf ExtraF2.KField(5) = "2" Then

                            TotalT1(1) = TotalT1(1) + ExtraF2.KField(6)

                            Contenido.Append(ExtraF2.KField(1) & vbTab & ExtraF2.KField(3) & vbTab & ExtraF2.KField(4) & vbTab & ExtraF2.KField(22) & vbTab & ExtraF2.KField(7) & vbTab & vbTab & ExtraF2.KField(6) & vbTab & Main1.RoundD(TotalT1(0) + TotalT1(1), 2) & vbCr)
                        End If
                        VNumLineas += 1
                        ' The per-account loop allows ten lines beyond the cap, and the outer loop
                        ' stops once the shared count passes the cap itself.
                        If VNumLineas > MaxLineas(False) + 10 Then Exit Do

                        ExtraF2.MoveNext()
                    Loop

                    If TotalT1(1) <> 0 Or TotalT1(0) <> 0 Then Contenido.Append(vbTab & vbTab & "Total extracto" & vbTab & vbTab & vbTab & Main1.RoundD(TotalT1(0), 2) & vbTab & Main1.RoundD(TotalT1(1), 2) & vbTab & Main1.RoundD(TotalT1(0) + TotalT1(1), 2) & vbCr)

                    Contenido.Append(ControlChars.Cr)

                    TotalGeneral(0) += TotalT1(0)
                    TotalGeneral(1) += TotalT1(1)
                End If
                If VNumLineas > MaxLineas(False) Then Exit Do
            End If
            ExtraF.MoveNext()
        Loop

        ExtraF.CloseDB()
        ExtraF2.CloseDB()

        Saldo = TotalGeneral(0) + TotalGeneral(1)
        If Saldo > 0 Then
            Contenido.Append("*" & vbTab & vbTab & "Totales" & vbTab & vbTab & vbTab & TotalGeneral(0) & vbTab & TotalGeneral(1) & vbTab & Saldo & vbCr)
        Else
            Contenido.Append("*" & vbTab & vbTab & "Totales" & vbTab & vbTab & vbTab & TotalGeneral(0) & vbTab & TotalGeneral(1) & vbTab & Saldo & vbCr)
        End If


        ' VNumLineas counts only movement rows, so a run that printed only opening balances still
        ' reports no data.
        If VNumLineas = 0 Then
            Extracto = "MSG No hay datos"
            Exit Function
        End If

        ' The format list holds eight codes, one per header column from Fecha to Saldo. Value 9 of
        ' the menu becomes the output mode.
        Extracto = Present(m.Caption, m.Empresa, "Periodo: " & FechaDesde & " a " & FechaHasta & " al " & Now.ToShortDateString, "", Contenido.ToString, "0,76,0,0,0,3,3,3", m.GetValue(9), "00")

    End Function

    ''' <summary>
    ''' Lists, for each level-0 account in the menu's range, the Efect rows whose due date falls
    ''' between two dates. An account prints only when the rounded sum of those amounts is non-zero.
    ''' </summary>
    Function Cartera(ByVal m As Menu) As String

        Dim FechaDesde As String
        Dim FechaHasta As String
        Dim TotalT1(1) As Double
        Dim Contenido As New System.Text.StringBuilder

        FechaDesde = m.GetValue(2)
        FechaHasta = m.GetValue(3)

        Dim contador1 As Long
        Dim contador2 As Long
        Dim NumEfectos As Long

        Dim VNumLineas As Integer
        Dim SaldoCartera(1) As Double
        Dim Saldo As Double
        Dim Imprimir As Boolean

        Dim PlancF As New NSFileControl4.NSFile("", "", False)
        OpenTable(PlancF, m.Empresa, "Planc")
        Dim EfectoF As New NSFileControl4.NSFile("", "", False)
        OpenTable(EfectoF, m.Empresa, "Efect")

        PlancF.Filter("Cuenta =" & ">" & m.GetValue(0) & " AND CUENTA <= " & m.GetValue(1) & " AND NIVEL = " & 0)

        contador2 = PlancF.RecordCount
        PlancF.MoveFirst()

        Do Until PlancF.EOF

            contador1 += 1

            NumEfectos = 0
            EfectoF.Filter("Cuenta = " & Trim(PlancF.Fields(1)) & " AND FECHA VENCIMIENTO >= " & FechaDesde & " AND FECHA VENCIMIENTO <=" & FechaHasta)

            NumEfectos = NumEfectos + EfectoF.RecordCount
            ' SaldoCartera(0) is never assigned, so Saldo equals the period's rounded sum for this
            ' account.
            SaldoCartera(1) = Main1.RoundD(EfectoF.sum("Importe"), 2)

            Saldo = Main1.RoundD(SaldoCartera(0) + SaldoCartera(1), 2)
            Imprimir = False

            If Saldo <> 0 Then
                Imprimir = True
            End If

            If Imprimir Then
                Contenido.Append("-*" & PlancF.KField(1) & vbTab & vbTab & PlancF.KField(2) & vbCr)
                Contenido.Append("*Fecha" & vbTab & "Asiento" & vbTab & "Vencimeinto" & vbTab & "Notas" & vbTab & "Cartera" & vbTab & "Importe" & vbTab & "Marca" & vbCr)

                EfectoF.MoveFirst()
                Do Until EfectoF.EOF
                    Contenido.Append(EfectoF.KField(8) & vbTab & EfectoF.KField(9) & vbTab & EfectoF.KField(1) & vbTab & EfectoF.KField(4) & vbTab & EfectoF.KField(5) & vbTab & EfectoF.KField(6) & vbTab & EfectoF.KField(7) & vbCr)

                    VNumLineas += 1
                    ' As in Extracto, one account may run ten lines past the cap before the outer
                    ' loop stops.
                    If VNumLineas > MaxLineas(False) + 10 Then Exit Do

                    EfectoF.MoveNext()
                Loop

                ' The subtotal row appears only when the account has more than one item.
                If NumEfectos > 1 Then Contenido.Append(vbTab & vbTab & vbTab & "Total Cartera" & vbTab & vbTab & Main1.RoundD(SaldoCartera(1), 2) & vbCr)

                For fila As Integer = 0 To 2
                    Contenido.Append(ControlChars.Cr)
                Next 'FIN CARTERA

                ' Only accounts that were printed add to the grand total.
                TotalT1(0) += Saldo

            End If

            If VNumLineas > MaxLineas(False) Then Exit Do

            PlancF.MoveNext()
        Loop

        PlancF.CloseDB()
        EfectoF.CloseDB()

        Saldo = TotalT1(0) + TotalT1(1)

        Contenido.Append("*" & vbTab & vbTab & vbTab & "Totales" & vbTab & vbTab & TotalT1(0) & vbCr)

        If VNumLineas > 0 Then
            ' The format list holds seven codes, matching the seven header columns; if no item
            ' rows were written, a message is returned instead.
            Cartera = Present(m.Caption, m.Empresa, "Periodo: " & FechaDesde & " a " & FechaHasta & " al " & Now.ToShortDateString, "FALSE", Contenido.ToString, "0,76,0,0,0,3,0", "", "00")
        Else
            Cartera = "MSG No se encontraron Datos"
        End If

    End Function

End Class
