' Builds the text of accounting reports and hands each one to Present, along with a title, a
' period line, column headings and a column format string. The reports are a VAT/IGIC book
' summary, account balances over a month range, monthly against cumulative balances, and balances
' over a date range. Each report opens its NSFile tables with OpenTable, filters them with text
' expressions, and walks MoveFirst/MoveNext until Eof. It closes them with CloseDB before adding
' the total lines. Rows are tab-separated, and header and total rows start with "*". Folder
' creation, with its path checks, and a small read from a company .nst file complete the class.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Web
Imports NSFileControl4
Imports Infragistics.Excel
Imports System.Text

Partial Class ObviNor

    ''' <summary>
    ''' Makes four passes over Iva01, one for each letter in LetrasIva, in the order given by Texto.
    ''' Each pass writes a heading, one row per rate code with a non-zero base, and a section total.
    ''' The section totals are then netted into Totales and TotNeg for the summary rows.
    ''' </summary>
    Public Function AcumuladosLibroIva(m As Menu) As String
        'Devuelve un concepto de presentacion.
        Dim Retorno As String
        ' Rows are indexed by the ValTIVA code, from 0 to 400. Columns 0 to 3 accumulate base,
        ' quota, surcharge and total from fields 6, 17, 18 and 15. Columns 4 and 5 keep the rates
        ' from fields 13 and 14 of the last matching record.
        Dim Datos(400, 5) As Double
        Dim DevCad As New System.Text.StringBuilder
        Dim Ti As TipoIva
        Dim Conta As Integer
        Dim Conta2 As Integer
        Dim Conta3 As Integer
        Dim Conta4 As Integer
        Dim Des As String
        Dim Hasta As String
        ' Letters are matched against the S/R/T/C field. Positions 0 to 3 line up with Texto:
        ' issued, issued rectifying, received and received rectifying.
        Dim LetrasIva(4) As String
        Dim Texto() As String = {"Repercutido", "Rectificativas", "Soportado", "Rectificativas"}
        Dim Falta As String

        Dim FechaCob As Boolean = False
        If m.GetValue(5) = "1" Then
            FechaCob = True
        End If
        ' The IVAIGIC setting selects the IGIC letter set. When value 5 asks for collection dates,
        ' a separate pair of letters is used for each tax, and the rectifying positions are left
        ' empty.
        If GetTotal("IVAIGIC", "") = "1" Then
            'IGIC
            LetrasIva(0) = "C"
            LetrasIva(1) = "K"
            LetrasIva(2) = "T"
            LetrasIva(3) = "L"
            If FechaCob Then
                LetrasIva(0) = "Y"
                LetrasIva(1) = ""
                LetrasIva(2) = "X"
                LetrasIva(3) = ""
            End If
        Else
            LetrasIva(0) = "R"
            LetrasIva(1) = "G"
            LetrasIva(2) = "S"
            LetrasIva(3) = "F"
            If FechaCob Then
                LetrasIva(0) = "W"
                LetrasIva(1) = ""
                LetrasIva(2) = "V"
                LetrasIva(3) = ""
            End If
        End If


        Des = m.GetValue(0)
        Hasta = m.GetValue(1)
        Dim Fichero As New NSFile("", "", False)
        OpenTable(Fichero, m.Empresa, "Iva01")
        Dim ValorIva As Integer = 0
        Dim Totales(3) As Double
        Dim TotNeg(3) As Double
        Dim MesInicio, MesFin As Integer
        MesInicio = 1
        MesFin = 12
        Dim bTrimeste As Boolean = False
        If m.GetValue(4) = "1" Then
            bTrimeste = True
        Else
            bTrimeste = False
        End If
        ' These replace the 1 and 12 defaults with the months of the two dates. They are only
        ' consulted in quarterly mode.
        MesInicio = Month(Des)
        MesFin = Month(Hasta)

        Dim SoloSobre As Boolean = False
        For Conta = 0 To 3
            If bTrimeste Then
                ' Quarterly mode filters only by letter. Period selection happens record by record
                ' from field 38 inside the loop.
                Fichero.Filter("S/R/T/C =" & LetrasIva(Conta), 0, 2000000000, "", "")
            Else
                If FechaCob Then
                    Fichero.Filter("FECHA COBRO >= " & Des & " AND FECHA COBRO <=" & Hasta & " AND S/R/T/C =" & LetrasIva(Conta), 0, 2000000000, "", "")
                Else
                    Fichero.Filter("FECHA CONTABLE >= " & Des & " AND FECHA CONTABLE <=" & Hasta & " AND S/R/T/C =" & LetrasIva(Conta), 0, 2000000000, "", "")
                End If

            End If
            DevCad.Append("*" & Texto(Conta) & vbTab & "Base" & vbTab & "%IVA/IGIC" & vbTab & "%RE" & vbTab & "Cuota" & vbTab & "RE" & vbTab & "Total" & vbCr)
            Fichero.MoveFirst()
            Do While Fichero.Eof = False
                ValorIva = ValTIVA(Fichero.KField(7, 0))
                If bTrimeste Then
                    ' Field 38 holds a quarter such as "2T" or a month number. A quarter counts
                    ' when its last month (n*3) lies between MesInicio and MesFin. For example,
                    ' with dates from April to June (4..6), "2T" gives 6 and is included, while
                    ' "1T" gives 3 and is not. An empty value is always excluded.
                    Select Case Trim(Fichero.KField(38, 0))
                        Case "1T", "2T", "3T", "4T"
                            If CInt(Mid(Fichero.KField(38, 0), 1, 1)) * 3 >= MesInicio And CInt(Mid(Fichero.KField(38, 0), 1, 1)) * 3 <= MesFin Then
                                SoloSobre = True
                            Else
                                SoloSobre = False
                            End If
                        Case ""
                            SoloSobre = False
                        Case Else
                            If CInt(Fichero.KField(38, 0)) >= MesInicio And CInt(Fichero.KField(38, 0)) <= MesFin Then
                                SoloSobre = True
                            Else
                                SoloSobre = False
                            End If
                    End Select
                Else
                    SoloSobre = True
                End If
                If SoloSobre Then
                    Datos(ValorIva, 0) += CDbl(Fichero.KField(6, 0))
                    Datos(ValorIva, 1) += CDbl(Fichero.KField(17, 0))
                    Datos(ValorIva, 2) += CDbl(Fichero.KField(18, 0))
                    Datos(ValorIva, 3) += CDbl(Fichero.KField(15, 0))
                    ' These are assigned rather than added, so the rate shown is whatever the last
                    ' matching record of that code held.
                    Datos(ValorIva, 4) = CDbl(Fichero.KField(13, 0))
                    Datos(ValorIva, 5) = CDbl(Fichero.KField(14, 0))

                End If
                Fichero.MoveNext(True)
            Loop
            ' The bounds re-create this array each time the outer loop runs, so every section's
            ' totals start from zero.
            Dim Total(5) As Double
            ' Row 0, where ValTIVA puts malformed codes, is never listed. Every listed row is
            ' zeroed after use so the next letter's pass starts clean. Codes whose base sums to
            ' zero are neither printed nor totalled.
            For Conta2 = 1 To UBound(Datos, 1)
                If Datos(Conta2, 0) <> 0 Then
                    For Conta4 = 0 To 5

                        Total(Conta4) += Datos(Conta2, Conta4)
                    Next
                    Ti = GetTipoIva(Conta2, ConfigDir, m.Empresa, DatosDir(""))
                    DevCad.Append(GetTIVA(Conta2) & " - " & Ti.Descripcion & vbTab & Datos(Conta2, 0) & vbTab & Datos(Conta2, 4) & vbTab & Datos(Conta2, 5) & vbTab & Datos(Conta2, 1) & vbTab & Datos(Conta2, 2) & vbTab & Datos(Conta2, 3) & vbCr)
                End If
                For Conta3 = 0 To 5

                    Datos(Conta2, Conta3) = 0
                Next
            Next
            DevCad.Append("*Total" & vbTab & Total(0) & vbTab & vbTab & vbTab & Total(1) & vbTab & Total(2) & vbTab & Total(3) & vbCr)
            For Conta2 = 0 To 1
                DevCad.Append(vbCr)
            Next
            ' Sections are netted over columns 0 to 3. Totales adds section 0, subtracts 1 and 2,
            ' and adds 3. TotNeg adds section 2 and subtracts 3. For example, with bases of 1000,
            ' 100, 600 and 50, "Total Repercutido" shows 900, "Total Soportado" shows 550, and
            ' "Diferencia" shows 350.
            For Conta2 = 0 To 3

                Select Case Conta
                    Case 0, 3
                        Totales(Conta2) += Total(Conta2)
                        If Conta = 3 Then
                            TotNeg(Conta2) -= Total(Conta2)
                        End If
                    Case 1
                        Totales(Conta2) -= Total(Conta2)
                    Case 2
                        Totales(Conta2) -= Total(Conta2)
                        TotNeg(Conta2) += Total(Conta2)
                End Select
            Next
            ' Texto(Conta - 1) turns the rectifying sections 1 and 3 into the labels "Repercutido"
            ' and "Soportado" for the netted totals.
            Select Case Conta
                Case 1
                    DevCad.Append("*Total " & Texto(Conta - 1) & vbTab & Totales(0) & vbTab & vbTab & vbTab & Totales(1) & vbTab & Totales(2) & vbTab & Totales(3) & vbCr)
                    For Conta2 = 0 To 2
                        DevCad.Append(vbCr)
                    Next
                Case 3
                    DevCad.Append("*Total " & Texto(Conta - 1) & vbTab & TotNeg(0) & vbTab & vbTab & vbTab & TotNeg(1) & vbTab & TotNeg(2) & vbTab & TotNeg(3) & vbCr)
                    For Conta2 = 0 To 2
                        DevCad.Append(vbCr)
                    Next
            End Select
        Next
        Fichero.CloseDB()

        DevCad.Append("*Diferencia" & vbTab & Totales(0) & vbTab & vbTab & vbTab & Totales(1) & vbTab & Totales(2) & vbTab & Totales(3) & vbCr)
        Falta = "0"
        ' The last menu value selects the output. "3" uses a period line prefixed with menu value
        ' 4, a longer format string, and the non-"FALSE" heading argument.
        Falta = m.GetValue(m.Count - 1)
        If Falta = "3" Then
            Retorno = Present(m.Caption, m.Empresa, m.GetValue(4) & " Periodo: " & Des & " a " & Hasta & " al " & Now.ToShortDateString, "", DevCad.ToString, "20,0,0,0,76,0,0,3,0,3,3,3,3,3", Falta, "00")
        Else
            Retorno = Present(m.Caption, m.Empresa, "Periodo: " & Des & " a " & Hasta & " al " & Now.ToShortDateString, "FALSE", DevCad.ToString, "0,3,3,3,3,3,3", Falta, "00")
        End If
        Return Retorno
    End Function
    ''' <summary>
    ''' Maps a two-character rate code to a Datos row. When the first character is below "A" (ASCII
    ''' 65), the code is read as a number, so "21" gives 21. A letter gives 100 + (letter - A) * 10
    ''' + last digit, so "B3" gives 113 and "Z9" gives 359. Any other length gives 0.
    ''' </summary>
    Public Function ValTIVA(ByVal Des As String) As Integer
        If Len(Des) <> 2 Then
            ValTIVA = 0
        Else
            If Asc(Left(Des, 1)) < 65 Then

                ValTIVA = Val(Des)
            Else

                ValTIVA = 100 + (Asc(Left(Des, 1)) - 65) * 10 + Val(Right(Des, 1))
            End If

        End If

    End Function

    ''' <summary>
    ''' Takes the arguments by position from V(0) to V(9), converting V(2) and V(3) with CInt and
    ''' V(8) and V(9) with CBool. Output mode 0 is always used.
    ''' </summary>
    Public Function BalSS(ByVal V() As String) As String
        BalSS = BalSS(V(0), V(1), CInt(V(2)), CInt(V(3)), V(4), V(5), V(6), V(7), CBool(V(8)), CBool(V(9)), 0)
    End Function

    Public Function BalSS(ByVal m As Menu, ByVal NoFavorito As Boolean) As String
        ' Unless NoFavorito is set, value 9 = "1" returns a tab-separated "FAVORITO:BALANCE"
        ' descriptor, naming the file from value 10 plus ".xml", instead of computing the balance.
        If Not NoFavorito Then
            If m.GetValue(9) = "1" Then

                Dim Fichero As String = m.GetValue(10)
                Return "FAVORITO:BALANCE" & vbTab & Fichero & ".xml" & vbTab & "x" & vbTab & "x" & vbTab _
                    & "BALANCE" & vbTab & Fichero
            End If
        End If


        ' Menu order: 1 and 2 are the account range, 3 and 4 the months, 5 the level, 6 the sort,
        ' 7 and 8 the flags, and 11 the output mode. Values 3, 4 and 11 must be numeric for CInt.
        Return BalSS(m.Caption, m.Empresa, CInt(m.GetValue(3)), CInt(m.GetValue(4)), m.GetValue(5), m.GetValue(1), m.GetValue(2), m.GetValue(6), m.GetValue(7) = "1", m.GetValue(8) = "1", CInt(m.GetValue(11)))
    End Function

    ''' <summary>
    ''' Lists Planc accounts in the account range with their GetDHS figures for the month range.
    ''' Index 0 is debit, 1 credit, 2 debtor balance and 3 creditor balance. Rows can be skipped by
    ''' the two flags, are optionally re-sorted, and are followed by a totals row and a net SALDO
    ''' row.
    ''' </summary>
    Public Function BalSS(ByVal Titulo As String, ByVal Empresa As String, ByVal DesdeMes As Integer, ByVal HastaMes As Integer,
                          ByVal Nivel As String, ByVal DesdeCuenta As String, ByVal HastaCuenta As String, ByVal Sort As String,
                           ByVal SoloSaldos As Boolean, ByVal SoloMovimientos As Boolean, ByVal SalidaA As Integer) As String

        Dim nff As New NSFile("", "", False)
        Dim DevCad As New System.Text.StringBuilder
        Dim Datos(3) As Double
        Dim FilaTotal(3) As Double
        Dim Conta As Integer
        OpenTable(nff, Empresa, "Planc")
        Dim Total As Boolean = True
        ' "?" drops the level clause and sums every listed row. Any other level adds a "NIVEL = n
        ' AND " prefix, and only rows whose field 3 is "0" feed the totals.
        If Nivel = "?" Then
            Total = False
            Nivel = ""
        Else
            Nivel = "NIVEL = " & Nivel & " AND "
        End If
        nff.Filter(Nivel & "CUENTA => " & DesdeCuenta & " AND CUENTA <=" & HastaCuenta, 0, 2000000000, "", "")
        ' "0" or empty sorts by account and "1" by title. Values compared as strings above "2" are
        ' re-sorted later by SortCollection. Note that "10" compares below "2", so it is not
        ' re-sorted.
        Select Case Sort
            Case "0", ""
                nff.Sort("Cuenta")
            Case "1"
                nff.Sort("Titulo")
        End Select

        'Carga de la tabla.
        Dim Tabla As New Collection
        nff.MoveFirst()
        Dim Contador As Integer
        Do While nff.Eof = False
            Datos = GetDHS(nff, DesdeMes, HastaMes, GetTotal("APERTURA", ""))
            ' Jumping to Siguiente skips the row but still advances the cursor, so the loop always
            ' ends.
            If SoloSaldos And Datos(2) = 0 And Datos(3) = 0 Then
                GoTo Siguiente

            End If
            If SoloMovimientos And Datos(0) = 0 And Datos(1) = 0 Then

                GoTo Siguiente
            End If
            Contador += 1
            Dim Fila As New Saldos
            Fila.Cuenta = nff.KField(1, 0)
            Fila.Titulo = nff.KField(2, 0)
            Fila.Debe = Datos(0)
            Fila.Haber = Datos(1)
            ' Saldo is the rounded sum of debit and credit. It is stored on the row but not
            ' printed below.
            Fila.Saldo = RoundD(Datos(0) + Datos(1), 2)
            Fila.SaldoDeudor = Datos(2)
            Fila.SaldoAcreedor = Datos(3)
            If Total Or nff.KField(3, 0) = "0" Then

                For Conta = 0 To 3
                    FilaTotal(Conta) += Datos(Conta)
                Next
            End If
            Tabla.Add(Fila)

