Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports NSFileControl4

''' <summary>
''' Builds a tab-separated comparative balance of chart-of-accounts records and returns it as one
''' string. The constructor resolves the company file and its two-character code to locate the PLANC
''' data file. Menu must be set before Comparativo2 runs, because every filter, month range and
''' output mode comes from its numbered values. Comparativo2 opens the shared Plan file, filters it
''' by account range and level, and can sort it by title. It then walks the records, appending one
''' or more lines per account, closes the file, and in one mode appends a per-month total line.
''' </summary>
Public Class WSBalance
Public User As String = ""
Public AppPath As String = ""
Public Menu As Menu
Public ID As String = ""
Public UserName As String = ""
Private Empresa As String = ""
Private ConfigDir As String = ""
Private DatosDir As String = ""
Private Planc As String = ""
''' <summary>
''' Reused by each Comparativo2 call, which opens it on the PLANC path and closes it when done.
''' </summary>
Private Plan As New NSFile("", "", False), DesdeMes As String, HastaMes As String

Public Sub New(ConfigDir1 As String, DatosDir1 As String, Empresa1 As String)
        Dim comun As String = Space(2)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Empresa = Empresa1
        Dim Emp As String = ""
        If Empresa1.Contains("\") Then
            Emp = Empresa
        Else
            Emp = DatosDir & Empresa & ".nst"
        End If
        If Not IO.File.Exists(Emp) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        Dim fp As Integer = FreeFile()
        FileOpen(fp, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(fp, comun, 1)
        FileClose(fp)

        Planc = DatosDir & "PLANC" & comun & ".NSD"
End Sub

Public Function Comparativo2() As String
        Dim bValidSaldos As Boolean = True
        ' Values 3 and 4 bound the month indexes read from fields 12 and 13; nTotales holds
        ' indexes 0 to 14, so the range must stay inside that.
        Dim nDMes As Integer = Menu.GetValue(3), nHasta As Integer = Menu.GetValue(4), bSoloUltimoNivel As Boolean = IIf(Me.Menu.GetValue(7) = "1", True, False)
        Dim bSinSaldos As Boolean = IIf(Me.Menu.GetValue(8) = "1", True, False), bSinSaldoAcum As Boolean = IIf(Me.Menu.GetValue(9) = "1", True, False)
        Dim bObtenerEuros As Boolean = IIf(Me.Menu.GetValue(11) = "1", True, False)
        ' Month-by-month output needs value 12 to be numerically greater than 2; Val turns
        ' non-numeric text into 0, which leaves it off.
        Dim bMesAMes As Boolean = IIf(Val(Me.Menu.GetValue(12)) > 2, True, False)
        Dim nValor As Double = 0, nTotales(14) As Double
        Dim sESTotales As StringBuilder = New StringBuilder()

        Dim oFile1 As NSFile = Me.Plan
        oFile1.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)


        oFile1.Filter("Cuenta => " & Me.Menu.GetValue(1) & " and Cuenta <= " & Me.Menu.GetValue(2) & " and Nivel = " & Me.Menu.GetValue(5), 0, 2000000000, "", "")
        If Me.Menu.GetValue(6) = "1" Then oFile1.Sort("TITULO")
        oFile1.MoveFirst()
        Do While Not oFile1.Eof

            ' Reset for each record so that rejecting one account does not carry over to the next.
            bValidSaldos = True
            If bObtenerEuros Then
                ' The initialisers reset both running sums to zero for every account.
                Dim nDebe1 As Double = 0, nHaber1 As Double = 0
                ' Accounts whose fields 12 plus 13 sum to zero over the range, after rounding to
                ' two decimals, are skipped; value 8 is not consulted in this branch.
                If bSoloUltimoNivel Then
                    nValor = 0
                    For nMes1 As Integer = nDMes To nHasta
                        nValor += CDbl(oFile1.KField(12, nMes1)) + CDbl(oFile1.KField(13, nMes1))
                    Next
                    If RoundD(nValor, 2) = 0 Then bValidSaldos = False
                Else
                    bValidSaldos = True
                End If
                If bValidSaldos Then
                    If bMesAMes Then
                        For nMes1 As Integer = nDMes To nHasta
                            ' Month 0 writes no line and only loads that month's values, which
                            ' stay as the prior amounts for every later month when the range
                            ' starts at 0.
                            If nMes1 = 0 Then
                                nDebe1 = oFile1.KField(12, 0)
                                nHaber1 = oFile1.KField(13, 0)
                            Else
                                sESTotales.Append(oFile1.KField(1, 0) & vbTab & oFile1.KField(2, 0).Trim & vbTab)
                                ' From a later start, the prior amounts are the sum of months
                                ' nDMes to nMes1-1; e.g. a range of 2 to 4 gives 0 for month 2,
                                ' month 2 for month 3, and months 2 and 3 for month 4.
                                If nDMes > 0 Then
                                    nDebe1 = 0
                                    nHaber1 = 0
                                    For nMesD As Integer = nDMes To nMes1 - 1
                                        nDebe1 = nDebe1 + oFile1.KField(12, nMesD)
                                        nHaber1 = nHaber1 + oFile1.KField(13, nMesD)
                                    Next
                                End If
                                sESTotales.Append(RoundD(nDebe1, 2) & vbTab & RoundD(nHaber1, 2) & vbTab)
                                ' Columns: nDebe1, nHaber1, the month's fields 12 and 13, then
                                ' nDebe1 plus field 12 and nHaber1 plus field 13.
                                sESTotales.Append(RoundD(oFile1.KField(12, nMes1), 2) & vbTab & RoundD(oFile1.KField(13, nMes1), 2) & vbTab & RoundD(nDebe1, 2) + RoundD(oFile1.KField(12, nMes1), 2) & vbTab & RoundD(nHaber1, 2) + RoundD(oFile1.KField(13, nMes1), 2) & vbTab)
                                nValor = 0
                                ' The closing balance counts every month from 0, not only the
                                ' range. A positive balance is written one column left of a
                                ' non-positive one, and each month line ends with a # marker.
                                For nMesD As Integer = 0 To nMes1
                                    nValor += CDbl(oFile1.KField(12, nMesD)) + CDbl(oFile1.KField(13, nMesD))
                                Next
                                If nValor > 0 Then
                                    sESTotales.Append(RoundD(nValor, 2) & vbTab & vbCrLf & "#")
                                Else
                                    sESTotales.Append(vbTab & RoundD(nValor, 2) & vbCrLf & "#")
                                End If

                            End If
                        Next

                    Else
                        ' Single-line mode: title columns, month 0 fields, then four columns per
                        ' month in the range.
                        sESTotales.Append(oFile1.KField(1, 0) & vbTab & oFile1.KField(2, 0).Trim & vbTab & RoundD(oFile1.KField(12, 0), 2) & vbTab & RoundD(oFile1.KField(13, 0), 2) & vbTab)
                        ' Months before the range seed the running sums; e.g. a range of 3 to 5
                        ' starts them with months 0 to 2, then months 3, 4 and 5 each add their
                        ' values and print the running figures.
                        If nDMes > 0 Then
                            For nMesD As Integer = 0 To nDMes - 1
                                nDebe1 = nDebe1 + oFile1.KField(12, nMesD)
                                nHaber1 = nHaber1 + oFile1.KField(13, nMesD)
                            Next
                        End If
                        For nMes1 As Integer = nDMes To nHasta
                            ' Month 0 replaces the sums and prints nothing, since its values
                            ' already follow the title columns.
                            If nMes1 = 0 Then
                                nDebe1 = oFile1.KField(12, 0)
                                nHaber1 = oFile1.KField(13, 0)
                            Else
                                nDebe1 = nDebe1 + oFile1.KField(12, nMes1)
                                nHaber1 = nHaber1 + oFile1.KField(13, nMes1)
                                sESTotales.Append(RoundD(oFile1.KField(12, nMes1), 2) & vbTab & RoundD(oFile1.KField(13, nMes1), 2) & vbTab & RoundD(nDebe1, 2) & vbTab & RoundD(nHaber1, 2) & vbTab)
                            End If
                        Next
                        nValor = 0
                        For nMesD As Integer = 0 To nHasta
                            nValor += CDbl(oFile1.KField(12, nMesD)) + CDbl(oFile1.KField(13, nMesD))
                        Next
                        If nValor > 0 Then
                            sESTotales.Append(RoundD(nValor, 2) & vbTab & vbCrLf)
                        Else
                            sESTotales.Append(vbTab & RoundD(nValor, 2) & vbCrLf)
                        End If
                    End If
                End If
            Else
                If bSoloUltimoNivel Then
                    nValor = 0
                    For nMes1 As Integer = nDMes To nHasta
                        nValor += CDbl(oFile1.KField(12, nMes1)) + CDbl(oFile1.KField(13, nMes1))
                    Next
                    If RoundD(nValor, 2) = 0 Then bValidSaldos = False
                End If
                ' Runs after the zero-sum test and overwrites its result: with value 8 set, an
                ' account is kept whenever any month in the range has a nonzero field 12 or 13.
                If bSinSaldos Then
                    bValidSaldos = False
                    For nMes1 As Integer = nDMes To nHasta
                        If oFile1.KField(12, nMes1) <> 0 Then bValidSaldos = True
                        If oFile1.KField(13, nMes1) <> 0 Then bValidSaldos = True
                    Next
                End If
                If bValidSaldos Then
                    sESTotales.Append(oFile1.KField(1, 0) & vbTab & oFile1.KField(2, 0).Trim)
                    ' With value 9 set, each column shows the running sum from nDMes to that
                    ' month, e.g. month values 10 and -4 print 10 and 6. Otherwise each column
                    ' shows only its own month, and either way nTotales adds the unrounded value
                    ' per month.
                    If bSinSaldoAcum Then
                        nValor = 0
                        For nMes1 As Integer = nDMes To nHasta
                            nValor += CDbl(oFile1.KField(12, nMes1)) + CDbl(oFile1.KField(13, nMes1))
                            nTotales(nMes1) += nValor
                            sESTotales.Append(vbTab & RoundD(nValor, 2))
                        Next
                    Else
                        For nMes1 As Integer = nDMes To nHasta
                            nValor = CDbl(oFile1.KField(12, nMes1)) + CDbl(oFile1.KField(13, nMes1))
                            nTotales(nMes1) += nValor
                            sESTotales.Append(vbTab & RoundD(nValor, 2))
                        Next
                    End If
                    sESTotales.Append(vbCrLf)
                End If
            End If

            oFile1.MoveNext(True)
        Loop

        oFile1.CloseDB()
        ' Only the local reference is cleared; Plan still holds the closed file for the next call.
        oFile1 = Nothing

        ' Written only when value 11 is not 1. The empty column after *Total lines up with the
        ' title column, and the totals are not rounded.
        If bObtenerEuros = False Then
            sESTotales.Append("*Total" & vbTab)

            For nMes1 As Integer = nDMes To nHasta
                sESTotales.Append(vbTab & nTotales(nMes1))
            Next
            sESTotales.Append(vbCrLf)
        End If

        Comparativo2 = sESTotales.ToString()


End Function

End Class
