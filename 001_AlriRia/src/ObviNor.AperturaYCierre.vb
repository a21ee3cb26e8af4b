' Maintains per-company accounting tables: it imports an account plan from delimited text, deletes
' the entries of one diario or canal, copies filtered entries to another company, reads and writes
' a per-company memory text, and rebuilds the zone counters. The year-end routines sum each
' level-0 account's fields 12 and 13 into a balance, turn non-zero balances into ApunteClass
' entries and hand the collection to GrabaAsiento. Cierre posts diario C, GrabarPyG posts diario B
' pairs, and Apertura posts diario A into the target company. When no HiddenData is set, Apertura
' first requires diario C entries in the source company. Each table is reached through OpenTable,
' which resolves the company file under DatosDir, reads its two-character number and opens Table &
' number & ".nsd". Crea_Zonas temporarily replaces the shared WSDatosDir and ID and restores them
' in Finally.
Imports System.Web, System.Xml, System.Web.Mail, System.IO
Imports System.Collections, System.Text, System.Web.UI, System.Web.UI.WebControls
Imports System.Threading, System.Timers, Timer = System.Timers.Timer, System.Web.Script.Serialization

Partial Class ObviNor
#Region " Variables "

#End Region

#Region "Bases de datos"
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""''
    Public Function DoPlanSec(ByVal Txt As String, ByVal Empresa As String, Optional ByVal Direc As String = "", Optional ByVal Sobreescribir As Boolean = False) As String

        ' Comma is the default separator. Tab is used only when the first tab sits within the
        ' first 11 characters, so a line like "4300001" & vbTab & "Cliente" (tab at position 8) is
        ' read as tab-separated.
        Dim sep As String = ","
        Dim b As Integer = InStr(Txt, vbTab)
        If b < 12 And b <> 0 Then sep = vbTab
        ' Text whose lines end only in LF is converted to CR line ends before it is split into the
        ' row/column array.
        If InStr(Txt, vbCr) = 0 Then Txt = Replace(Txt, vbLf, vbCr)
        ' Each row of M is one account: column 0 is the code, column 1 the name and an optional
        ' column 2 the amount.
        Dim M(,) As String = Tab2Array(Txt, sep)
        Dim F As Integer = 0
        Dim A1 As String = ""  '       Variable auxiliar
        Dim Naux2 As String = ""
        Dim Error_Cta As String = ""
        Dim Traspasadas As String = ""
        Dim Yaexistentes As String = ""
        Dim Modificada As String = ""

        Dim Planc As New NSFileControl4.NSFile("", "", False)

        '        Abrir tablas
        OpenTable(Planc, Empresa, "PLANC")

        For F = 0 To UBound(M, 1)
            Planc.SeekKey(M(F, 0), NSFileControl4.NSFile.SeekEnum.adseekfirsteq)
            ' A BookMark of 0 after the seek means the code was not found, so the account is new.
            If Planc.BookMark = 0 Then
                ' Accounts for which GetNivel returns "X" are only listed as errors and never
                ' added.
                Naux2 = MainMenu.SharedSubs.GetNivel(Planc, M(F, 0), DatosDir(), Empresa)
                If Naux2 = "X" Then
                    Error_Cta &= M(F, 0) & vbTab & M(F, 1) & vbCrLf
                Else
                    Planc.AddNew()
                    Planc.KField(1) = M(F, 0)
                    Planc.KField(2) = M(F, 1)
                    Planc.KField(3) = Naux2
                    ' The amount column is read only when the array has exactly three columns.
                    ' "150.5" goes to field 12, "-20" to field 13, and a zero or non-numeric value
                    ' (Val gives 0) writes neither.
                    If UBound(M, 2) = 2 Then  '       Ha habido movimientos
                        A1 = Trim(M(F, 2))
                        If Val(A1) > 0 Then
                            Planc.KField(12) = A1
                        ElseIf Val(A1) < 0 Then
                            Planc.KField(13) = A1
                        End If
                    End If
                    Planc.Update()
                    Traspasadas &= M(F, 0) & vbTab & M(F, 1) & vbCrLf
                End If
            Else      '       La cuenta que traspasa ya está
                ' An existing account is renamed only when Sobreescribir is set and the trimmed
                ' names differ. With equal names it is reported as already existing, even when
                ' Sobreescribir is True.
                If Sobreescribir AndAlso Planc.KField(2).Trim <> M(F, 1).Trim Then
                    Modificada &= M(F, 0) & vbTab & Planc.KField(2) & vbTab & M(F, 1) & vbCrLf

                    Planc.Edit()
                    Planc.KField(2) = M(F, 1)
                    Planc.Update()
                Else
                    Yaexistentes &= M(F, 0) & vbTab & M(F, 1) & vbCrLf

                End If

            End If
        Next

        Planc.CloseDB()

        If Error_Cta <> "" Then Error_Cta = "_Cuentas Erroneas" & vbCrLf & Error_Cta
        If Traspasadas <> "" Then Traspasadas = "_Cuentas Traspasadas" & vbCrLf & Traspasadas
        If Modificada <> "" Then Modificada = "_Cuentas Modificadas" & vbCrLf & Modificada
        If Yaexistentes <> "" Then Yaexistentes = "_Cuentas ya existentes" & vbCrLf & Yaexistentes

        ' The report lists the groups in the order existing, erroneous, transferred, modified;
        ' each non-empty group carries its heading line.
        Return DoHTML("Importar Plan.sec", Empresa, Now.ToLongDateString, "FALSE", Yaexistentes & Error_Cta & Traspasadas & Modificada, "0,0", ConfigDir)

    End Function

    ''' <summary>
    ''' Deletes the filtered EXTRA rows of one diario and recalculates the company. It returns "OK",
    ''' or the exception message as text instead of throwing.
    ''' </summary>
    Private Function EliminarDiario1(ByVal LaEmpresa As String, ByVal eldiario As String) As String

        Dim mTable As New NSFileControl4.NSFile("", "", False)

        Try

            OpenTable(mTable, LaEmpresa, "Extra")
            mTable.Filter("Diario = " & eldiario)
            ' When the company's Regimen total contains "VERIFACTU", rows are deleted one at a
            ' time and only those whose field 98 is blank. Otherwise Delete(-1) removes every
            ' filtered row at once.
            If InStr(Main1.GET_TOTAL("Regimen", DatosDir() & LaEmpresa), "VERIFACTU") <> 0 Then
                While Not mTable.Eof
                    If mTable.KField(98).Trim = "" Then
                        mTable.Delete(mTable.BookMark, False)
                    End If
                    mTable.MoveNext()
                End While
            Else
                mTable.Delete(-1, False)
            End If

            ' The table is closed before the recalculation runs. The Finally block closes it again
            ' on every path, including after an exception.
            mTable.CloseDB()

            'Recalculamos la empresa
            Dim M As New Menu
            ' Recalculo receives a fresh Menu that carries only the company name.
            M.Empresa = LaEmpresa
            Call Recalculo(M)


        Catch ex As Exception
            Return ex.Message
        Finally
            mTable.CloseDB()
        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' GetValue(1) is the diario code. The result is always prefixed with "MSG", for success and
    ''' failure alike.
    ''' </summary>
    Public Function EliminarDiario(ByVal m As Menu) As String

        Dim respuesta As String = EliminarDiario1(m.Empresa, m.GetValue(1))
        If respuesta = "OK" Then
            Return "MSG Diario Eliminado Correctamente"
        Else
            Return "MSG " & respuesta
        End If

    End Function

    ''' <summary>
    ''' GetValue(1) is the canal code. It uses the same success and error wording as EliminarDiario.
    ''' </summary>
    Public Function EliminarCanal(ByVal m As Menu) As String

        Dim respuesta As String = EliminarCanal1(m.Empresa, m.GetValue(1))
        If respuesta = "OK" Then
            Return "MSG Canal Eliminado Correctamente"
        Else
            Return "MSG " & respuesta
        End If

    End Function

    ''' <summary>
    ''' Mirrors EliminarDiario1 but filters by Canal, with the same VERIFACTU rule and the same
    ''' recalculation afterwards.
    ''' </summary>
    Private Function EliminarCanal1(ByVal LaEmpresa As String, ByVal elcanal As String) As String

        Dim mTable As New NSFileControl4.NSFile("", "", False)

        Try

            OpenTable(mTable, LaEmpresa, "Extra")
            mTable.Filter("Canal = " & elcanal)
            If InStr(Main1.GET_TOTAL("Regimen", DatosDir() & LaEmpresa), "VERIFACTU") <> 0 Then
                While Not mTable.Eof
                    If mTable.KField(98).Trim = "" Then
                        mTable.Delete(mTable.BookMark, False)
                    End If
                    mTable.MoveNext()
                End While
            Else
                mTable.Delete(-1, False)
            End If
            mTable.CloseDB()

            'Recalculamos la empresa
            Dim M As New Menu
            M.Empresa = LaEmpresa
            Call Recalculo(M)

        Catch ex As Exception
            Return ex.Message
        Finally
            mTable.CloseDB()
        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' GetValue(0) is the target company. Pairs 1-2, 3-4, 5-6 and 7-8 bound account, date, asiento
    ''' and diario inclusively, and GetValue(10) optionally fixes the canal.
    ''' </summary>
    Public Function ExportarDiario(ByVal m As Menu) As String

        If m.GetValue(0) = "" Then Return "MSG: Empresa destino NO existe"

        '        Contadores
        Dim i As Integer
        ' F counts the copied rows and decides which message is returned.
        Dim F As Integer = 0
        '        Filtros
        Dim Filtro As String = "Fecha => " & m.GetValue(3) & " AND FECHA <= " & m.GetValue(4)
        Filtro &= " AND CUENTA => " & m.GetValue(1) & " AND CUENTA <= " & m.GetValue(2)
        Filtro &= " AND ASIENTO => " & m.GetValue(5) & " AND ASIENTO <= " & m.GetValue(6)
        Filtro &= " AND DIARIO => " & m.GetValue(7) & " AND DIARIO <= " & m.GetValue(8)
        ' The canal condition is added only when a canal was given, so an empty value exports
        ' every canal.
        If m.GetValue(10) <> "" Then Filtro &= " AND CANAL = " & m.GetValue(10)

        '        Tablas
        Dim OrigenExtra As New NSFileControl4.NSFile("", "", False)
        '        Abrimos las tablas
        OpenTable(OrigenExtra, m.Empresa, "Extra")

        Dim DestinoExtra As New NSFileControl4.NSFile("", "", False)
        OpenTable(DestinoExtra, m.GetValue(0), "Extra")

        OrigenExtra.Filter(Filtro)  'Posible problema con filtros con fechas y multiaño

        While Not OrigenExtra.Eof
            DestinoExtra.AddNew()
            ' Fields are copied by position from 1 to the source's FieldCount, so both EXTRA
            ' tables must keep the same field order.
            For i = 1 To OrigenExtra.FieldCount
                DestinoExtra.Fields(i) = OrigenExtra.Fields(i)
            Next
            DestinoExtra.Update()
            OrigenExtra.MoveNext()
            F += 1
        End While

        '        Cerramos las bases de datos
        OrigenExtra.CloseDB()
        DestinoExtra.CloseDB()

        ' Zero copied rows returns a message instead of the success text.
        If F > 0 Then
            Return "OK Proceso Exportado Correctamente"
        Else
            Return "MSG: No se exportó ningún dato"
        End If

    End Function

    ''' <summary>
    ''' Uses the company-specific MEMOR file in DatosDir when it exists, otherwise the common
    ''' MEMORIA.TXT. Dir returns an empty string for a missing file, which triggers the fallback.
    ''' The file is read as code page 1252.
    ''' </summary>
    Public Function LEERMEMORIA(ByVal Empresa As String) As String

        'LECTURA DE MEMORIA POR CLIENTE
        Dim MemPath As String = DatosDir() & "MEMOR" & GetComun(Empresa) & ".TXT"
        If Len(Dir(MemPath)) = 0 Then MemPath = CommonDir() & "MEMORIA.TXT"

        Return IO.File.ReadAllText(MemPath, System.Text.Encoding.GetEncoding(1252))

    End Function

    ''' <summary>
    ''' Reads the whole XML document. The first text node with content becomes the memory text, and
    ''' the EMPRESA element supplies the company through getEmp.
    ''' </summary>
    Public Function WRITEMEMORIA(ByVal RDR As XmlTextReader) As String

        Dim txtm As String = ""
        Dim Empresa As String = ""
        While RDR.Read
            If RDR.NodeType = XmlNodeType.Text Then
                If txtm = "" Then txtm = RDR.Value
            ElseIf RDR.NodeType = XmlNodeType.Element Then
                Select Case Trim(UCase(RDR.Name))
                    Case "EMPRESA" : RDR.Read() : Empresa = getEmp(RDR)
                End Select
            End If
        End While
        Dim Memorfile As String = DatosDir() & "MEMOR" & GetComun(Empresa) & ".TXT"

        Dim f As Integer
        f = FreeFile()
        ' Opening in Output mode and closing at once truncates the file. The binary write that
        ' follows starts at position 1, so no bytes from a longer old text remain. The function
        ' always returns an empty string.
        FileOpen(f, Memorfile, OpenMode.Output)
        FileClose(f)
        FileOpen(f, Memorfile, OpenMode.Binary, OpenAccess.Write)
        FilePut(f, txtm, 1, False)
        FileClose(f)

        Return ""

    End Function