Siguiente:
            nff.MoveNext(True)
        Loop
        nff.CloseDB()

        'Impresión de salidas.
        Dim Col As Collection
        If Sort > "2" Then
            Col = SortCollection(Tabla, True, 20000, CInt(Sort))
        Else
            Col = Tabla
        End If

        For Each Fila As Saldos In Col

            DevCad.Append(Fila.Cuenta & vbTab)

            DevCad.Append(Fila.Titulo & vbTab)

            DevCad.Append(Fila.Debe & vbTab)

            DevCad.Append(Fila.Haber & vbTab)

            DevCad.Append(Fila.SaldoDeudor & vbTab)

            DevCad.Append(Fila.SaldoAcreedor & vbCrLf)
        Next
        DevCad.Append("*" & vbTab & "Totales")
        For Conta = 0 To 3

            DevCad.Append(vbTab & RoundD(FilaTotal(Conta), 2))
        Next
        DevCad.Append(vbCr)

        Dim Saldo As Double
        ' The net line appears only when the rounded debtor and creditor totals differ from zero.
        ' For example, 500 and -200 give 300, which lands in the debtor column. A negative net
        ' lands one column further right, in the creditor column.
        If RoundD(FilaTotal(2) + FilaTotal(3), 2) <> 0 Then
            DevCad.Append("*" & vbTab & "SALDO")
            For Conta = 0 To 1

                DevCad.Append(vbTab)
            Next
            Saldo = RoundD(FilaTotal(2) + FilaTotal(3), 2)

            If Saldo > 0 Then

                DevCad.Append(vbTab & Saldo & vbTab)
            Else

                DevCad.Append(vbTab & vbTab & Saldo)
            End If
            DevCad.Append(vbCr)
        End If


        Return Present(Titulo, Empresa, GetPeriodo(DesdeMes, HastaMes) & " al " & Now.ToShortDateString, "Cuenta,Titulo,Debe,Haber," & "Saldo Deudor, Saldo Acreedor", DevCad.ToString, "20,0,3,3,3,3", SalidaA, "00")
    End Function

    ''' <summary>
    ''' For each Planc account in the range from value 0 to value 1, prints the debit and credit for
    ''' month Mes, then cumulative figures from month 0 to Mes and their net. The skip flags in
    ''' values 3 and 4 test the cumulative figures. Totals count only rows whose field 3 is "0", and
    ''' the period shown is just the single month.
    ''' </summary>
    Public Function BalGen(m As Menu) As String
        Dim nff As New NSFile("", "", False)
        Dim DevCad As New System.Text.StringBuilder
        Dim Datos(3) As Double
        Dim Datos2(3) As Double
        Dim Conta As Integer
        Dim Mes As Integer = CInt(m.GetValue(2))
        Dim FilaTotal(4) As Double
        OpenTable(nff, m.Empresa, "Planc")
        nff.Filter("CUENTA => " & m.GetValue(0) & " AND CUENTA <=" & m.GetValue(1), 0, 2000000000, "", "")
        nff.Sort("Cuenta")

        'Carga de la tabla.
        nff.MoveFirst()
        Dim SoloSaldos As Boolean
        Dim SoloMovimientos As Boolean
        If m.GetValue(3) = "1" Then
            SoloSaldos = True
        End If
        If m.GetValue(4) = "1" Then
            SoloMovimientos = True
        End If
        Dim Contador As Integer
        Do While nff.Eof = False
            Datos = GetDHS(nff, Mes, Mes, GetTotal("APERTURA", ""))
            Datos2 = GetDHS(nff, 0, Mes, GetTotal("APERTURA", ""))
            If SoloSaldos And Datos2(2) = 0 And Datos2(3) = 0 Then
                GoTo Siguiente

            End If
            If SoloMovimientos And Datos2(0) = 0 And Datos2(1) = 0 Then

                GoTo Siguiente
            End If
            Contador += 1

            DevCad.Append(nff.KField(1, 0))

            DevCad.Append(vbTab)


            DevCad.Append(nff.KField(2, 0))
            For Conta = 0 To 1
                DevCad.Append(vbTab)
                DevCad.Append(CDbl(Datos(Conta)))
                If nff.KField(3, 0) = "0" Then
                    FilaTotal(Conta) += Datos(Conta)
                End If
            Next
            For Conta = 0 To 1

                DevCad.Append(vbTab)
                DevCad.Append(CDbl(Datos2(Conta)))
                If nff.KField(3, 0) = "0" Then
                    FilaTotal(Conta + 2) += Datos2(Conta)
                End If
            Next
            DevCad.Append(vbTab & RoundD(Datos2(0) + Datos2(1), 2))
            If nff.KField(3, 0) = "0" Then

                FilaTotal(4) += Datos2(0) + Datos2(1)
            End If
            DevCad.Append(vbCr)
