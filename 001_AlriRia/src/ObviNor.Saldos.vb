Option Explicit On
Imports System.Text
Imports NSFileControl4
Imports NSFileControl4.NSFile
Imports NSFileControl4.NSFile.SeekEnum

Partial Friend Class ObviNor
    
    Function GetSaldos(ByVal Value As String) As String  'ValueGS
        Dim PlanC As New NSFile
        OpenTable(PlanC, EmpName, "PLANC")
        Dim Pre As New NSFile
        Dim S() As String = Value.Split(",")
        Dim Str As New System.Text.StringBuilder
        Dim Debe As Double
        Dim Haber As Double
        Dim Acreedor As Double
        Dim iDesglose As Integer = CInt(S(3))
        Dim iMax As Integer
        Dim TDebe As Double
        Dim matrix(14) As Double
        Dim Desglose() As Integer = {0, 0}
        Dim Mes1 As Integer
        Dim Mes2 As Integer

        Dim Year As String

        If S.Length <= 5 Then
            Year = ""
            Call LgVarios.m_Separate(EmpName, "", Year, "")
            ReDim Preserve S(6)
            S(5) = GetTotal("GraficosDesde", Year)
            S(6) = GetTotal("GraficosHasta", Year)
        End If

        Mes1 = Month(CDate(S(5))) : Mes2 = Month(CDate(S(6)))
        If Mes1 = 1 Then
            Mes1 = 0
        End If
        If Mes2 = 12 Then Mes2 = 14

        If S.GetUpperBound(0) > 3 Then iMax = S(4)
        Select Case iDesglose
            Case 7, 8
                OpenTable(Pre, EmpName, "PRESU")
        End Select

        With PlanC
            If S(0) = "-1" Then
                .Filter("CUENTA => " & S(1) & " AND CUENTA <=" & S(2), 0, 2000000000, "", "")
            Else
                .Filter("CUENTA => " & S(1) & " AND CUENTA <=" & S(2) & " AND NIVEL = " & S(0), 0, 2000000000, "", "")
            End If
            .MoveFirst()
            Do While Not .Eof
                Debe = 0 : Haber = 0
                If iDesglose <> 11 And iDesglose <> 12 Then
                    Str.Append(.KField(1, 0).Trim & vbTab & .KField(2, 0).Trim & vbTab)
                End If
                Select Case iDesglose
                    Case 0 'Por meses
                        For i As Integer = 0 To 12
                            If i >= Mes1 And i <= Mes2 Then
                                Debe = Debe + .KField(12, i)
                                Haber = Haber - .KField(13, i)
                            End If
                        Next i

                        Acreedor = Debe - Haber

                        Str.Append(CStr(Main1.RoundD(Debe, 2)) & vbTab & CStr(Main1.RoundD(Haber, 2)) & vbTab & CStr(Main1.RoundD(Acreedor, 2)) & vbCrLf)

                    Case 1 'Por debe - haber
                        For i As Integer = 0 To 14
                            If i >= Mes1 And i <= Mes2 Then
                                Str.Append(CStr(Main1.RoundD(.KField(12, i), 2)) & vbTab)
                            Else
                                Str.Append("0" & vbTab)
                            End If
                        Next
                        For i As Integer = 0 To 14
                            If i >= Mes1 And i <= Mes2 Then
                                Str.Append(CStr(Main1.RoundD(-.KField(13, i), 2)) & vbTab)
                            Else
                                Str.Append("0" & vbTab)
                            End If
                        Next
                        Str.Append(vbCrLf)
                    Case 2 'Total Meses
                        For i As Integer = 0 To 14
                            If i >= Mes1 And i <= Mes2 Then
                                Acreedor = Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                                If Acreedor < 0 Then Acreedor = -Acreedor
                            Else
                                Acreedor = 0
                            End If
                            Str.Append(CStr(Acreedor) & vbTab)
                        Next
                        Str.Append(vbCrLf)
                    Case 6 'Totales acumulados por debe/haber
                        TDebe = 0
                        For i As Integer = 0 To 14
                            TDebe = TDebe + .KField(12, i)
                            Str.Append(CStr(Main1.RoundD(TDebe, 2)) & vbTab)
                        Next
                        TDebe = 0
                        For i As Integer = 0 To 14
                            TDebe = TDebe - .KField(13, i)
                            Str.Append(CStr(Main1.RoundD(TDebe, 2)) & vbTab)
                        Next
                        Str.Append(vbCrLf)

                    Case 7 'Presupuestado
                        For i As Integer = 0 To 14
                            Acreedor = Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                            If Acreedor < 0 Then Acreedor = -Acreedor
                            Str.Append(CStr(Acreedor) & vbTab)
                        Next

                        Pre.SeekKey(.KField(1, 0).Trim, NSFile.SeekEnum.adseekfirsteq)
                        If Pre.BookMark > 0 Then
                            Str.Append("0" & vbTab)
                            For t As Integer = 0 To 11
                                Str.Append(Pre.KField(3, t) & vbTab)
                            Next
                            Str.Append("0" & vbTab)
                            Str.Append("0" & vbTab)
                        Else
                            For i As Integer = 0 To 14
                                Str.Append("0" & vbTab)
                            Next
                        End If
                        Str.Append(vbCrLf)
                    Case 8 'Presupuestado acumulado
                        Acreedor = 0
                        For i As Integer = 0 To 14
                            TDebe = Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                            If TDebe < 0 Then TDebe = -TDebe
                            Acreedor = Acreedor + TDebe
                            Str.Append(CStr(Acreedor) & vbTab)
                        Next

                        Acreedor = 0
                        Pre.SeekKey(.KField(1, 0).Trim, NSFile.SeekEnum.adseekfirsteq)
                        If Pre.BookMark > 0 Then
                            Str.Append("0" & vbTab)
                            For t As Integer = 0 To 11
                                Acreedor = Acreedor + Pre.KField(3, t)
                                Str.Append(CStr(Acreedor) & vbTab)
                            Next
                            Str.Append("0" & vbTab)
                            Str.Append("0" & vbTab)
                        Else
                            For i As Integer = 0 To 14
                                Str.Append("0" & vbTab)
                            Next
                        End If
                        Str.Append(vbCrLf)

                    Case 9 'desviacion  en  %
                        For i As Integer = 0 To 14
                            Acreedor = Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                            Str.Append(CStr(Acreedor) & vbTab)
                        Next
                        Str.Append(vbCrLf)

                    Case 10 'Presupuestado acumulado
                        Acreedor = 0
                        For i As Integer = 0 To 14
                            Acreedor = Acreedor + Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                            Str.Append(CStr(Acreedor) & vbTab)
                        Next
                        Str.Append(vbCrLf)
                    Case 11, 12 'Saldo Pygtal por Meses/Acumulado
                        For i As Integer = 0 To 14
                            If i >= Mes1 And i <= Mes2 Then matrix(i) += Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                        Next
                End Select
                .MoveNext(True)
            Loop

            .CloseDB()
        End With

        Select Case iDesglose
            Case 7, 8
                Pre.CloseDB()
            Case 11
                Str.Append(vbTab & vbTab)
                For i As Integer = 0 To 14
                    Str.Append(CStr(matrix(i)) & vbTab)
                Next
                Str.Append(vbCrLf)
            Case 12
                Str.Append(vbTab & vbTab)
                Acreedor = 0
                For i As Integer = 0 To 14
                    Acreedor = Acreedor + matrix(i)
                    Str.Append(CStr(Acreedor) & vbTab)
                Next
                Str.Append(vbCrLf)
        End Select
        '*************************Apertura*******************
        Return Str.ToString & "|" & GetTotal("APERTURA", "")
    End Function

    Function GetSaldoSort(ByVal Value As String) As String  'ValueGS
        Dim PlanC As New NSFile
        OpenTable(PlanC, EmpName, "PLANC")
        Dim S() As String = Value.Split(",")
        Dim Saldo As New Collection
        Dim Debe As Double
        Dim Haber As Double
        Dim iDesglose As Integer
        Dim iMax As Integer
        Dim Desglose() As Integer = {0, 0}
        Dim Cum As Collection
        Dim Str As New StringBuilder
        Dim Sal As Saldos
        Dim Mes1 As Integer
        Dim Mes2 As Integer
        Const MaximoDefault As Integer = 1000
        Dim Year As String

        iDesglose = CInt(S(3))
        iMax = MaximoDefault
        If S.GetUpperBound(0) > 3 Then iMax = S(4)

        If S.Length <= 5 Then
            Year = ""
            Call LgVarios.m_Separate(EmpName, "", Year, "")
            ReDim Preserve S(6)
            S(5) = GetTotal("GraficosDesde", Year)
            S(6) = GetTotal("GraficosHasta", Year)
        End If

        Mes1 = Month(CDate(S(5))) : Mes2 = Month(CDate(S(6)))
        If Mes1 = 1 Then
            Mes1 = 0
        End If

        With PlanC
            .Filter("CUENTA => " & S(1) & " AND CUENTA <=" & S(2) & " AND NIVEL = " & S(0), 0, 2000000000, "", "")
            .MoveFirst()
            Do While Not .Eof
                Debe = 0 : Haber = 0
                For i As Integer = 0 To 12
                    If i >= Mes1 And i <= Mes2 Then
                        Debe = Debe + .KField(12, i)
                        Haber = Haber - .KField(13, i)
                    End If
                Next i
                If Debe <> 0 Or Haber <> 0 Then
                    Sal = New Saldos
                    Sal.Cuenta = .KField(1, 0)
                    Sal.Titulo = .KField(2, 0).Trim
                    Sal.Debe = Main1.RoundD(Debe, 2)
                    Sal.Haber = Main1.RoundD(Haber, 2)
                    Sal.Saldo = Main1.RoundD(Debe - Haber, 2)
                    Saldo.Add(Sal)
                End If

                .MoveNext(True)
            Loop
            .CloseDB()
        End With
        Cum = SortCollection(Saldo, True, iMax, iDesglose)
        For Each Sal In Cum
            Str.Append(Sal.Cuenta & vbTab & Sal.Titulo & vbTab & Sal.Debe & vbTab & Sal.Haber & vbTab & Sal.Saldo & vbCrLf)
        Next

        Return Str.ToString.Replace("'", " ")
    End Function

    Function SortCollection(ByVal Col As Collection, ByVal Descending As Boolean, ByVal Max As Integer, ByVal Desglose As Integer) As Collection

        Dim Col1 As Collection
        Dim Obj As Saldos
        Dim i As Integer
        Dim OrderTmp() As Integer
        Dim Ind As Integer
        Dim vrd As NQSort
        Dim arr() As Double
        Dim RsOrd() As Integer

        Col1 = New Collection
        If Col.Count = 0 Then
            Return Col1
        End If

        i = -1
        ReDim OrderTmp(Col.Count)
        vrd = New NQSort
        ReDim arr(Col.Count - 1)
        ReDim RsOrd(Col.Count - 1)
        ReDim vrd.XRegs(Col.Count - 1)


        Select Case Desglose
            Case 3 'fields(4)
                For Each Obj In Col
                    i = i + 1
                    arr(i) = Math.Abs(Obj.Debe)
                    vrd.XRegs(i) = i
                    RsOrd(i) = i + 1
                Next
            Case 4 'fields(5)
                For Each Obj In Col
                    i = i + 1
                    arr(i) = Math.Abs(Obj.Haber)
                    vrd.XRegs(i) = i
                    RsOrd(i) = i + 1
                Next
            Case 5
                For Each Obj In Col
                    i = i + 1
                    arr(i) = Math.Abs(Obj.Saldo)
                    vrd.XRegs(i) = i
                    RsOrd(i) = i + 1
                Next
            Case 6
                For Each Obj In Col
                    i = i + 1
                    arr(i) = Math.Abs(Obj.SaldoDeudor)
                    vrd.XRegs(i) = i
                    RsOrd(i) = i + 1
                Next
            Case 7
                For Each Obj In Col
                    i = i + 1
                    arr(i) = Math.Abs(Obj.SaldoAcreedor)
                    vrd.XRegs(i) = i
                    RsOrd(i) = i + 1
                Next
        End Select
        vrd.varDoubles = arr : vrd.ManualQSDA()

        System.Array.Copy(RsOrd, OrderTmp, UBound(RsOrd) + 1)
        '*****Order Ascendant
        'Para obtener el orden correcto al ordenar ascendente porque muestra
        'los asientos didester por el control.
        If Descending = True Then
            Ind = UBound(RsOrd)
            For i = 0 To UBound(RsOrd)
                RsOrd(Ind) = OrderTmp(vrd.XRegs(i))
                Ind = Ind - 1
            Next i
        Else
            For i = 0 To UBound(RsOrd)
                RsOrd(i) = OrderTmp(vrd.XRegs(i))
            Next
        End If
        For i = 0 To Max - 1
            If i > RsOrd.GetUpperBound(0) Then Exit For
            Col1.Add(Col.Item(RsOrd(i)))
        Next

        Return Col1
    End Function

    Private Function CopiarAsiento(ByVal Asiento As String) As String
        Dim Str As New System.Text.StringBuilder
        Dim Ar() As String = Asiento.Split(Chr(9))

        Str.Append(AddData("EXTRA", "FECHA = " & Ar(1) & " AND ASIENTO = " & Ar(0)))
        Str.Append(AddData("IVA01", "FECHA CONTABLE =" & Ar(1) & " AND ASIENTO (DOC) CONTABLE = " & Ar(0)))
        Str.Append(AddData("ANALI", "FECHA = " & Ar(1) & " AND ASIENTO = " & Ar(0)))
        Str.Append(AddData("EFECT", "FECHA CONTABLE = " & Ar(1) & " AND ASIENTO CONTABLE = " & Ar(0)))
        Return Str.ToString
    End Function

    Private Function AddData(ByVal Table As String, ByVal Filter As String) As String
        Dim myTable As New NSFile
        OpenTable(myTable, EmpName, Table)
        myTable.Filter(Filter, 0, 2000000000, "", "")
        Dim Str As New System.Text.StringBuilder
        myTable.MoveFirst()
        Do While Not myTable.Eof
            Str.Append("@" & myTable.TableName & vbTab)
            For i As Integer = 1 To myTable.FieldCount
                Str.Append(myTable.Fields(i).Replace(Chr(0), "").Trim)
                If i < myTable.FieldCount Then Str.Append(vbTab)
            Next
            Str.Append(vbCrLf)
            myTable.MoveNext(True)
        Loop
        myTable.CloseDB()
        Return Str.ToString
    End Function
End Class
