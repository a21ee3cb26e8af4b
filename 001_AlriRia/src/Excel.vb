' Builds the company's year-end download: a journal workbook, a seven-sheet trial balance workbook
' and two financial-statement workbooks (balance sheet and profit and loss), then packs all four
' into one ZIP and returns its relative path. RegistroMercantil is the entry point: it stores the
' company name in Empresa and writes the journal, then calls PrepararBalancesSS and
' PrepararBalancePYG. PrepararBalancePYG sets Natural, which GetDebeHaber reads to shift months
' for fiscal years not starting in January, so GrabarRm and SumaData depend on that order. Every
' sheet header goes through Cabecera, and AppPath must be set before any file is written.
Imports Infragistics.Excel
Imports NSFileControl4
Imports System.IO
''' <summary>
''' Per-period debit and credit amounts are read as KFielD(12, i) and KFielD(13, i) for period index
''' i from 0 to 14; PrepararBalancesSS labels 0 as opening, 1 to 12 as months, 13 as regularization
''' and 14 as closing.
''' </summary>
Friend Class Excel
    Public AppPath As String
    ''' <summary>
    ''' Set only by RegistroMercantil; the other builders open tables and print headers with this
    ''' value, so calling them first uses an empty company.
    ''' </summary>
    Private Empresa As String
    ''' <summary>
    ''' Month the fiscal year starts in, loaded by PrepararBalancePYG; values above 1 make
    ''' GetDebeHaber rotate months.
    ''' </summary>
    Private Natural As Integer
    ''' <summary>
    ''' Accumulator for a debit (Deudor) and credit (Acreedor) pair, filled either by SumarDeudor
    ''' and SumarAcreedor or by direct assignment.
    ''' </summary>
    Public Class Saldo
        Private mAcreedor As Double
        Private mDeudor As Double

        Public Sub New()

        End Sub
        Public Sub SumarAcreedor(ByVal Valor As Double)
            mAcreedor += Valor
        End Sub
        Public Sub SumarDeudor(ByVal Valor As Double)
            mDeudor += Valor
        End Sub
        Public Property Acreedor() As Double
            Get
                Return mAcreedor
            End Get
            Set(ByVal Value As Double)
                mAcreedor = Value
            End Set
        End Property
        Public Property Deudor() As Double
            Get
                Return mDeudor
            End Get
            Set(ByVal Value As Double)
                mDeudor = Value
            End Set
        End Property
        ''' <summary>
        ''' Adds rather than subtracts the two sides; elsewhere a positive result is read as a debit
        ''' balance and a negative one as credit.
        ''' </summary>
        Public ReadOnly Property au() As Double
            Get
                Return mDeudor + mAcreedor
            End Get
        End Property

    End Class
    ''' <summary>
    ''' GetValue(4) = "0" selects a line-by-line journal from the Extra table; anything else builds
    ''' one synthetic entry per account and period from Planc. Both write Diario.xls, then the
    ''' balance builders run and the four files are zipped and deleted.
    ''' </summary>
    Public Function RegistroMercantil(ByVal m As Menu, ByVal DatosDir As String, ByVal DownLoadDir As String) As String
        Dim File1 As String = "Diario.xls"
        Dim tb As NSFile
        Dim Apunte As Integer
        Dim ws1 As Worksheet
        Dim Fila As Integer
        Dim wb As New Workbook
        Dim i As Integer
        Dim Debe As Double
        Dim Total As Double
        Dim Total1 As Double
        Dim Haber As Double
        Dim Asientos As String = ""
        Dim importe As Double
        Empresa = m.Empresa
        ' GetOption picks the statement template that GrabarRm uses (1 pymes, 2 abreviado, 3 or 4
        ' normal).
        Dim Abreviado As Integer = m.GetOption
        If m.GetValue(4) = "0" Then 'Diario
            tb = New NSFile

            MainMenu.SharedSubs.OpenTable(tb, m.Empresa, "Extra", DatosDir)
            ws1 = wb.Worksheets.Add("Diario")
            ' The leading "*" in the first heading makes row 3 bold on the first sheet only;
            ' overflow sheets use the same headings without it.
            Cabecera(ws1, "Diario", _
                                "*Apunte,Cuenta,Fecha,Asiento,Descripción,Debe,Haber", _
                                "0,0,0,0,0,3,3", _
                                "20" + GetTotal("Año", DatosDir, Empresa), _
                                "5,10,8,6,35,15,15")
            ' Rows 0 to 3 hold the title, company and headings, so data starts at row 4 after the
            ' first increment.
            Fila = 3
            Dim Folio As Integer = 1


            tb.MoveFirst()
            Do Until tb.Eof
                Fila += 1
                Apunte += 1
                ' A change of entry number closes the previous entry with a bold subtotal row. For
                ' entries A, A, B, the subtotal for A is written where the B line would go and
                ' Fila moves down one. The Debe/Haber check keeps the first record from writing an
                ' empty subtotal.
                If Asientos <> tb.KFielD(3) AndAlso (Debe <> 0 OrElse Haber <> 0) Then
                    ws1.Rows(Fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                    ws1.Rows(Fila).Cells(4).Value = "Total Asiento"
                    If Debe <> 0 Then ws1.Rows(Fila).Cells(5).Value = Debe
                    If Haber <> 0 Then ws1.Rows(Fila).Cells(6).Value = Haber
                    Debe = 0
                    Haber = 0
                    Fila += 1
                End If
                Asientos = tb.KFielD(3)
                ws1.Rows(Fila).Cells(0).Value = Apunte
                ws1.Rows(Fila).Cells(1).Value = tb.KFielD(2) 'Cuenta
                ws1.Rows(Fila).Cells(2).Value = tb.KFielD(1) 'Fecha
                ws1.Rows(Fila).Cells(3).Value = tb.KFielD(3) 'Asiento
                ws1.Rows(Fila).Cells(4).Value = tb.KFielD(4) 'Desc
                ' Field 5 equal to "1" marks a debit line; any other value is treated as credit.
                importe = tb.KFielD(6)
                If tb.KFielD(5) = "1" Then
                    ws1.Rows(Fila).Cells(5).Value = importe
                    Debe += importe
                    Total += importe
                Else
                    ws1.Rows(Fila).Cells(6).Value = importe
                    Haber += importe
                    Total1 += importe
                End If
                ' After row 10000 output continues on a new sheet named Diario2, Diario3 and so
                ' on. Running entry and grand totals carry over, so a subtotal can land on a later
                ' sheet than its lines.
                If Fila > 10000 Then
                    Fila = 3
                    Folio += 1
                    ws1 = wb.Worksheets.Add("Diario" & Folio)
                    Cabecera(ws1, "Diario", _
                                    "Apunte,Cuenta,Fecha,Asiento,Descripción,Debe,Haber", _
                                    "0,0,0,0,0,3,3", _
                                    "20" + GetTotal("Año", DatosDir, Empresa), _
                                    "5,10,8,6,35,15,15")

                End If

                tb.MoveNext()
            Loop

            ' The last entry never meets a following change of entry number, so its subtotal is
            ' written here.
            If Debe <> 0 OrElse Haber <> 0 Then
                Fila += 1
                ws1.Rows(Fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                ws1.Rows(Fila).Cells(4).Value = "Total Asiento"
                If Debe <> 0 Then ws1.Rows(Fila).Cells(5).Value = Debe
                If Haber <> 0 Then ws1.Rows(Fila).Cells(6).Value = Haber
            End If

            ' The grand total row goes on the last sheet only.
            Fila += 1
            ws1.Rows(Fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
            ws1.Rows(Fila).Cells(4).Value = "Total Diario"
            If Total <> 0 Then ws1.Rows(Fila).Cells(5).Value = Total
            If Total1 <> 0 Then ws1.Rows(Fila).Cells(6).Value = Total1

            tb.CloseDB()

        Else    'Libro Mayor

            tb = New NSFile

            MainMenu.SharedSubs.OpenTable(tb, m.Empresa, "Planc", DatosDir)
            ' Only accounts at the level given by GetValue(5) are listed, sorted by account.
            tb.Filter("Nivel = " & m.GetValue(5))
            tb.Sort("Cuenta")
            ws1 = wb.Worksheets.Add("Diario")
            Cabecera(ws1, "Diario", _
                                       "*Apunte,Cuenta,Fecha,Asiento,Descripción,Debe,Haber", _
                                       "0,0,0,0,0,3,3", _
                                       "20" + GetTotal("Año", DatosDir, Empresa), _
                                       "5,33,8,7,25,13,13")
            Fila = 3
            Dim Fecha As String
            ' Unlike the header, this year value is used without the "20" prefix.
            Dim anio As String = GetTotal("AÑO", DatosDir, Empresa)
            ' Each period index becomes one pseudo-entry. Period 0 is dated 1 January, 13 and 14
            ' are dated 31 December, and months 1 to 12 use the month's last day. The entry number
            ' is the period padded to six digits, for example i = 3 gives "000003".
            For i = 0 To 14
                Select Case i
                    Case 0
                        Fecha = "01/01/" & anio
                    Case 13, 14
                        Fecha = "31/12/" & anio
                    Case Else
                        Fecha = getlastday(i, CType(anio, Integer)) & "/" & Format(i, "00") & "/" & anio
                End Select

                tb.MoveFirst()
                Do Until tb.Eof
                    Dim DebeSaldo As Double = tb.KFielD(12, i)
                    Dim HaberSaldo As Double = tb.KFielD(13, i)
                    ' Accounts with no movement in the period produce no row.
                    If DebeSaldo <> 0 OrElse HaberSaldo <> 0 Then
                        Fila += 1
                        Apunte += 1
                        ws1.Rows(Fila).Cells(0).Value = Apunte
                        ws1.Rows(Fila).Cells(1).Value = tb.KFielD(2) 'Cuenta
                        ws1.Rows(Fila).Cells(2).Value = Fecha 'Fecha
                        ws1.Rows(Fila).Cells(3).Value = Format(i, "000000") 'Asiento
                        ws1.Rows(Fila).Cells(4).Value = "Movimiento de " & MES(i) 'Desc
                        If DebeSaldo <> 0 Then ws1.Rows(Fila).Cells(5).Value = DebeSaldo
                        If HaberSaldo <> 0 Then ws1.Rows(Fila).Cells(6).Value = HaberSaldo
                        Debe += DebeSaldo
                        Total += DebeSaldo
                        Haber += HaberSaldo
                        Total1 += HaberSaldo
                    End If
                    tb.MoveNext()
                Loop
                ' The per-period subtotal resets Debe and Haber, while Total and Total1 keep
                ' accumulating for the final row.
                If Debe <> 0 OrElse Haber <> 0 Then
                    Fila += 1
                    ws1.Rows(Fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
                    ws1.Rows(Fila).Cells(4).Value = "Total Asiento"
                    If Debe <> 0 Then ws1.Rows(Fila).Cells(5).Value = Debe
                    If Haber <> 0 Then ws1.Rows(Fila).Cells(6).Value = Haber
                    Debe = 0
                    Haber = 0
                End If

            Next

            Fila += 1
            ws1.Rows(Fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
            ws1.Rows(Fila).Cells(4).Value = "Total Diario"
            If Total <> 0 Then ws1.Rows(Fila).Cells(5).Value = Total
            If Total1 <> 0 Then ws1.Rows(Fila).Cells(6).Value = Total1
            tb.CloseDB()
        End If

        ' The journal must exist on disk before zipping, together with the three files written by
        ' the next two calls.
        Infragistics.Excel.BIFF8Writer.WriteWorkbookToFile(wb, AppPath + "\" + DownLoadDir + "\" + File1)

        PrepararBalancesSS(DownLoadDir, DatosDir)
        PrepararBalancePYG(Abreviado, DownLoadDir, DatosDir)

        ' Comprimir archivos
        Dim files() As String = {AppPath + "\" + DownLoadDir + "\" + File1,
                                 AppPath + "\" + DownLoadDir + "\" + "BalanceSS.xls",
                                 AppPath + "\" + DownLoadDir + "\" + "Balance.xls",
                                 AppPath + "\" + DownLoadDir + "\" + "PYG.xls"}
        ' Dots and commas become spaces, for example "Foo, S.L." gives "Foo  S L .zip".
        Dim zipName As String = m.Empresa.Replace(".", " ").Replace(",", " ") & ".zip"
        Dim ficheroZip As String
        Dim n As Integer
        ficheroZip = AppPath & "\" & DownLoadDir & "\" & zipName
        ' Creating the archive in Create mode needs the file to be absent, so a leftover ZIP from
        ' an earlier run is removed first.
        If File.Exists(ficheroZip) Then Kill(ficheroZip)
        Using zipToOpen As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.Open(ficheroZip, System.IO.Compression.ZipArchiveMode.Create)
            For n = 0 To 3
                ' Entries use only the file name, so the archive has no folders.
                System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(zipToOpen, files(n), IO.Path.GetFileName(files(n)), IO.Compression.CompressionLevel.Optimal)
            Next
        End Using
        ' Deletion errors are swallowed so the ZIP path is still returned. The first failure stops
        ' deletion of the remaining files.
        Try
            For n = 0 To 3
                Kill(files(n))
            Next
        Catch

        End Try

        ' Returned with a forward slash and relative to AppPath.
        Return DownLoadDir & "/" & zipName
    End Function
    ''' <summary>
    ''' One sheet per period range: opening (0), the four quarters (1–3, 4–6, 7–9, 10–12),
    ''' regularization (13) and closing (14).
    ''' </summary>
    Public Sub PrepararBalancesSS(ByVal DownLoadDir As String, ByVal DatosDir As String)
        Dim w As New Workbook
        DoBalanceSS(w, 0, 0, "Apertura", "BalSS-A", DatosDir)
        DoBalanceSS(w, 1, 3, "1er Trimestre", "BalSS-1", DatosDir)
        DoBalanceSS(w, 4, 6, "2º Trimestre", "BalSS-2", DatosDir)
        DoBalanceSS(w, 7, 9, "3er Trimestre", "BalSS-3", DatosDir)
        DoBalanceSS(w, 10, 12, "4º Trimestre", "BalSS-4", DatosDir)
        DoBalanceSS(w, 13, 13, "Regularización", "BalSS-R", DatosDir)
        DoBalanceSS(w, 14, 14, "Cierre", "BalSS-C", DatosDir)
        BIFF8Writer.WriteWorkbookToFile(w, AppPath & "\" & DownLoadDir & "\BalanceSS.xls")
    End Sub

    ''' <summary>
    ''' For each level-3 account, columns 2–3 sum periods DesdeMes..HastaMes, columns 4–5 accumulate
    ''' periods 0..HastaMes, and columns 6–7 hold the accumulated balance. For DesdeMes 4 and
    ''' HastaMes 6, the period columns cover 4 to 6 and the accumulated columns cover 0 to 6.
    ''' </summary>
    Public Sub DoBalanceSS(ByVal wb As Workbook, ByVal DesdeMes As Integer, ByVal HastaMes As Integer, ByVal Titulo As String, ByVal HName As String, ByVal DatosDir As String)
        Dim ws As Worksheet = wb.Worksheets.Add(HName)
        Dim mestot As Double
        Dim tb As NSFile
        Cabecera(ws, "Balance de Sumas y Saldos", "Cuenta,Titulo,Debe,Haber,Debe Acumulado,Haber Acumulado,Saldo Deudor,Saldo Acreedor", _
                           "0,0,3,3,3,3,3,3", _
                           Titulo, _
                           "6,33,13,13,13,13,13,13")
        tb = New NSFile
        MainMenu.SharedSubs.OpenTable(tb, Empresa, "Planc", DatosDir)
        tb.Filter("Nivel = 3")
        tb.Sort("Cuenta")
        Dim TotDebe As Double
        Dim TotHaber As Double
        Dim totsDebe As Double
        Dim totsHaber As Double
        ' Tot(0) to Tot(5) feed the total row's cells 2 to 7 in order.
        Dim Tot(0 To 6) As Double
        Dim fila As Integer = 3
        Dim i As Integer
        tb.MoveFirst()
        Do Until tb.Eof
            TotDebe = 0
            TotHaber = 0
            totsDebe = 0
            totsHaber = 0
            fila += 1
            ws.Rows(fila).Cells(0).Value = tb.KFielD(1)
            ws.Rows(fila).Cells(1).Value = tb.KFielD(2)
            For i = DesdeMes To HastaMes
                mestot = tb.KFielD(12, i)
                TotDebe += mestot
                mestot = tb.KFielD(13, i)
                TotHaber += mestot
            Next
            If TotDebe <> 0 Then ws.Rows(fila).Cells(2).Value = TotDebe
            If TotHaber <> 0 Then ws.Rows(fila).Cells(3).Value = TotHaber
            Tot(0) += TotDebe
            Tot(1) += TotHaber
            'SALDOS
            For i = 0 To HastaMes
                mestot = tb.KFielD(12, i)
                totsDebe += mestot
                mestot = tb.KFielD(13, i)
                totsHaber += mestot
            Next
            If totsDebe <> 0 Then
                ws.Rows(fila).Cells(4).Value = totsDebe
                Tot(2) += totsDebe
            End If
            If totsHaber <> 0 Then
                ws.Rows(fila).Cells(5).Value = totsHaber
                Tot(3) += totsHaber
            End If
            ' The sign of debit plus credit chooses the column. A credit balance is written with
            ' its negative sign, and a zero balance leaves both columns empty.
            If totsDebe + totsHaber > 0 Then
                ws.Rows(fila).Cells(6).Value = totsDebe + totsHaber
                Tot(4) += totsDebe + totsHaber
            ElseIf totsDebe + totsHaber < 0 Then
                ws.Rows(fila).Cells(7).Value = totsDebe + totsHaber
                Tot(5) += totsDebe + totsHaber
            End If
            tb.MoveNext()
        Loop
        tb.CloseDB()
        'Poner totales 
        fila += 1
        ws.Rows(fila).Cells(1).Value = "Total Balance"
        For i = 2 To 7
            ws.Rows(fila).Cells(i).Value = Tot(i - 2)
        Next
        ws.Rows(fila).CellFormat.Font.Bold = ExcelDefaultableBoolean.True

    End Sub

    ''' <summary>
    ''' Splits the comma lists and delegates to the array overload; the ColumnType list must contain
    ''' only integers, or CInt fails later.
    ''' </summary>
    Private Sub Cabecera(ByVal ws1 As Worksheet, ByVal Titulo As String, ByVal ListHeadings As String, _
                         ByVal ColumnType As String, ByVal Fecha As String, Optional ByVal ColWidth As String = "")
        Dim main() As String = Split(ListHeadings, ",")
        Dim Colum() As String = Split(ColumnType, ",")
        Cabecera(ws1, Titulo, main, Colum, Fecha, ColWidth)
    End Sub
    ''' <summary>
    ''' Layout rules: row 0 is the title merged across all heading columns, row 1 is the company
    ''' with Fecha in the last column, and row 3 holds the headings. The first heading may carry "*"
    ''' (bold) and "-" (double accounting underline) prefixes, which are stripped. The marker is
    ''' written back into the caller's array, because arrays are passed as references.
    ''' </summary>
    Private Sub Cabecera(ByVal ws1 As Worksheet, ByVal Titulo As String, ByVal ListHeadings() As String, _
                      ByVal ColumnType() As String, ByVal Fecha As String, Optional ByVal ColWidth As String = "")
        Dim i As Integer
        Dim ncol As Integer
        ' Index of the last heading, which is one less than the number of columns.
        Dim Total As Integer = UBound(ListHeadings)
        Dim nCC As Integer = Total \ 2

        'Titulo General
        Try
            Dim m As WorksheetMergedCellsRegion = ws1.MergedCellsRegions.Add(0, 0, 0, Total)
            m.Value = Titulo
            m.CellFormat.Font.Bold = ExcelDefaultableBoolean.True
            m.CellFormat.Font.Height = 400
            m.CellFormat.Alignment = Infragistics.Excel.HorizontalCellAlignment.Center

        Catch ex As Exception

        End Try
        ws1.Rows(0).Height = 500

        ' Nombre de la empresa
        ws1.Rows(1).Cells(0).Value = Empresa
        ws1.Rows(1).Expanded = True
        ws1.Rows(1).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
        ws1.Rows(1).Cells(0).CellFormat.Font.Height = 300
        ws1.Rows(1).Height = 400
        ' Fecha goes in the last column only when there are at least three columns.
        If Total >= 2 Then
            ws1.Rows(1).Cells(Total).Value = Fecha
            ws1.Rows(1).Cells(Total).CellFormat.Alignment = HorizontalCellAlignment.Right
        End If

        ' A first heading of "FALSE" suppresses the heading row entirely.
        If ListHeadings(0) <> "FALSE" Then
            If Left(ListHeadings(0), 1) = "*" Then
                ListHeadings(0) = Mid(ListHeadings(0), 2)
                ws1.Rows(3).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
            End If
            ' Checking "*" both before and after "-" accepts either "*-" or "-*".
            If Left(ListHeadings(0), 1) = "-" Then
                ws1.Rows(3).CellFormat.Font.UnderlineStyle = FontUnderlineStyle.DoubleAccounting
                ListHeadings(0) = Mid(ListHeadings(0), 2)
            End If
            If Left(ListHeadings(0), 1) = "*" Then
                ListHeadings(0) = Mid(ListHeadings(0), 2)
                ws1.Rows(3).CellFormat.Font.Bold = ExcelDefaultableBoolean.True
            End If


            'Listado Principal
            Dim nHeadings As Integer = UBound(ListHeadings)
            For i = 0 To nHeadings
                ws1.Rows(3).Cells(i).Value = ListHeadings(i)
            Next
        End If
        'Tipo de Columnas
        ncol = UBound(ColumnType)
        For i = 0 To ncol
            ' Codes 1–4, 6, 7 and 80–85 mark money columns, which are right-aligned with a euro
            ' format; code 0 leaves the column's default format.
            Select Case CInt(ColumnType(i))
                Case 1, 2, 3, 4, 6, 7, 80 To 85
                    ws1.Columns(i).CellFormat.Alignment = HorizontalCellAlignment.Right
                    ws1.Columns(i).CellFormat.FormatString = "###,###,##0.00€"
            End Select
        Next
        ' Anchura de columnas
        If ColWidth <> "" Then
            Dim wi() As String = Split(ColWidth, ",")
            ncol = UBound(wi)
            For i = 0 To ncol
                ' Each width unit is multiplied by 320, so "35" becomes 11200.
                ws1.Columns(i).Width = CInt(wi(i)) * 320
            Next
        End If
    End Sub


    ''' <summary>
    ''' Writes PYG.xls with four cumulative sheets (periods 0 to 3, 6, 9 and 12) and Balance.xls
    ''' with the same four plus one up to regularization (13).
    ''' </summary>
    Public Sub PrepararBalancePYG(ByRef Abreviado As Integer, ByVal DownLoadDir As String, ByVal DatosDir As String)

        ' Natural must be set before any GrabarRm call, since GetDebeHaber reads it for every
        ' account sum.
        Natural = CInt(GetTotal("Apertura", DatosDir, Empresa))
        Dim w As New Infragistics.Excel.Workbook
        GrabarRm(w, Abreviado, 1, 0, 3, DatosDir)
        GrabarRm(w, Abreviado, 1, 0, 6, DatosDir)
        GrabarRm(w, Abreviado, 1, 0, 9, DatosDir)
        GrabarRm(w, Abreviado, 1, 0, 12, DatosDir)
        BIFF8Writer.WriteWorkbookToFile(w, AppPath & "\" & DownLoadDir & "\PYG.xls")

        w = New Infragistics.Excel.Workbook
        GrabarRm(w, Abreviado, 0, 0, 3, DatosDir)
        GrabarRm(w, Abreviado, 0, 0, 6, DatosDir)
        GrabarRm(w, Abreviado, 0, 0, 9, DatosDir)
        GrabarRm(w, Abreviado, 0, 0, 12, DatosDir)
        GrabarRm(w, Abreviado, 0, 0, 13, DatosDir)
        BIFF8Writer.WriteWorkbookToFile(w, AppPath & "\" & DownLoadDir & "\Balance.xls")

    End Sub
    ''' <summary>
    ''' Fills one statement sheet from a template resource where each line is
    ''' "ref\number\description\formula". A formula is either a comma list of accounts summed over
    ''' Mes1..Mes2, or an "S" or "R" expression over other line numbers. A second column shows the
    ''' prior company's figures when "Empresa Anterior" is set. Tipo 0 lists refs starting with 1 or
    ''' 2, and Tipo 1 lists refs starting with 3 or 4.
    ''' </summary>
    Public Sub GrabarRm(ByVal wb As Workbook, ByVal Abreviado As Integer, ByVal Tipo As Integer, ByVal Mes1 As Integer, ByVal Mes2 As Integer, ByVal DatosDir As String)
        Dim Plan As New NSFile
        Dim PlanH As New NSFile
        Dim ws1 As Worksheet
        MainMenu.SharedSubs.OpenTable(Plan, Empresa, "Planc", DatosDir)
        Dim Cod_Anterior As String = GetTotal("Empresa Anterior", DatosDir, Empresa)
        Dim Anio As String = "20" & GetTotal("Año", DatosDir, Empresa)
        Dim AnioAnt As String = ""
        ' Difer stays True without a prior company, and then the prior-year column is left empty.
        Dim Difer As Boolean = True
        If Cod_Anterior <> "" Then
            Difer = False
            MainMenu.SharedSubs.OpenTable(PlanH, Cod_Anterior, "Planc", DatosDir)
            AnioAnt = "20" & GetTotal("Año", DatosDir, Cod_Anterior)
        End If
        Dim prefix As String = ""
        Dim mes As String = ""
        Dim Abrev As Boolean
        Dim TITULO As String = ""
        Dim HojaBalNorm As String = ""
        Dim strings() As String, wi() As String
        Dim signo As Double
        Dim limite As Integer
        Dim i As Integer, p As Integer, ninstanc As Integer, r As Integer, d1 As Integer
        Dim i1 As Integer, i2 As Integer, rr As Integer, r2 As Integer
        Dim debd As Double, debh As Double
        Dim Suma As Double
        Dim xx As String
        ' Any other Abreviado value leaves the template name, title and sheet prefix empty.
        Select Case Abreviado
            Case 1
                HojaBalNorm = "pymes07.txt"
                Select Case Tipo
                    Case 0
                        TITULO = "BALANCE PYMES"
                        prefix = "Bal-"
                    Case 1  'Perdidas y Ganancias
                        TITULO = "PÉRDIDAS Y GANANCIAS PYMES"
                        prefix = "PYG-"
                End Select
            Case 2
                HojaBalNorm = "abreviad07.txt"
                Select Case Tipo
                    Case 0
                        TITULO = "BALANCE ABREVIADO"
                        prefix = "Bal-"
                    Case 1  'Perdidas y Ganancias
                        TITULO = "PÉRDIDAS Y GANANCIAS ABREVIADA"
                        prefix = "PYG-"
                End Select
            Case 3
                HojaBalNorm = "normal07.txt"
                Select Case Tipo
                    Case 0
                        TITULO = "BALANCE NORMAL"
                        prefix = "Bal-"
                    Case 1  'Perdidas y Ganancias
                        TITULO = "PÉRDIDAS Y GANANCIAS NORMAL"
                        prefix = "PYG-"
                End Select
            Case 4
                HojaBalNorm = "normal07.txt"
                Select Case Tipo
                    Case 0
                        TITULO = "BALANCE NORMAL"
                        prefix = "Bal-"
                    Case 1  'Perdidas y Ganancias
                        TITULO = "PÉRDIDAS Y GANANCIAS NORMAL"
                        prefix = "PYG-"
                End Select
        End Select
        ' Mes2 picks the sheet suffix, so Tipo 1 with Mes2 6 gives sheet "PYG-2".
        Select Case Mes2
            Case 3
                mes = "1er Trimestre"
                prefix += "1"
            Case 6
                mes = "2º Trimestre"
                prefix += "2"
            Case 9
                mes = "3er Trimestre"
                prefix += "3"
            Case 12
                mes = "4º Trimestre"
                prefix += "4"
            Case 13
                mes = "Regularización"
                prefix += "R"
            Case 14
                mes = "Cierre"
                prefix += "C"
            Case Else
                mes = "No definido"
                prefix += "ND"
        End Select
        ws1 = wb.Worksheets.Add(prefix)

        'Generar cabecera
        Dim ColTit() As String = {"*Descripción", "Ref", Anio, AnioAnt}
        Dim ColType() As String = {"0", "0", "3", "3"}
        Cabecera(ws1, TITULO, ColTit, ColType, mes, "40,8,18,18")

        signo = 1
        ' Line feeds are removed and the text is split on carriage returns, so debenkv has one row
        ' per template line and shares line indexes with tab2.
        Dim LEstr As String = Replace(MainMenu.SharedSubs.LoadResource(HojaBalNorm, False), vbLf, "")
        Dim nn() As String = Split(LEstr, vbCr)
        Dim debenkv(UBound(nn), 1) As Double
        Dim tab2(,) As String = Tab2Array(LEstr, "\")
        For i = 0 To UBound(nn)
            strings = Split(nn(i), "\")
            ' Only lines with exactly four "\"-separated fields take part; other lines keep zero
            ' amounts.
            If UBound(strings) = 3 Then
                ' This first pass handles every formula not starting with "S", including "R"
                ' lines, which the next loop recomputes. The first character of the line's ref
                ' chooses debit or credit balances inside SumaData.
                If Left(UCase(strings(3)), 1) <> "S" Then
                    wi = Split(strings(3), ",")
                    Suma = 0
                    limite = UBound(wi)
                    For p = 0 To limite
                        Suma += SumaData(Plan, wi(p), Mes1, Mes2, Left(tab2(i, 0), 1))
                    Next
                    debenkv(i, 0) = Suma * signo
                    Suma = 0
                    If Not Difer Then
                        limite = UBound(wi)
                        For p = 0 To limite
                            Suma += SumaData(PlanH, wi(p), Mes1, Mes2, Left(tab2(i, 0), 1))
                        Next
                    End If
                    debenkv(i, 1) = Suma * signo
                End If
            End If
        Next
        'Iterar hasta calcular todas las cuentas
        For ninstanc = 1 To 3
            limite = UBound(nn)
            For i = 0 To limite
                strings = Split(nn(i), "\")
                If UBound(strings) = 3 Then
                    ' Each pass resets this line and reparses its expression from position 2,
                    ' skipping the letter. For "S5+7-9": "5" is added (p=0), "7" is added because
                    ' the operator before it was "+", and "9" is subtracted once the "-" sets p=1.
                    ' The loop ends when neither operator is found past d1.
                    If Left(UCase(strings(3)), 1) = "S" Or Left(UCase(strings(3)), 1) = "R" Then


                        debenkv(i, 0) = 0
                        debenkv(i, 1) = 0
                        p = 0
                        d1 = 2
                        Do
                            ' Buscar operadores en la cadena
                            i1 = InStr(d1, strings(3), "+")
                            i2 = InStr(d1, strings(3), "-")
                            If i1 = 0 And i2 = 0 Then  ' Se ha llegado al final
                                rr = 0
                                r2 = Len(strings(3)) + 1
                            ElseIf (i2 < i1 And i2 <> 0) Or i1 = 0 Then  'Menos
                                rr = 1
                                r2 = i2
                            Else    ' Es más
                                rr = 0
                                r2 = i1
                            End If
                            xx = Mid(strings(3), d1, r2 - d1)
                            ' GetPos returns the matching line's index plus one, so each term must
                            ' name an existing line number for r - 1 to be valid.
                            r = GetPos(xx, tab2)
                            Dim f As Boolean = False
                            If InStr(xx, "[") <> 0 Then f = True
                            If InStr(xx, "]") <> 0 Then f = True

                            ' A bracketed term contributes only while this line's running value in
                            ' that column is already non-zero.
                            If f Then
                                If debenkv(i, 0) = 0 Then
                                    debd = 0
                                Else
                                    debd = debenkv(r - 1, 0)
                                End If
                                If debenkv(i, 1) = 0 Then
                                    debh = 0
                                Else
                                    debh = debenkv(r - 1, 1)
                                End If
                            Else
                                debd = debenkv(r - 1, 0)
                                debh = debenkv(r - 1, 1)

                            End If

                            Select Case p
                                Case 0
                                    debenkv(i, 0) += debd
                                    debenkv(i, 1) += debh
                                Case 1
                                    debenkv(i, 0) -= debd
                                    debenkv(i, 1) -= debh
                            End Select
                            p = rr
                            d1 = r2 + 1
                        Loop While i1 <> 0 Or i2 <> 0
                        ' "R" lines never show a negative amount; any negative result is set to 0.
                        If Left(UCase(strings(3)), 1) = "R" Then
                            If debenkv(i, 0) < 0 Then debenkv(i, 0) = 0
                            If debenkv(i, 1) < 0 Then debenkv(i, 1) = 0
                        End If


                    End If
                End If
            Next


        Next

        Plan.CloseDB()
        If Not Difer Then PlanH.CloseDB()
        '' Pasar resultados a la parrilla
        d1 = 3
        ' Output rows start at 4 and follow template order. The description loses its last
        ' character before it is written.
        For i = 0 To UBound(tab2)
            Abrev = False
            Select Case Tipo
                Case 0 ' Balance
                    r = CInt(Val(Left(tab2(i, 0), 1)))
                    If r = 1 OrElse r = 2 Then Abrev = True
                Case 1 ' Pyg
                    r = CInt(Val(Left(tab2(i, 0), 1)))
                    If r = 3 OrElse r = 4 Then Abrev = True
            End Select
            If Abrev Then
                d1 += 1  'Una línea más
                ws1.Rows(d1).Cells(0).Value = Left(tab2(i, 2), Len(tab2(i, 2)) - 1)
                ws1.Rows(d1).Cells(1).Value = tab2(i, 0)
                If debenkv(i, 0) <> 0 Then
                    ws1.Rows(d1).Cells(2).Value = debenkv(i, 0)
                End If
                If Not Difer AndAlso debenkv(i, 1) <> 0 Then
                    ws1.Rows(d1).Cells(3).Value = debenkv(i, 1)
                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' An account in parentheses selects a pattern total: ref types "1"/"3" take debit balances and
    ''' "2"/"4" take credit balances. Any other type gives 0. A plain account is located by SeekKey
    ''' and its debit plus credit over the range is returned.
    ''' </summary>
    Public Function SumaData(ByVal Plan As NSFile, ByVal Cuenta As String, ByVal Mes1 As Integer, ByVal Mes2 As Integer, ByVal Column As String) As Double
        Dim importe As Double
        Dim oSaldo As New Saldo
        If InStr(Cuenta, "(") <> 0 Then
            oSaldo = SumarSaldos551(Plan, Cuenta, Mes1, Mes2)
            Select Case Column
                Case "1", "3"
                    importe = oSaldo.Deudor
                Case "2", "4"
                    importe = oSaldo.Acreedor
            End Select
        Else
            Plan.SeekKey(Cuenta)
            oSaldo = GetDebeHaber(Plan, Mes1, Mes2)
            importe = oSaldo.au
        End If
        Return importe
    End Function
    ''' <summary>
    ''' Drops the first and last characters, so "(551)" gives "551". It then walks the level-0
    ''' accounts matching that pattern. Positive net balances add to Deudor and negative ones add to
    ''' Acreedor, which stays negative.
    ''' </summary>
    Public Function SumarSaldos551(ByVal Plan As NSFile, ByVal Search551 As String, ByVal mes1 As Integer, ByVal Mes2 As Integer) As Saldo
        Dim Searchs As String = Trim(Mid(Search551, 2, Len(Search551) - 2))
        Dim DeudorTot As Double = 0
        Dim AcreedorTot As Double = 0
        Dim Saldo As Saldo = New Saldo
        Dim resultado As Double
        Plan.Filter("Cuenta like " & Searchs & " AND nivel = 0")
        Do Until Plan.Eof
            Saldo = GetDebeHaber(Plan, mes1, Mes2)
            resultado = Saldo.au
            If resultado > 0 Then   'Saldo Deudor
                DeudorTot += resultado
            ElseIf resultado < 0 Then
                AcreedorTot += resultado
            End If
            Plan.MoveNext()
        Loop
        Saldo.Deudor = DeudorTot
        Saldo.Acreedor = AcreedorTot
        Return Saldo
    End Function
    ''' <summary>
    ''' Brackets around the line number are ignored. The return value is the index plus one, or 0
    ''' when no template line has that number.
    ''' </summary>
    Public Function GetPos(ByVal NumLinea As String, ByVal tab2(,) As String) As Integer
        Dim i As Integer
        If InStr(NumLinea, "[") <> 0 Then
            NumLinea = Mid(NumLinea, 2)
        End If
        If InStr(NumLinea, "]") <> 0 Then
            NumLinea = Left(NumLinea, Len(NumLinea) - 1)
        End If
        For i = 0 To UBound(tab2)
            If tab2(i, 1) = NumLinea Then
                Return i + 1
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' A zero BookMark returns an empty Saldo. Periods 0, 13 and 14 are never shifted.
    ''' </summary>
    Public Function GetDebeHaber(ByVal Plan As NSFile, ByVal mes1 As Integer, ByVal Mes2 As Integer) As Saldo
        Dim R As Integer
        Dim i As Integer
        Dim Saldo As New Saldo
        If Plan.BookMark = 0 Then Return Saldo

        ' Variar según el tipo de ejercicio
        If Natural > 1 Then
            ' Desplazar los multimes según el ejercicio
            Dim mDebe() As Double
            Dim mHaber() As Double
            ReDim mDebe(14)
            ReDim mHaber(14)
            mDebe(0) = Plan.KFielD(12, 0)
            mHaber(0) = Plan.KFielD(13, 0)
            mDebe(13) = Plan.KFielD(12, 13)
            mHaber(13) = Plan.KFielD(13, 13)
            mDebe(14) = Plan.KFielD(12, 14)
            mHaber(14) = Plan.KFielD(13, 14)
            R = Natural - 1
            For i = 1 To 12
                R += 1
                If R = 13 Then R = 1

                mDebe(i) = Plan.KFielD(12, R)
                mHaber(i) = Plan.KFielD(13, R)
            Next

            Dim m1 As Integer
            Dim m2 As Integer

            ' Calendar month to fiscal index is 13 - Natural + month, wrapped above 12. With
            ' Natural = 4, month 6 gives 3 and month 3 gives 12, so the range 0..6 covers opening
            ' plus April to June.
            If mes1 = 0 Or mes1 > 12 Then
                m1 = mes1
            Else
                m1 = 13 - Natural + mes1
                If m1 > 12 Then
                    m1 -= 12
                End If
            End If
            If Mes2 = 0 Or Mes2 > 12 Then
                m2 = Mes2
            Else
                m2 = 13 - Natural + Mes2
                If m2 > 12 Then
                    m2 -= 12
                End If
            End If

            For i = m1 To m2
                Saldo.SumarDeudor(mDebe(i))
                Saldo.SumarAcreedor(mHaber(i))

            Next


        Else
            ' Antes era así sin múltimes
            For i = mes1 To Mes2
                Saldo.SumarDeudor(Plan.KFielD(12, i))
                Saldo.SumarAcreedor(Plan.KFielD(13, i))
            Next

        End If
        Return Saldo
    End Function
End Class