Siguiente:
            nff.MoveNext(True)
        Loop
        nff.CloseDB()

        'Impresión de salidas.
        DevCad.Append("*" & vbTab & "Totales")
        For Conta = 0 To 4

            DevCad.Append(vbTab & RoundD(FilaTotal(Conta), 2))
        Next
        DevCad.Append(vbCr)


        Return Present(m.Caption, m.Empresa, GetPeriodo(Mes, Mes) & " al " & Now.ToShortDateString, "Cuenta,Titulo,Debe Mes,Haber Mes,Debe Año,Haber Año, Saldo", DevCad.ToString, "20,0,3,3,3,3,3", "", "00")

    End Function
    ''' <summary>
    ''' Balance de situación por fecha
    ''' </summary>
    ''' <param name="m">Menu</param>
    ''' <returns>Devuelbe un concepto de presentación</returns>
    Public Function BalSSFecha(m As Menu) As String
        'Saldos de situación por rango de fechas
        Dim DesdeFecha As String
        ' Balances come from summing Extra entries for each account over a date range, rather than
        ' from GetDHS.
        Dim HastaFecha As String
        Dim CuentasSinMovs As Boolean
        Dim SaldoCeroSinMov As Boolean
        Dim DeFechaCobro As Boolean
        ' In this method the flag only switches the account sort to title. The entry filters below
        ' still use FECHA.
        If m.GetValue(5) = "1" Then
            DeFechaCobro = True
        End If

        If m.GetValue(6) = "1" Then
            CuentasSinMovs = True
        End If
        If m.GetValue(7) = "1" Then
            SaldoCeroSinMov = True
        End If
        Dim Moneda As String
        Moneda = m.GetValue(8)
        ' Name of the Extra field that is summed for amounts.
        Dim MonedaTexto As String = "Valor Introducido"

        Dim Acumulados(3) As Double
        Dim Totales(3) As Double
        Dim Datos As Double

        Dim DevCad As New System.Text.StringBuilder
        DesdeFecha = m.GetValue(2)
        HastaFecha = m.GetValue(3)

        Dim sobre As Boolean
        Dim Conta2 As Integer

        Dim PlanC As New NSFile("", "", False)
        OpenTable(PlanC, m.Empresa, "Planc")
        Dim nff As New NSFile("", "", False)
        OpenTable(nff, m.Empresa, "Extra")
        ' Only accounts in the range from value 0 to value 1 at the single level in value 4 are
        ' listed.
        PlanC.Filter("Cuenta =>" & m.GetValue(0) & " AND CUENTA <= " & m.GetValue(1) & " AND NIVEL = " & m.GetValue(4), 0, 2000000000, "", "")
        Dim NumReg As Long
        NumReg = PlanC.RecordCount
        Dim Conta As Long = 0
        Dim NumApuntes As Long

        If DeFechaCobro Then
            PlanC.Sort("Titulo")
        End If

        PlanC.MoveFirst()
        Do While PlanC.Eof = False

            Conta += 1
            NumApuntes = 0
            ' Each account gets two filters on Extra: codes starting with the account number, the
            ' date range, the currency, and type 1 (debit) or type 2 (credit). NumApuntes counts
            ' the records matched by both.
            nff.Filter("Cuenta LIKE " & Trim(PlanC.Fields(1)) & "* AND FECHA >= " & DesdeFecha & " AND FECHA <=" & HastaFecha & " AND Tipo (Debe/Haber) = 1 AND Moneda =" & Moneda, 0, 2000000000, "", "")
            NumApuntes = NumApuntes + nff.RecordCount
            Acumulados(0) = RoundD(nff.sum(MonedaTexto), 2)

            nff.Filter("Cuenta LIKE " & Trim(PlanC.Fields(1)) & "* AND FECHA >= " & DesdeFecha & " AND FECHA <=" & HastaFecha & " AND Tipo (Debe/Haber) = 2 AND Moneda = " & Moneda, 0, 2000000000, "", "")
            NumApuntes = NumApuntes + nff.RecordCount
            Acumulados(1) = RoundD(nff.sum(MonedaTexto), 2)

            Datos = RoundD(Acumulados(0) + Acumulados(1), 2)

            ' A positive net goes to the debtor column. A net of zero or below goes to the
            ' creditor column.
            Select Case Datos
                Case Is > 0

                    Acumulados(2) = Datos
                    Acumulados(3) = 0
                Case Else

                    Acumulados(2) = 0
                    Acumulados(3) = Datos
            End Select

            ' An account with no entries is shown only if value 7 is set. One with entries and a
            ' non-zero net is always shown. One whose entries cancel out is hidden only when value
            ' 6 is set.
            sobre = False
            If NumApuntes = 0 Then
                If SaldoCeroSinMov Then
                    sobre = True
                End If

            Else
                If Datos <> 0 Then

                    sobre = True
                Else
                    If CuentasSinMovs = False Then

                        sobre = True
                    End If
                End If

            End If
            If sobre Then
                DevCad.Append(PlanC.KField(1, 0) & vbTab & PlanC.KField(2, 0))
                For Conta2 = 0 To 3

                    DevCad.Append(vbTab & Acumulados(Conta2))
                    Totales(Conta2) += Acumulados(Conta2)
                Next
                DevCad.Append(vbCr)
            End If

            PlanC.MoveNext(True)
        Loop
        PlanC.CloseDB()
        nff.CloseDB()
        DevCad.Append("*" & vbTab & "Totales")
        For Conta2 = 0 To 3

            DevCad.Append(vbTab & Totales(Conta2))
        Next
        DevCad.Append(vbCr)

        ' Same net line as in BalSS: the rounded sum of the debtor and creditor totals, placed in
        ' the debtor or creditor column by its sign.
        If RoundD(Totales(2) + Totales(3), 2) <> 0 Then
            DevCad.Append("*" & vbTab & "SALDO")
            For Conta2 = 0 To 1

                DevCad.Append(vbTab)
            Next
            Datos = RoundD(Totales(2) + Totales(3), 2)
            If Datos > 0 Then

                DevCad.Append(vbTab & Datos & vbTab)
            Else

                DevCad.Append(vbTab & vbTab & Datos)
            End If
            DevCad.Append(vbCr)
        End If


        Return Present(m.Caption, m.Empresa, "Periodo: " & DesdeFecha & " a " & HastaFecha & " al " & Now.ToShortDateString, "Cuenta,Titulo,Debe,Haber,Saldo Deudor,Saldo Acreedor", DevCad.ToString, "20,0,3,3,3,3", "", "00")


    End Function

    ''' <summary>
    ''' Reads the first two characters of the company's .nst file under DatosDir. Space(2) fixes how
    ''' many characters FileGet reads. FileClose with no arguments closes every file opened with
    ''' FileOpen.
    ''' </summary>
    Public Function GetComun(ByVal Empresa As String) As String

        Dim FichNum As Integer
        Dim Comun As String
        Dim Conf As String
        Comun = Space(2)
        Conf = DatosDir("") & Empresa & ".nst"
        FichNum = FreeFile()
        FileOpen(FichNum, Conf, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(FichNum, Comun, 1)
        FileClose()


        Return Comun
    End Function


    ''' <summary>
    ''' Creates a folder under DatosRaiz and writes an "Empresa vacia.nst" file into it. Returns
    ''' "OK" or an error text rather than throwing. The checks run in order: empty name, path
    ''' validity, length, then existence.
    ''' </summary>
    Public Function CrearCarpeta(ByVal RootDir As String, ByVal NewDir As String) As String
        'Crea un directorio.
        NewDir = Trim(NewDir)
        If NewDir = "" Then
            CrearCarpeta = "Error: Hay que asignar un nombre de directorio"
            Exit Function
        End If
        If Not RutaRelativaValida(RootDir) OrElse Not RutaRelativaValida(NewDir) Then
            CrearCarpeta = "Error: Nombre de directorio no válido: " & NewDir
            Exit Function
        End If
        If RootDir.Length > 0 Then
            RootDir &= "\"
        End If
        ' The limit counts the root, the separator and the name. For example, root "A" and name
        ' "B" give "A\B", which is 3 characters.
        If Len(RootDir & NewDir) > 50 Then

            CrearCarpeta = "ERROR La longitud total de la ruta no puede exceder 50 caracteres"
            Exit Function
        End If
        Dim Fichero As String
        Fichero = DatosRaiz("") & RootDir & NewDir

        If Directory.Exists(Fichero) Then
            CrearCarpeta = "Error: Ya existe la carpeta: " & NewDir
            Exit Function
        End If
        Try
            Directory.CreateDirectory(Fichero)
            Dim FichNum As Integer
            Dim Version As String
            Dim AyC As String
            ' The new .nst file gets "01" at the start and the two-digit current year at byte
            ' position 92. Any failure here, or in CreateDirectory, is returned as "Error: " plus
            ' the exception message.
            FichNum = FreeFile()
            Version = "01"
            AyC = Right(Now.Year.ToString, 2)
            FileOpen(FichNum, Fichero & "\Empresa vacia.nst",
            OpenMode.Binary, OpenAccess.Write)
            FilePut(FichNum, Version)
            FilePut(FichNum, AyC, 92)
            FileClose(FichNum)
        Catch ex As Exception
            CrearCarpeta = "Error: " & ex.Message
            Exit Function
        End Try
        CrearCarpeta = "OK"
        Exit Function

    End Function

    ''' <summary>
    ''' Menu value 0 is the parent folder and value 1 is the new folder name.
    ''' </summary>
    Public Function CrearCarpeta(ByVal m As Menu) As String

        'Crea un directorio.
        Return CrearCarpeta(m.GetValue(0), m.GetValue(1))

    End Function

    ''' <summary>
    ''' An empty path counts as valid and means the root. A path is rejected if it has invalid path
    ''' characters or is rooted. A segment is also rejected when it contains ".." and has only dots
    ''' and spaces, so "a\..\b" and " .. " fail while "a..b" passes. Both "\" and "/" split
    ''' segments.
    ''' </summary>
    Private Shared Function RutaRelativaValida(ByVal Ruta As String) As Boolean
        'Comprueba que la ruta sea relativa y no suba de nivel.
        If String.IsNullOrEmpty(Ruta) Then Return True
        If Ruta.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then Return False
        If Path.IsPathRooted(Ruta) Then Return False
        For Each Parte As String In Ruta.Split("\"c, "/"c)
            If Parte.Contains("..") AndAlso Parte.Trim(" "c, "."c).Length = 0 Then Return False
        Next
        Return True
    End Function


End Class