#End Region

#Region "21 especificos"

    ''' <summary>
    ''' GetValue(0) is the target company, GetValue(1) the date prefix, GetValue(2) goes to
    ''' GrabaAsiento and GetValue(3) is the description and reference of every entry.
    ''' </summary>
    Public Function Apertura(ByVal m As Menu) As String


        Dim Empresa As String = m.GetValue(0)
        Dim PlanC1 As New NSFileControl4.NSFile("", "", False)
        Dim PlanC2 As New NSFileControl4.NSFile("", "", False)
        Dim Extra As New NSFileControl4.NSFile("", "", False)
        Dim CdgosEmp As New NSFileControl4.NSFile("", "", False)
        Dim Col_Resultados As New Collection
        Dim Cta_5XX As String = m.GetValue(3)
        Dim Total As Double

        ' The check for a prior closing (diario C rows in the source) is skipped whenever
        ' HiddenData is present.
        If IsNothing(m.HiddenData) Then
            OpenTable(Extra, m.Empresa, "EXTRA")
            Extra.Filter("DIARIO = C")
            Extra.MoveFirst()

            If Extra.RecordCount = 0 Then
                Extra.CloseDB()
                Return "MSG:Debe efectuar el cierre antes de la apertura"
            End If
            Extra.CloseDB()
        End If

        ' Lhcp is always True, so the block that finds or creates the result account always runs.
        Dim Lhcp As Boolean = True
        'ASIENTOS DE APERTURA a 31/12/2011
        Dim Sobran As Boolean = False
        'Grupos 1-5
        Dim gon(9) As Boolean
        'Grupos 1-5
        gon(0) = True : gon(1) = True : gon(2) = True
        ' gon(J) marks the account groups by first digit: 0-5, 8 and 9 are carried account by
        ' account, while 6 and 7 are summed into Total and posted to the result account.
        gon(3) = True : gon(4) = True : gon(5) = True
        gon(6) = False : gon(7) = False
        gon(8) = True : gon(9) = True

        Dim CtaGrPyG As String = ""

        '       Preguntamos Empresa nueva
        If Empresa.Length < 1 Then
            ' With no target company, GrabarComoApertura supplies one based on the source company.
            Empresa = GrabarComoApertura(m, m.Empresa)
        End If
        Dim Fmulti As Boolean = False
        ' "SINCERRAR" sets Fmulti, which later deletes any existing diario A entries in the target
        ' before the new ones are posted.
        If Not IsNothing(m.HiddenData) AndAlso m.HiddenData.ToUpper = "SINCERRAR" Then
            'Preguntamos si carga un multidiario
            Fmulti = True
        End If

        ' The source is recalculated first so that the balances read below are current.
        Recalculo(m.Empresa, "", "")

        ' PlanC2 is the source PLANC and PlanC1 the target PLANC. PlanC2 is walked under a
        ' filter while PlanC1 is used to seek and add, so the walk keeps its position.
        OpenTable(PlanC2, m.Empresa, "PLANC")
        OpenTable(Extra, Empresa, "EXTRA")
        OpenTable(PlanC1, Empresa, "PLANC")

        '      CreaCta para regul. Pyg
        If Lhcp Then
            gon(6) = False
            gon(7) = False
            ' Looks for a level-0 account starting with 129 in the target. If none exists, one is
            ' created from "1290000000" cut to MaxAux characters; with a MaxAux of 8 that gives
            ' "12900000".
            PlanC1.Filter("Cuenta like 129* AND Nivel = 0")
            If PlanC1.RecordCount = 0 Then
                CtaGrPyG = "129" & "0000000"
                CtaGrPyG = Microsoft.VisualBasic.Left(CtaGrPyG, MaxAux)
                PlanC1.AddNew()  '       Anyadimos la cuenta de resultados
                PlanC1.KField(1) = CtaGrPyG
                PlanC1.KField(2) = "PERDIDAS Y GANANCIAS"
                PlanC1.KField(3) = "0"
                PlanC1.Update()
            Else
                CtaGrPyG = PlanC1.KField(1)
            End If
        End If

        Dim i As Integer
        Dim J As Integer = 0
        Dim Cuenta As String
        Do
            ' J runs from 0 to 9, filtering the level-0 source accounts whose code starts with
            ' that digit.
            PlanC2.Filter("Cuenta like " & J & "* AND Nivel = 0")
            PlanC2.MoveFirst()
            While Not PlanC2.Eof
                Cuenta = PlanC2.Fields(1)
                ' Accounts missing from the target plan are created at level "0" with the source
                ' name before any entry references them.
                PlanC1.SeekKey(Cuenta, NSFileControl4.NSFile.SeekEnum.adseekfirsteq)
                If PlanC1.BookMark = 0 Then
                    CrearCuenta(PlanC1, Cuenta, PlanC2.Fields(2), "0")
                End If
                Dim Saldo As Double = 0
                ' The balance adds fields 12 and 13 over indices 0 to 12. For example, 500 and
                ' -200 give 300, posted as Tipo 1 with amount 300; -300 would be posted as Tipo 2
                ' with amount 300.
                For i = 0 To 12
                    Saldo += PlanC2.KField(12, i)
                    Saldo += PlanC2.KField(13, i)
                Next
                If Not gon(J) Then Total += Saldo
                If gon(J) Then
                    ' The result account is never posted by itself. Its balance joins Total so
                    ' that it ends up in the single combined entry.
                    If Trim(Cuenta) = Trim(CtaGrPyG) Then   '       Cuenta de pyg que no toca  87,88,89,
                        Total += Saldo
                    Else
                        If Saldo <> 0 Then
                            Dim Apunte As New ApunteClass
                            ' Sobran is set only by a non-zero carried account. If only groups 6
                            ' and 7 have balances, nothing is posted and the "not closed" message
                            ' is returned.
                            Sobran = True
                            Apunte.Cuenta = Cuenta
                            Apunte.Descripcion = Cta_5XX
                            Apunte.Diario = "A"
                            Apunte.Canal = "000"
                            Apunte.Referencia = Cta_5XX
                            If Saldo > 0 Then
                                Apunte.Tipo = "1"
                                Apunte.Importe = CStr(Saldo)
                            Else
                                Apunte.Tipo = "2"
                                Apunte.Importe = CStr(-Saldo)
                            End If
                            Col_Resultados.Add(Apunte)
                        End If
                    End If
                End If
                PlanC2.MoveNext()
            End While
            J += 1
        Loop Until J = 10

        If Total <> 0 Then

            Dim Apunte As New ApunteClass
            Apunte.Cuenta = CtaGrPyG
            Apunte.Descripcion = Cta_5XX
            Apunte.Diario = "A"
            Apunte.Canal = "000"
            Apunte.Referencia = Cta_5XX
            If Total > 0 Then
                Apunte.Tipo = "1"
                Apunte.Importe = CStr(Total)
            Else
                Apunte.Tipo = "2"
                Apunte.Importe = CStr(-Total)
            End If
            Col_Resultados.Add(Apunte)
            ' Total is cleared after its entry has been queued.
            Total = 0
        End If

        PlanC2.CloseDB()
        CdgosEmp.CloseDB()
        PlanC1.CloseDB()
        Extra.CloseDB()

        If Sobran Then
            ' The entry date is GetValue(1) followed by the last three characters of the target's
            ' GetFInicio value.
            Dim FechaK As String = m.GetValue(1) & Microsoft.VisualBasic.Right(GetFInicio(DatosDir(), Empresa), 3)
            If Fmulti Then

                ' EliminarDiario1 also recalculates the target company before the new asiento is
                ' written.
                EliminarDiario1(Empresa, "A")

            End If

            GrabaAsiento(Empresa, FechaK, m.GetValue(2), Col_Resultados)
            Return "OK Proceso Finalizado"
        Else
            Return "MSG:No se ha efectuado el cierre"
        End If
    End Function

    ''' <summary>
    ''' Builds one diario C entry per level-0 account, in code order, that reverses the account's
    ''' balance. GetValue(0) and GetValue(1) go to GrabaAsiento, and GetValue(2) is the description.
    ''' </summary>
    Public Function Cierre(ByVal m As Menu) As String

        Dim Refer As String = m.GetValue(2)
        Dim Plan As New NSFileControl4.NSFile("", "", False)
        OpenTable(Plan, m.Empresa, "Planc")
        Plan.Filter("NIVEL=0")
        Plan.Sort("Cuenta")

        Dim Dsaldo As Double
        Dim i As Integer
        Dim Col As New Collection
        While Not Plan.Eof
            Dsaldo = 0
            ' This sums indices 0 to 14 of fields 12 and 13, a wider range than the 0 to 12 used
            ' in Apertura.
            For i = 0 To 14
                Dsaldo = Dsaldo + Plan.KField(12, i)
                Dsaldo = Dsaldo + Plan.KField(13, i)
            Next i
            ' Balances that round to zero at two decimals, such as 0.004, produce no entry.
            If RoundD(Dsaldo, 2) <> 0 Then
                Dim Apunte As New ApunteClass
                Apunte.Cuenta = Plan.KField(1)
                Apunte.Descripcion = Refer
                ' The sign is inverted: a balance of 300 becomes Tipo 2 with amount 300 and -300
                ' becomes Tipo 1, so each entry cancels its account.
                If Dsaldo > 0 Then
                    Apunte.Tipo = "2"
                Else
                    Apunte.Tipo = "1"
                    Dsaldo = -Dsaldo
                End If
                Apunte.Importe = CStr(Dsaldo)
                Apunte.Diario = "C"
                Apunte.Canal = "000"
                Apunte.Punteo = ""
                Apunte.Referencia = "Cierre"
                Col.Add(Apunte)
            End If
            Plan.MoveNext()
        End While
        Plan.CloseDB()

        GrabaAsiento(m.Empresa, m.GetValue(0), m.GetValue(1), Col)
        Return "OK Proceso Finalizado"

    End Function

    ''' <summary>
    ''' Runs GrabarPyG twice on the same open table, with the patterns GetValue(3) and GetValue(4)
    ''' and the counterpart account GetValue(5). Each call posts its own asiento, and their results
    ''' are not checked.
    ''' </summary>
    Public Function PerdidasyGanancias(ByVal m As Menu) As String

        Dim PlanC As New NSFileControl4.NSFile("", "", False)
        OpenTable(PlanC, m.Empresa, "Planc")
        Dim Grupo12 As String = m.GetValue(5)
        '      Cuenta+PyG
        GrabarPyG(m, PlanC, m.GetValue(3), Grupo12)
        GrabarPyG(m, PlanC, m.GetValue(4), Grupo12)
        PlanC.CloseDB()

        Return "OK Proceso Finalizado"


    End Function

    ''' <summary>
    ''' The caller owns the table: it is neither opened nor closed here, and the filter set below
    ''' stays in place after return. Each non-zero account yields a pair of entries with equal
    ''' amounts, the account reversed and PYG on the opposite side, so every pair balances.
    ''' </summary>
    Public Function GrabarPyG(ByVal m As Menu, ByVal plan As NSFileControl4.NSFile, ByVal Cuenta As String, ByVal PYG As String) As String

        '       Filtramos la cuenta
        Dim Refer As String = m.GetValue(2)
        ' Cuenta is used as a LIKE pattern, so a value such as 6* selects every level-0 account
        ' starting with 6.
        plan.Filter("CUENTA LIKE " & Cuenta & " AND NIVEL=0")
        plan.Sort("Cuenta")

        Dim Dsaldo As Double
        Dim i As Integer
        Dim Col As New Collection
        While Not plan.Eof
            Dsaldo = 0
            For i = 0 To 14
                Dsaldo = Dsaldo + plan.KField(12, i)
                Dsaldo = Dsaldo + plan.KField(13, i)

            Next i
            If RoundD(Dsaldo, 2) <> 0 Then
                Dim Apunte As New ApunteClass
                Dim Apunte2 As New ApunteClass
                Apunte.Cuenta = plan.KField(1)
                Apunte2.Cuenta = PYG
                Apunte.Descripcion = Refer
                Apunte2.Descripcion = Refer
                ' A positive balance of 300 posts the account as Tipo 2 and PYG as Tipo 1, both
                ' with amount 300; a negative balance flips both Tipos.
                If Dsaldo > 0 Then
                    Apunte.Tipo = "2"
                    Apunte2.Tipo = "1"
                Else
                    Apunte.Tipo = "1"
                    Apunte2.Tipo = "2"
                    Dsaldo = -Dsaldo
                End If
                Apunte.Importe = CStr(Dsaldo)
                Apunte2.Importe = CStr(Dsaldo)
                Apunte.Diario = "B"
                Apunte2.Diario = "B"
                Apunte.Canal = "000"
                Apunte2.Canal = "000"
                Apunte.Punteo = ""
                Apunte2.Punteo = ""
                Apunte.Referencia = "PYG"
                Apunte2.Referencia = "PYG"
                Col.Add(Apunte)
                Col.Add(Apunte2)
            End If
            plan.MoveNext()
        End While

        ' The result of GrabaAsiento is returned to the caller.
        Return GrabaAsiento(m.Empresa, m.GetValue(0), m.GetValue(1), Col)
    End Function

    ''' <summary>
    ''' For each zone from 01 to 99, stores in ZONAS field 3 a six-digit value taken from the first
    ''' EXTRA row whose asiento starts with the zone code, after a descending asiento sort. A
    ''' missing zone row is created, and "000000" is stored when no entry matches.
    ''' </summary>
    Public Function Crea_Zonas(ByVal Empresa As String, Optional ByVal RutaDatos As String = "", Optional ByVal Identificador As String = "") As String

        Dim Extra As New NSFileControl4.NSFile("", "", False)
        Dim Tzona As New NSFileControl4.NSFile("", "", False)
        ' The shared WSDatosDir and ID are saved here and restored in Finally, so a call with
        ' RutaDatos or Identificador leaves the caller's settings unchanged, even on error.
        Dim Auxdir As String = WSDatosDir
        Dim AuxID As String = ID

        Try


            ' RutaDatos is turned into a full path with a trailing separator before it replaces
            ' the data folder.
            If RutaDatos.Trim <> "" Then WSDatosDir = System.IO.Path.GetFullPath(RutaDatos) : If Not WSDatosDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then WSDatosDir &= System.IO.Path.DirectorySeparatorChar
            ' Identificador is used only when no ID is set yet.
            If ID = "" AndAlso Identificador.Trim <> "" Then ID = Identificador.Trim

            OpenTable(Tzona, Empresa, "ZONAS")
            OpenTable(Extra, Empresa, "EXTRA")
            Extra.MoveFirst()
            For Zo As Integer = 1 To 99
                Dim Quezona As String = Format(Zo, "00")
                Extra.Filter("ASIENTO LIKE " & Quezona & "*")
                Extra.MoveFirst()
                Dim Auxiliar As String
                If Extra.RecordCount = 0 Then
                    Auxiliar = "000000"
                Else
                    Extra.Sort("AsientoDESC")
                    Extra.MoveFirst()
                    ' After the descending sort the first row holds the highest asiento. Val
                    ' followed by Format pads it, so "1234" is stored as "001234".
                    Auxiliar = Format(Val(Extra.KField(3)), "000000")
                End If
                Tzona.Filter("zona =" & Quezona)
                Tzona.MoveFirst()
                If Tzona.RecordCount = 0 Then
                    Tzona.AddNew()
                    Tzona.KField(1) = Quezona
                Else
                    Tzona.Edit()
                End If
                Tzona.KField(3) = Auxiliar
                Tzona.Update()
            Next Zo

            Return "OK"

        Catch ex As Exception
            ' Errors come back as text prefixed "ERROR: " instead of an exception.
            Return "ERROR: " & ex.Message
        Finally
            ' Each close has its own Try, so a failure in one cannot skip the other close or the
            ' restore of the shared settings.
            Try
                Extra.CloseDB()
            Catch

            End Try
            Try
                Tzona.CloseDB()
            Catch

            End Try

            WSDatosDir = Auxdir
            ID = AuxID
        End Try

    End Function

    ''' <summary>
    ''' Raises error 50555 when ID is empty, 50500 when the company is missing or outside the data
    ''' folder, and 50501 when its number is unusable. Table names the .nsd file to open.
    ''' </summary>
    Public Sub OpenTable(ByVal NSF As NSFileControl4.NSFile, ByVal Active As String, ByVal Table As String)

        If ID = "" Then Err.Raise(50555, , "ID inexistente") ' Error ID inexistente

        Dim Dum1 As String = Space(2)
        Dim Dum2 As String = Space(4)
        Dim F As Integer = FreeFile()

        Dim Datadir As String

        If Active = "" Or Trim(UCase(Active)) = ".NST" Then Err.Raise(50500, , "La empresa no existe: " & Active)

        Datadir = DatosDir()
        ' A bare name with no backslash is placed under DatosDir, and ".nst" is added when
        ' missing. For example, "EMP1" becomes DatosDir & "EMP1.nst".
        If InStr(Active, "\") = 0 Then Active = Datadir & Active
        If InStr(UCase(Active), ".NST") = 0 Then Active = Active & ".nst"


        ' The company file must exist and resolve inside DatosDir. EmpName is set only after both
        ' checks pass.
        If Not System.IO.File.Exists(Active) OrElse Not EnDirectorioDatos(Active, Datadir) Then Err.Raise(50500, , "La empresa no existe")
        EmpName = Active

        ' The first two bytes of the company file are its number, and that number selects the
        ' table file.
        FileOpen(F, Active, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(F, Dum1, 1, False)
        FileClose(F)

        ' A blank number raises an error. The company file is deleted only when it is empty.
        If Dum1.Trim = "" Then
            If FileLen(Active) = 0 Then System.IO.File.Delete(Active)
            Err.Raise(50501, , "La empresa no tiene numero de empresa") ' Error de sistema
        End If

        ' Numbers are compared as text. For a company numbered "07", the table PLANC opens as
        ' DatosDir & "PLANC07.nsd". A number outside "00" to "99" deletes the company file before
        ' the error is raised.
        If Dum1 < "00" Or Dum1 > "99" Then
            System.IO.File.Delete(Active)
            Err.Raise(50501, , "La empresa no tiene numero de empresa") ' Error de sistema
        End If

        NSF.OpenFile(Datadir & Table & Dum1 & ".nsd", System.Reflection.Assembly.GetExecutingAssembly)

    End Sub

    ''' <summary>
    ''' Both paths are resolved to full paths. A trailing separator is added to the base so that a
    ''' folder such as Datos2 does not pass as Datos. The comparison ignores case, and an empty
    ''' Datadir means the current directory.
    ''' </summary>
    Private Function EnDirectorioDatos(ByVal Ruta As String, ByVal Datadir As String) As Boolean
        Dim Base As String = If(Datadir = "", System.IO.Directory.GetCurrentDirectory(), System.IO.Path.GetFullPath(Datadir))
        If Not Base.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then Base &= System.IO.Path.DirectorySeparatorChar
        Return System.IO.Path.GetFullPath(Ruta).StartsWith(Base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Applies the same checks and side effects as OpenTable, including setting EmpName and
    ''' possibly deleting the company file, but returns the .nsd path instead of opening it.
    ''' </summary>
    Public Function GetDBPath(ByVal Active As String, ByVal Table As String) As String
        If ID = "" Then Err.Raise(50555, , "ID inexistente") ' Error ID inexistente

        Dim Dum1 As String = Space(2)
        Dim Dum2 As String = Space(4)
        Dim F As Integer = FreeFile()

        Dim Datadir As String
        If Active = "" Or Trim(UCase(Active)) = ".NST" Then Err.Raise(50500, , "La empresa no existe: " & Active)

        Datadir = DatosDir()
        If InStr(Active, "\") = 0 Then Active = Datadir & Active
        If InStr(UCase(Active), ".NST") = 0 Then Active = Active & ".nst"

        If Not System.IO.File.Exists(Active) OrElse Not EnDirectorioDatos(Active, Datadir) Then Err.Raise(50500, , "La empresa no existe")
        EmpName = Active

        FileOpen(F, Active, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(F, Dum1, 1, False)
        FileClose(F)

        If Dum1.Trim = "" Then
            If FileLen(Active) = 0 Then System.IO.File.Delete(Active)
            Err.Raise(50501, , "La empresa no tiene numero de empresa") ' Error de sistema
        End If

        If Dum1 < "00" Or Dum1 > "99" Then
            System.IO.File.Delete(Active)
            Err.Raise(50501, , "La empresa no tiene numero de empresa") ' Error de sistema
        End If

        Return Datadir & Table & Dum1 & ".nsd"
    End Function

    Public Function RootDir() As String
        ' When LocalIp is set the root is the application path, otherwise the folder that the
        ' CN_DIR setting (an environment variable) names.
        If LocalIp Then
            Return AppPath & "\"
        Else
            Return Environment.GetEnvironmentVariable("CN_DIR") & "\"
        End If
    End Function

    Public Function DatosComunesDir() As String
        ' The common data folder sits directly under RootDir.
        Return RootDir() & "DatosComunes\"
    End Function

    Public Function DatosElectricasDir() As String
        ' Returns CommonDir unchanged.
        Dim MenuBase As String
        MenuBase = CommonDir()
        Return MenuBase
    End Function
#End Region

End Class
