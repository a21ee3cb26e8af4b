' Builds tab-separated report text from the "Planc" table of a company and, when "EMPRESA
' ANTERIOR" names one, of that earlier company. BALANCEAPRM fills a row layout loaded from a
' resource mask, and Calculo_PMP turns averaged balances of base accounts and totals of divisor
' accounts into a day figure for each year. Both open tables with OpenTable, read them with
' Filter, MoveFirst and MoveNext, and close them in a Finally block, so the handles are released
' on error too. Period amounts are read as pairs of fields per period. CheckSerial and
' IsSerialGood compare codes and return "OK" or an empty string.
#Region "Imports"

Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports AlriRia.MainMenu
Imports AlriRia.MainMenu.SharedSubs
Imports NSXMLFile
Imports System.Math
Imports NSFileControl4

#End Region

Partial Module LgVarios

    ''' <summary>
    ''' Parametros is a hyphen-separated list. Item 0 picks the mask (PYMES, ABREVIADO or NORMAL, in
    ''' any case), items 1 to 9 are flags gathered into MasRef, and item 10 set to "1" turns on
    ''' detail rows. With fewer than eleven items, AN(10) throws before the Try, so the exception
    ''' reaches the caller.
    ''' </summary>
    Function BALANCEAPRM(ByVal Parametros As String, ByVal EMPRESA As String, ByVal RutaBalances As String, ByVal Datosdir As String) As String

        Dim mascara As String = ""
        Dim Shl, C As Integer
        Dim FilaS, Fila, Signo, Pasada As Integer
        Dim Tx, Vr, TxShl, TxAct As Double
        Dim AN() As String
        Dim AN1 As String
        Dim Arraynic(,) As String
        Dim COM() As String
        Dim Dbl As NSFile = New NSFile("", "", False)
        Dim Peldaria As Integer
        Dim peldaria2(,) As String
        Dim Balance As New StringBuilder
        Dim BalanceAnt As New StringBuilder
        Dim BalnADO As Boolean = False
        Dim MasRef As String
        Dim TotalCta As Double
        Dim TotalCtaAnt As Double
        Dim EmpAnt As String = ""
        Dim Pl As New NSFile("", "", False)
        Dim CADfIL() As String


        AN = Split(Parametros, "-")


        ' The parameter flags must be read here, before AN is reused below to hold account lists
        ' and breakdown pieces.
        If AN(10) = "1" Then
            BalnADO = True
        End If

        ' MasRef collects the positions of flags set to "1"; for example, items 3 and 7 set give
        ' "3,7,".
        For c = 1 To 9
            If AN(c) = "1" Then
                MasRef &= c & ","
            End If
        Next
        ' A blank previous company leaves Dbl unopened, and every previous-year read below is
        ' guarded by the same Trim test.
        EmpAnt = GetTotal("EMPRESA ANTERIOR", DATOSDIR, EMPRESA)

        Try
            Select Case UCase(AN(0))
                Case "PYMES"
                    mascara = LoadResource("PYMES07.TXT", False)
                Case "ABREVIADO"
                    mascara = LoadResource("ABREVIAD07.TXT", False)
                    '11-10-17-0-25-0-0-0-1-0
                Case "NORMAL"
                    mascara = LoadResource("NORMAL07.TXT", False)
                Case Else
            End Select


            ' Rows are split on "\" into the columns noted here. ReDim Preserve then adds column 5
            ' for the previous-year total and column 6 for the text listing each account's
            ' balance.
            Arraynic = Tab2Array(mascara, "\") '0-Nivel
            '1-Nombre
            '2-Cuenta
            '3-Acumulada
            '4-Saldo
            ReDim Preserve Arraynic(UBound(Arraynic), 6)
            ' peldaria2 has 10000 rows of 8 columns. Column 7 holds the account code of detail
            ' rows, and the loops below are bounded by its size rather than by the mask's.
            peldaria2 = New String(9999, 7) {} '0-Nivel
            '1-Nombre
            '2-Cuenta
            '3-Acumulada
            '4-vr.saldo 1
            '5-Vr.saldo 2

            OpenTable(Pl, EMPRESA, "Planc", DATOSDIR)

            If Trim(EmpAnt) <> "" Then
                OpenTable(Dbl, EmpAnt, "Planc", DATOSDIR)
            End If
            ' Fila is the write position in peldaria2, advanced once per mask row at the end of
            ' the loop.
            Fila = 0
            '---------------------
            For C = 0 To UBound(peldaria2)
                ' The mask must contain a "40100" row. Without it, C runs past the last mask row,
                ' the index error is caught and the function returns "".
                If Arraynic(C, 0) = "40100" Then
                    Exit For
                End If
                TotalCta = 0
                TotalCtaAnt = 0
                ' Rows whose column 3 starts with "S" are subtotals and take the Else branch.
                ' Every other row carries a comma list of accounts whose balances are read from
                ' Planc.
                If Mid(Arraynic(C, 3), 1, 1) <> "S" Then
                    AN = Split(Arraynic(C, 3), ",")
                    For Shl = 0 To UBound(AN)
                        'Esto calcula el saldo de las cuentas que suman en una ACUMULADA
                        Pl.Filter("cuenta =" & Trim(AN(Shl)), 0, 2000000000, "", "")
                        Pl.MoveFirst()
                        Do While Pl.EOF = False
                            For Peldaria = 0 To 12
                                ' Each record's balance sums fields 12 and 13 over the 13 periods
                                ' 0..12. For example, 100 and -40 in one period and nothing
                                ' elsewhere gives 60.
                                TxAct += CDbl(Pl.KField(12, Peldaria)) + CDbl(Pl.KField(13, Peldaria))
                            Next
                            ' Only non-zero accounts enter the breakdown, as "code = value % ".
                            ' The '%' and '=' separators are what the detail step splits on later.
                            If TxAct <> 0 Then
                                Balance.Append(Pl.KField(1, 0))
                                Balance.Append(" = ")
                                Balance.Append(CStr(RoundD(TxAct, 2)))
                                Balance.Append(" % ")
                            End If
                            TotalCta += TxAct
                            TxAct = 0
                            Pl.MoveNext(True)
                        Loop


                        TxShl = 0
                        ' The previous company is read the same way, into BalanceAnt and
                        ' TotalCtaAnt.
                        If Trim(EmpAnt) <> "" Then
                            'Esto calcula el saldo de las cuentas que suman en una ACUMULADA
                            Dbl.Filter("cuenta =" & Trim(AN(Shl)), 0, 2000000000, "", "")
                            Dbl.MoveFirst()

                            While Dbl.Eof = False
                                For Peldaria = 0 To 12
                                    TxShl += CDbl(Dbl.KField(12, Peldaria)) + CDbl(Dbl.KField(13, Peldaria))
                                Next
                                If TxShl <> 0 Then
                                    BalanceAnt.Append(Dbl.KField(1, 0))
                                    BalanceAnt.Append(" = ")
                                    BalanceAnt.Append(CStr(RoundD(TxShl, 2)))
                                    BalanceAnt.Append(" % ")
                                End If
                                TotalCtaAnt += TxShl
                                TxShl = 0
                                Dbl.MoveNext(True)
                            End While
                        End If
                    Next '+++++++++++++Esto termina el ciclo que prepara las cuentas con las cuales se ACUMULARA el
                    ' Totals are stored as text through implicit conversion. The copy into
                    ' peldaria2(Fila) takes columns 0..6, leaving column 7 empty for mask rows.
                    Arraynic(C, 4) = TotalCta
                    Arraynic(C, 5) = TotalCtaAnt
                    Arraynic(C, 6) = Balance.ToString

                    For Peldaria = 0 To 6
                        peldaria2(Fila, Peldaria) = Arraynic(C, Peldaria)
                    Next


                    ' In detail mode each breakdown entry becomes an extra row with level "99999",
                    ' its account code in column 7 and its value in column 4. The previous-year
                    ' value comes from the entry at the same position in BalanceAnt and stays "0"
                    ' when there is none.
                    If BalnADO = True Then
                        If Trim(Balance.ToString) <> "" Then
                            AN = Split(Balance.ToString, "%")
                            CADfIL = Split(BalanceAnt.ToString, "%")
                            For Peldaria = 0 To UBound(AN)
                                'para buscar cada cuenta utilizada para acumular esta.
                                If Trim(AN(Peldaria)) <> "" Then
                                    COM = Split(AN(Peldaria), "=")
                                    Fila += 1
                                    peldaria2(Fila, 0) = "99999"
                                    peldaria2(Fila, 7) = COM(0)
                                    peldaria2(Fila, 4) = COM(1)
                                    peldaria2(Fila, 5) = "0"
                                    If Trim(EmpAnt) <> "" AndAlso Peldaria <= UBound(CADfIL) Then
                                        COM = Split(CADfIL(Peldaria), "=")
                                        ' A piece without '=' (such as the blank piece after the
                                        ' last '%') leaves the "0" in place.
                                        If UBound(COM) > 0 Then
                                            peldaria2(Fila, 5) = COM(1)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' InStr is a text search, so this row counts toward the last subtotal row
                    ' FilaS whenever its level code appears anywhere in that row's list. For
                    ' example, level "10200" matches "S10100,10200".
                    If InStr(Arraynic(FilaS, 3), Arraynic(C, 0)) Then
                        Tx += TotalCta
                        Vr += TotalCtaAnt
                    End If
                Else
                    ' On a subtotal row, the running sums are written to the previous subtotal row
                    ' in Arraynic, then this row becomes FilaS and the sums restart. Subtotal
                    ' values in the output come from the summary passes below.
                    Arraynic(FilaS, 4) = Tx
                    Arraynic(FilaS, 5) = Vr
                    For Peldaria = 0 To 6
                        peldaria2(Fila, Peldaria) = Arraynic(C, Peldaria)
                    Next
                    FilaS = C
                    Tx = 0
                    Vr = 0
                End If
                ' Detail rows advance Fila on their own. peldaria2 therefore holds mask rows
                ' interleaved with "99999" detail rows, and its indexes no longer line up with
                ' Arraynic.
                Fila += 1
                ' Totals and buffers are cleared for each mask row, so each breakdown lists only
                ' that row's accounts.
                TotalCta = 0
                TotalCtaAnt = 0
                Balance.Clear()
                BalanceAnt.Clear()

            Next
            '/-------------------------------
            'ESCRIBO EL RESUMEN
            '/-------------------------------
            Balance.Clear()
            Tx = 0
            Vr = 0
            ' Signo stays 1 through the summary passes and only turns -1 in the output loop, after
            ' the "10000" row.
            Signo = 1
            ' Three passes let a subtotal that reads another subtotal, computed later in the same
            ' pass, pick up that value on the next pass.
            For Pasada = 0 To 2
                For C = 0 To UBound(peldaria2)
                    If peldaria2(C, 0) = "40100" Then
                        Exit For
                    End If
                    Tx = 0
                    Vr = 0
                    If Mid(peldaria2(C, 3), 1, 1) = "S" Then
                        ' AN1 is the subtotal's code list without the leading "S".
                        AN1 = Mid(peldaria2(C, 3), 2)
                        ' Rows "10000" and "20000" scan backwards from the row after them down to
                        ' row 1. Other subtotals scan forward over at most 20 rows, capped at the
                        ' array end.
                        If peldaria2(C, 0) = "10000" Or peldaria2(C, 0) = "20000" Then
                            Shl = 1 'SW
                            If Shl > UBound(peldaria2) Then
                                Shl = UBound(peldaria2)
                            End If
                            For tempa = C + 1 To Shl Step -1
                                If InStr(AN1, peldaria2(tempa, 0)) Then
                                    ' Columns 4 and 5 hold text, and += converts them to Double. A
                                    ' row is added when its level code is found in AN1.
                                    Tx += peldaria2(tempa, 4)
                                    Vr += peldaria2(tempa, 5)
                                End If
                            Next
                        Else
                            Shl = C + 20 'SW
                            If Shl > UBound(peldaria2) Then
                                Shl = UBound(peldaria2)
                            End If
                            For tempa = C + 1 To Shl
                                ' Rows never written are left Nothing and are skipped.
                                If IsNothing(peldaria2(tempa, 0)) Then
                                Else
                                    If InStr(AN1, peldaria2(tempa, 0)) Then
                                        Tx += peldaria2(tempa, 4)
                                        Vr += peldaria2(tempa, 5)
                                    End If
                                End If
                            Next
                        End If
                        ' Sums are rounded to 2 decimals before being stored back as text.
                        peldaria2(C, 4) = RoundD(Tx, 2) * Signo
                        peldaria2(C, 5) = RoundD(Vr, 2) * Signo
                        Tx = 0
                        Vr = 0
                    End If
                    ' Rows after "30000" are never summed or written.
                    If peldaria2(C, 0) = "30000" Then
                        Exit For
                    End If
                Next
            Next
            ' A final pass recomputes rows "10000", "20000" and "30000" from every row from the
            ' one after them down to row 0 whose level code appears in their column 3 after its
            ' first character.
            For C = 0 To UBound(peldaria2)
                Tx = 0
                Vr = 0
                AN1 = Mid(peldaria2(C, 3), 2)
                If peldaria2(C, 0) = "10000" Or peldaria2(C, 0) = "20000" Or peldaria2(C, 0) = "30000" Then
                    Shl = 0 'SW
                    If Shl > UBound(peldaria2) Then
                        Shl = UBound(peldaria2)
                    End If
                    For tempa = C + 1 To Shl Step -1
                        If InStr(AN1, peldaria2(tempa, 0)) Then
                            Tx += peldaria2(tempa, 4)
                            Vr += peldaria2(tempa, 5)
                        End If
                    Next

                    peldaria2(C, 4) = RoundD(Tx, 2) * Signo
                    peldaria2(C, 5) = RoundD(Vr, 2) * Signo
                    Tx = 0
                    Vr = 0
                End If
                If peldaria2(C, 0) = "30000" Then
                    Exit For
                End If
            Next
            '/-------------------------------
            'MATAMOS EL RESTO
            '/-------------------------------
            For C = 0 To UBound(peldaria2)
                If peldaria2(C, 0) = "40100" Then
                    Exit For
                End If
                ' Each row is written as six tab-separated fields ended by CR LF: column 3, column
                ' 2 without '|', the account code (detail mode) or the level, the current value,
                ' the previous value, and the breakdown without '|'.
                Balance.Append(peldaria2(C, 3))
                Balance.Append(vbTab)
                Balance.Append(Replace(peldaria2(C, 2), "|", ""))
                Balance.Append(vbTab)
                If BalnADO Then
                    Balance.Append(peldaria2(C, 7))
                Else
                    Balance.Append(peldaria2(C, 0))
                End If
                Balance.Append(vbTab)
                Balance.Append(CStr(CDbl(peldaria2(C, 4)) * Signo))
                Balance.Append(vbTab)
                Balance.Append(CStr(CDbl(peldaria2(C, 5)) * Signo))
                Balance.Append(vbTab)
                If IsNothing(peldaria2(C, 6)) Then
                    Balance.Append("")
                Else
                    Balance.Append(Replace(peldaria2(C, 6), "|", ""))
                End If
                Balance.Append(vbCrLf)

                ' After the "10000" row, two extra CR characters separate the blocks, and every
                ' later row is written with its sign flipped; for example, a stored 250 prints as
                ' -250.
                If peldaria2(C, 0) = "10000" Then
                    Balance.Append(vbCr)
                    Balance.Append(vbCr)
                    Signo = -1
                End If
                If peldaria2(C, 0) = "30000" Then Exit For
            Next
            BALANCEAPRM = Balance.ToString
        Catch ex As Exception
            ' Any failure inside the Try returns an empty string, and the Finally still closes
            ' both tables.
            Return ""
        Finally
            Pl.CloseDB()
            Dbl.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Derives a six-digit code from the first six digits of CheckSum, one step per digit. Each
    ''' step updates a running Suma and prepends the last digit of Int(Suma), so step 1's digit ends
    ''' up last. Returns "OK" only on an exact match with NewValue. A non-digit character makes the
    ''' Long conversion throw, and this function does not catch it.
    ''' </summary>
    Function CheckSerial(ByVal CheckSum As String, ByVal NewValue As String) As String
        Dim Suma As Double
        Dim Peldaria As String
        Dim Tmp As String
        Dim V1 As Long
        Dim V2 As Long
        Peldaria = ""
        Tmp = CheckSum
        For C = 1 To 6
            V1 = Mid(Tmp, C, 1)
            Select Case C
                Case Is = 1
                    ' Step 1 uses digits 1 and 6. With digit 1 = 3 and digit 6 = 2, Suma = 3*2+6 =
                    ' 12 and the digit kept is "2".
                    V2 = CLng(Mid(Tmp, 6, 1))
                    Suma = (CLng(V1) * V2) + 6
                Case Is = 2
                    Suma = CDbl((Suma ^ 4)) + V1 + 2
                Case Is = 3
                    Suma = Suma / (CLng(V1) + 4)
                Case Is = 4
                    'hacemos el if
                    If CLng(V1) <> 0 Then
                        Suma = Suma / CLng(V1) ^ 3
                    Else
                        Suma = 5 + Val(Mid(Tmp, 4, 1))
                    End If
                Case Is = 5
                    ' A zero fifth digit is replaced by 9 so the division stays defined, and
                    ' results below 1 get 6 added.
                    If CLng(V1) = 0 Then
                        V1 = 9
                    End If
                    Suma = Suma / CLng(V1)
                    If Suma < 1 Then
                        Suma = Suma + 6
                    End If
                Case Is = 6
                    Suma = Suma ^ (CLng(V1) + 3)
            End Select
            ' Str adds a leading space for non-negative numbers, and Right(...,1) takes the last
            ' character.
            Peldaria = Right(Str(Int(Suma)), 1) & Peldaria
        Next
        If NewValue = Peldaria Then
            CheckSerial = "OK"
        Else
            CheckSerial = ""
        End If
    End Function

    ''' <summary>
    ''' Accepts "DEMO" in any case. Otherwise the text needs at least 8 characters; it is uppercased
    ''' and hyphens are dropped, and the last two characters must equal two letters computed from
    ''' the rest.
    ''' </summary>
    Function IsSerialGood(ByVal TXTX As String) As String
        Dim MinusMay As String = ""
        Dim ii As Integer
        Dim Serial As String = ""
        Dim Parte1, Parte2 As String

        If UCase(TXTX) = "DEMO" Then
            Return "OK"
        End If

        If Len(TXTX) < 8 Then
            Return ""
        End If
        Serial = UCase(TXTX)
        For ii = 1 To Len(Serial)
            If Mid(Serial, ii, 1) <> "-" Then
                MinusMay += Mid(Serial, ii, 1)
            End If
        Next
        Parte1 = Right(MinusMay, 2)
        Parte2 = Left(MinusMay, Len(MinusMay) - 2)
        Dim Sum, L1, L2 As Integer
        Sum = 0
        ' Each adjacent pair of characters adds the earlier one's code plus twice the later one's
        ' code plus 3 to the running Sum.
        For ii = 2 To Len(Parte2)
            Sum = Asc(Mid(Parte2, ii - 1, 1)) + (2 * (Asc(Mid(Parte2, ii, 1)) + 3) + Sum)
        Next ii
        ' Sum Mod 38 + 1 lies in 1..38. Values 1..26 map to codes 65..90 and 27..38 map to 66..77,
        ' so L1 is always an uppercase letter code.
        L1 = Sum Mod 38 + 1
        If L1 > 26 Then
            L1 = L1 + 64 - 25
        Else
            L1 = L1 + 64
        End If
        ' L2 uses only the last two characters of Parte2. For example, an ending of "AB" gives
        ' 66*10 + 65 + 2 = 727, and 727 Mod 34 + 1 = 14, which is code 78, the letter N.
        Sum = Int(Asc(Right(Parte2, 1))) * 10 + (Asc(Mid(Parte2, Len(Parte2) - 1, 1)) + 2)
        L2 = Sum Mod 34 + 1
        If L2 > 26 Then L2 = L2 + 64 - 25 Else L2 = L2 + 64
        If L1 < 65 Or L1 > 90 Then L1 = 65
        If L2 < 65 Or L2 > 90 Then L2 = 90
        ' Both letters must match in order; any mismatch returns an empty string.
        If L1 = Asc(Left(Parte1, 1)) And L2 = Asc(Right(Parte1, 1)) Then
            Return "OK"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Nsu.GetValue(0) is a comma list of base accounts, GetValue(1) lists the accounts whose
    ''' totals form the divisor, and GetValue(4) = "1" selects the averaging mode. Returns two
    ''' lines, each a key ("20" followed by the company's Año value), a tab and the figure, for the
    ''' current and then the previous company. On error it returns "ERROR: " plus the message.
    ''' </summary>
    Function Calculo_PMP(ByVal Nsu As Menu, ByVal Datosdir As String) As String
        Dim A_Base() As String
        Dim Acuentas() As String
        Dim bls As Double
        Dim News As Double
        Dim Ns_Sub As Double
        Dim Ac_News As Double
        Dim Ac_Sub As Double

        Dim Nivel As Double
        Dim Resultado_C As Double
        Dim Resultado_Cexp As String = ""
        Dim Resultado_V As Double
        Dim Resultado_Vexp As String = ""
        Dim Ptot As Double
        Dim sPMP As New StringBuilder
        Dim Dblc As New NSFile("", "", False)
        Dim Dblv As New NSFile("", "", False)
        Dim Clave_C As String = ""
        Dim Clave_V As String = ""

        Try
            A_Base = Split(Nsu.GetValue(0), ",")
            Acuentas = Split(Nsu.GetValue(1), ",")
            News = 0
            Ns_Sub = 0
            Ac_News = 0
            Ac_Sub = 0
            Resultado_C = 0
            Clave_C = "20" & GetTotal("Año", DATOSDIR, Nsu.Empresa)

            Dim EMPANT As String
            EMPANT = GetTotal("EMPRESA ANTERIOR", DATOSDIR, Nsu.Empresa)
            OpenTable(Dblc, Nsu.Empresa, "Planc", DATOSDIR)
            If Trim(EMPANT) <> "" Then
                OpenTable(Dblv, EMPANT, "Planc", DATOSDIR)
            End If
            ' In mode "1", each base account is matched exactly at the level equal to its code
            ' length. Over periods 11..23 a running total is built, and each non-zero running
            ' total adds its absolute value divided by 13. For example, 1300 in the first period
            ' and nothing after gives 13 × 1300/13 = 1300.
            If Nsu.GetValue(4) = "1" Then
                For I = 0 To UBound(A_Base)
                    Dblc.Filter("cuenta =" & A_Base(I) & " and nivel =" & Len(A_Base(I)), 0, 2000000000, "", "")
                    Dblc.MoveFirst()
                    For b = 1 To Dblc.RecordCount
                        Nivel = 0

                        bls = 0
                        For n = 11 To 23
                            Nivel += CDbl(Dblc.Fields(n)) + CDbl(Dblc.Fields(n + 15))
                            If Val(Nivel) <> 0 Then
                                bls += Abs(Nivel) / 13
                            End If
                        Next
                        Ns_Sub += bls
                        Dblc.MoveNext(True)
                    Next
                Next
            Else
                For I = 0 To UBound(A_Base)
                    ' In the other mode, the filter takes level-0 accounts matching the base code
                    ' followed by "???????". Ac_Sub counts those with a non-zero total and bls
                    ' sums their totals, so Resultado_V becomes their mean.
                    Dblc.Filter("cuenta =" & A_Base(I) & "??????? and nivel = 0", 0, 2000000000, "", "")
                    Dblc.MoveFirst()
                    Ac_Sub += Val(Dblc.RecordCount)
                    For b = 1 To Dblc.RecordCount
                        Nivel = 0
                        For n = 11 To 23
                            Nivel += CDbl(Dblc.Fields(n)) + CDbl(Dblc.Fields(n + 15))
                        Next
                        If Nivel = 0 Then
                            Ac_Sub -= 1
                        Else
                            bls += Nivel
                        End If
                        Dblc.MoveNext(True)
                    Next
                Next

            End If
            If Nsu.GetValue(4) = "1" Then
                If Ns_Sub <> 0 Then Resultado_V = Ns_Sub
            Else
                ' When every matched account is zero, bls stays 0 and the division is skipped.
                If bls <> 0 Then Resultado_V = bls / Ac_Sub
            End If
            'Calculo de la Cifra de venta: vr.vta(news) / dias 365
            For I = 0 To UBound(Acuentas)
                Dblc.Filter("cuenta =" & Acuentas(I), 0, 2000000000, "", "")
                Dblc.MoveFirst()
                For b = 1 To Dblc.RecordCount
                    Ptot = 0
                    For n = 11 To 23
                        Ptot += CDbl(Dblc.Fields(n)) + CDbl(Dblc.Fields(n + 15))
                    Next
                    Resultado_C += Ptot
                    Dblc.MoveNext(True)
                Next
            Next
            ' The average is divided by the divisor accounts' total and scaled by 365; for
            ' example, 1300 / 5200 × 365 = 91.25. The absolute value, rounded to 2 decimals, is
            ' what gets reported.
            If Resultado_V <> 0 Then
                Resultado_V = (Val(Resultado_V) / Val(Resultado_C)) * 365
            End If
            Resultado_Cexp = RoundD(Math.Abs(Resultado_V), 2)

            '*******************************************
            bls = 0
            ' Accumulators are reset so the previous company's figure starts from zero. Without a
            ' previous company, Clave_V and Resultado_Vexp stay empty and the second line is a
            ' lone tab.
            Resultado_C = 0
            Ns_Sub = 0
            Ac_Sub = 0
            Ac_News = 0
            News = 0
            Resultado_V = 0
            If EMPANT.Trim() <> "" Then
                Clave_V = "20" & GetTotal("Año", DATOSDIR, EMPANT)
                ' The same two modes and formula as above are applied to the previous company's
                ' table.
                If Nsu.GetValue(4) = "1" Then
                    For I = 0 To UBound(A_Base)
                        Dblv.Filter("cuenta =" & A_Base(I) & " and nivel =" & Len(A_Base(I)), 0, 2000000000, "", "")
                        Dblv.MoveFirst()
                        For b = 1 To Dblv.RecordCount
                            Nivel = 0

                            bls = 0
                            For n = 11 To 23
                                Nivel += CDbl(Dblv.Fields(n)) + CDbl(Dblv.Fields(n + 15))
                                If Val(Nivel) <> 0 Then
                                    bls += Abs(Nivel) / 13
                                End If
                            Next
                            Ns_Sub += bls
                            Dblv.MoveNext(True)
                        Next
                    Next
                Else
                    For I = 0 To UBound(A_Base)
                        Dblv.Filter("cuenta =" & A_Base(I) & "??????? and nivel = 0", 0, 2000000000, "", "")
                        Dblv.MoveFirst()
                        Ac_Sub += Val(Dblv.RecordCount)
                        For b = 1 To Dblv.RecordCount
                            Nivel = 0
                            For n = 11 To 23
                                Nivel += CDbl(Dblv.Fields(n)) + CDbl(Dblv.Fields(n + 15))
                            Next
                            If Nivel = 0 Then
                                Ac_Sub -= 1
                            Else
                                bls += Nivel
                            End If
                            Dblv.MoveNext(True)
                        Next
                    Next

                End If

                If Nsu.GetValue(4) = "1" Then
                    If Ns_Sub <> 0 Then Resultado_V = Ns_Sub
                Else
                    If bls <> 0 Then Resultado_V = bls / Ac_Sub
                End If
                'Calculo de la Cifra de venta: vr.vta(news) / dias 365
                For I = 0 To UBound(Acuentas)
                    Dblv.Filter("cuenta =" & Acuentas(I), 0, 2000000000, "", "")
                    Dblv.MoveFirst()
                    For b = 1 To Dblv.RecordCount
                        Ptot = 0
                        For n = 11 To 23
                            Ptot += CDbl(Dblv.Fields(n)) + CDbl(Dblv.Fields(n + 15))

                        Next
                        Resultado_C += Ptot
                        Dblv.MoveNext(True)
                    Next
                Next
                If Resultado_V <> 0 Then
                    Resultado_V = (Val(Resultado_V) / Val(Resultado_C)) * 365
                End If

                Resultado_Vexp = RoundD(Math.Abs(Resultado_V), 2)
            End If
            sPMP.Clear()
            sPMP.Append(Clave_C)
            sPMP.Append(vbTab)
            sPMP.Append(Resultado_Cexp)
            sPMP.Append(vbCrLf)
            sPMP.Append(Clave_V)
            sPMP.Append(vbTab)
            sPMP.Append(Resultado_Vexp)
            sPMP.Append(vbCrLf)

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            Dblc.CloseDB()
            Dblv.CloseDB()
        End Try

        Return sPMP.ToString

    End Function

    ''' <summary>
    ''' Returns an empty string whatever the arguments.
    ''' </summary>
    Public Function InformeComparativo(ByVal Datosdir As String, ByVal Datosglobales As String) As String
        Dim Dbl As New NSFile("", "", False)

        Return ""
    End Function
End Module
