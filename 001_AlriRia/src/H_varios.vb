' Maintains a company's cost-centre account table (Costo/COSTO). It sets the lengths of the
' account levels, creates, retitles and deletes accounts, and rebuilds the account totals from the
' analytical entries in ANALI. Each public routine reads the user's input from a Menu's values or
' caption and returns a status string (OK, ERROR, NUEVO, EDITAR) or an HTML page from DoHTML or
' Present. The level configuration is a string saved under NIVELESCOSTO: positions 1-5 hold the
' lengths of levels 1-5 and positions 6-7 the length of auxiliary (level 0) accounts. Option
' Strict Off lets Menu values and KField strings be assigned to Integer and Double slots directly.
Option Strict Off
Option Explicit On

Imports NSFileControl4
Imports System.io
Imports AlriRia.MainMenu
Imports System.Text

Partial Friend Class H_varios
	
    Public LocalIp As Boolean
	Public VBADir As String
	''' <summary>
	''' Folder handed to OpenTable for every table opened in this class.
	''' </summary>
	Public DatosDir As String
	''' <summary>
	''' Handed to DoHTML and Present when a result page is built.
	''' </summary>
	Public ConfigDir As String
	''' <summary>
	''' Company key used when PutTotal saves the level string, while the tables are opened with
	''' m.Empresa.
	''' </summary>
	Public Empresa As String
	Public ErrHoja As String
	Public ErrRow As Integer
	Public errCol As Integer
	Public MaxLines As Integer
	Dim HojaCalc As Syncfusion.XlsIO.IWorksheet
	Public User As String
	Public ERRData As String
	
    Private ArrayAnalitica() As Arreglo_Analitica
    Private ArrayPlanc() As Arreglo_Planc
    Private ArrayExtra() As Arreglo_Extra


    ''' <summary>
    ''' Validates new level lengths taken from Menu values 1-6. It refuses any change while ANALI
    ''' holds entries whose account length differs from the new auxiliary length, listing those
    ''' entries instead. Otherwise it saves the string and restructures the Costo table.
    ''' </summary>
    Function PersonalizaCentrosDeCosto(ByVal m As Menu) As String

        Dim Salida As String
        Dim Cadena As String = ""
        Dim acom As Integer = 0
        Dim jj As Integer
        Dim d(6) As Integer
        Dim nFile As NSFile
        Dim F As StringBuilder
        Dim cambie As Boolean

        Try

            ' Value 9 is the confirmation box; nothing is read or written unless it is checked.
            If m.GetValue(9) <> "1" Then
                Return "Debe marcar la casilla acometer"
            End If

            ' Values 1-6 are concatenated into Cadena and converted into d(1..6). For 1,3,0,0,0,5,
            ' Cadena is "130005". A two-digit sixth value such as 10 gives "1300010", so the
            ' auxiliary length lands in positions 6-7 as CorrigeCentrosDeCosto reads it.
            jj = 1
            Do
                ' ======================= control de sumar niveles
                Cadena = Cadena & m.GetValue(jj)
                d(jj) = m.GetValue(jj)
                If jj = 6 Then
                    ' acom is the new auxiliary account length that every existing analytical
                    ' account must already have.
                    acom = Val(d(jj))
                End If
                jj = jj + 1
            Loop Until jj > 6

            ' cambie stays True only if no analytical entry would conflict with the new auxiliary
            ' length.
            cambie = True
            nFile = New NSFile("", "", False)

            OpenTable(nFile, m.Empresa, "ANALI", DatosDir)

            F = New Text.StringBuilder
            nFile.MoveFirst()
            Dim keys As String
            keys = "cuenta analítica+Fecha"
            ' Sorting groups the conflict listing by account and then by date.
            nFile.Sort(keys)
            Do Until nFile.Eof
                ' Entries with a blank analytical account are skipped and never block the change.
                If Len(Trim(nFile.KField(19))) > 0 Then
                    If Len(Trim(nFile.KField(19))) <> acom Then
                        cambie = False
                        F.Append(Trim(nFile.KField(19)) & vbTab)
                        F.Append(nFile.KField(6) & vbTab)
                        F.Append(Trim(nFile.KField(4)) & vbTab)
                        F.Append(Trim(nFile.KField(3)) & vbTab)
                        F.Append(nFile.KField(1) & vbCr)
                        cambie = False
                    End If
                End If

                nFile.MoveNext(True)
            Loop

            nFile.CloseDB()

            If cambie = True Then

                ' The checks run in order and the first failure is returned. Level 1 and the
                ' auxiliary length must be non-zero, every used level must be shorter than the
                ' auxiliary length, and level k may be used only if level k-1 is used and not
                ' longer.
                If d(1) = 0 Then
                    Return "ERROR El Primer Nivel debe ser mayor a cero"

                ElseIf d(6) = 0 Then
                    Return "ERROR El último Nivel debe ser mayor a cero"

                ElseIf (d(1) > 0 And (d(1) >= d(6))) Or (d(2) > 0 And d(2) >= d(6)) Or (d(3) > 0 And d(3) >= d(6)) Or (d(4) > 0 And d(4) >= d(6)) Or (d(5) > 0 And d(5) >= d(6)) Then
                    Return "ERROR Los niveles de mayor tienen que ser menor al nivel de Cuentas Auxiliares"

                ElseIf (d(2) > 0 And (d(2) < d(1))) Or (d(2) > 0 And d(1) = 0) Then
                    Return "ERROR El Segúndo nivel no puede ser menor que el primer nivel"

                ElseIf (d(3) > 0 And (d(3) < d(2))) Or (d(3) > 0 And d(2) = 0) Then
                    Return "ERROR El Tercer nivel no puede ser menor que el Segúndo nivel"

                ElseIf (d(4) > 0 And (d(4) < d(3))) Or (d(4) > 0 And d(3) = 0) Then
                    Return "ERROR El Cuarto nivel no puede ser menor que el Tercer nivel"

                ElseIf (d(5) > 0 And (d(5) < d(4))) Or (d(5) > 0 And d(4) = 0) Then
                    Return "ERROR El Quinto nivel no puede ser menor que el Cuarto nivel"

                End If

                ' The string is stored before CorrigeCentrosDeCosto rebuilds the accounts with the
                ' same Cadena.
                PutTotal("NIVELESCOSTO", Cadena, Empresa)
                CorrigeCentrosDeCosto(Cadena, m)
                Return "OK"
            Else
                ' Builds a warning page listing each conflicting entry's account, amount,
                ' description, entry number and date.
                Salida = DoHTML("No se puede cambiar el Centro de Costos!", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Importe,Descripción,Asiento,Fecha", F.ToString, "0,3,0,0,0", ConfigDir, "exclamacion.png", False, True, 0, "00")
            End If

        Catch ex As Exception
            ' Any exception is reported as the returned status text rather than rethrown.
            Return ex.Message
        End Try

        Return Salida

    End Function
    ''' <summary>
    ''' Moves every Costo account to the level whose length matches its code and deletes accounts
    ''' that match no level. It then creates any missing parent accounts for each auxiliary account.
    ''' It always returns "NUEVO".
    ''' </summary>
    Function CorrigeCentrosDeCosto(ByVal cadena As String, ByVal m As Menu) As String
        Dim niveles(5) As Integer
        Dim ii, kk, xcta, xniv As Integer
        Dim cont As Boolean
        Dim nFile As NSFileControl4.NSFile
        Dim Cuenta, tx, ass_padre As String
        Dim nn As Integer
        Dim cta() As String
        Dim tit() As String
        Dim niv() As String

        For ii = 1 To 5
            ' The "0" prefix turns a blank position into 0, meaning that level is unused.
            niveles(ii) = CType(("0" & Mid(cadena, ii, 1)), Integer)

        Next
        ' ------------para la cuentas sin nivel (queda al final)
        niveles(0) = CType("0" & Mid(cadena, 6, 2).Trim, Integer)
        ' ---------------------------------------------------------
        kk = 0
        nFile = New NSFile("", "", False)
        OpenTable(nFile, m.Empresa, "Costo", DatosDir)
        nFile.Sort("cuenta")
        nFile.MoveFirst()
        For ii = 1 To nFile.RecordCount

            Cuenta = Trim(nFile.KField(1))
            tx = Trim(nFile.KField(2))
            Try
                ' A level field that is not a number from 0 to 5 throws, and xniv becomes -1, so
                ' that record is always re-evaluated.
                xniv = niveles(CType("0" & nFile.KField(3).Trim, Integer))
            Catch ex As Exception
                xniv = -1
            End Try

            cont = False
            If xniv <> Cuenta.Length Then
                ' ----------------------- si no coinciden los digitos
                ' ---------------------------- ver el nivel 
                For xcta = 0 To 5
                    ' Every level whose length equals the code length is written in turn, so the
                    ' last matching index from 0 to 5 wins.
                    If niveles(xcta) = Cuenta.Length Then
                        nFile.Edit()
                        nFile.KField(3) = CType(xcta, String)
                        nFile.Update()
                        cont = True
                    End If
                    ' ----------------------------------------------------------- buscar el nivel correcto
                Next
                If (cont = False) Then
                    ' The record is deleted only when no level length fits its code.
                    If nFile.BookMark > 0 Then
                        nFile.Delete(nFile.BookMark, False)
                        kk = kk + 1
                    End If

                End If
            End If
            nFile.MoveNext(True)
        Next
        ' The surviving rows are copied into 1-based arrays first, so the parent-creation pass
        ' below reads a fixed list while CrearCuentaCosto adds records to the same table.
        nn = nFile.RecordCount
        ReDim Preserve cta(nn)
        ReDim Preserve tit(nn)
        ReDim Preserve niv(nn)

        nFile.MoveFirst()
        For ii = 1 To nn
            cta(ii) = Trim(nFile.KField(1))
            tit(ii) = Trim(nFile.KField(2))
            niv(ii) = Trim(nFile.KField(3))
            nFile.MoveNext(True)
        Next
        For ii = 1 To nn
            Cuenta = cta(ii)
            tx = tit(ii)
            ' Only auxiliary (level 0) accounts spawn parents. For levels 1,3 and code "12345",
            ' "1" is created at level 1 and "123" at level 2, if absent.
            If niv(ii) = "0" Then
                For ll = 1 To 5
                    If niveles(ll) > 0 Then
                        ass_padre = Microsoft.VisualBasic.Left(Cuenta, niveles(ll))
                        CrearCuentaCosto(nFile, ass_padre, "Cuenta sin Título", CStr(ll))
                    End If
                Next
            End If
        Next
        nFile.CloseDB()
        Return "NUEVO"
    End Function
    ''' <summary>
    ''' Adds an account with the given title and level only when SeekKey returns 0 for its code; an
    ''' existing account is left unchanged.
    ''' </summary>
    Function CrearCuentaCosto(ByVal nsf As NSFile, ByVal Cuenta As String, ByVal Titulo As String, ByVal Nivel As String) As String
        '---------------------------------------------------------------------------------------------------------------------------
        If nsf.SeekKey(Cuenta) = 0 Then
            nsf.AddNew()
            nsf.KField(1) = Cuenta
            nsf.KField(2) = Titulo
            nsf.KField(3) = Nivel
            nsf.Update()
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Creates an auxiliary account from the "Cuenta Auxiliar" and "Titulo" values, then creates
    ''' each missing parent prefix titled "Cuenta sin Título". For a levels string of "1300005",
    ''' account "12345" adds "1" at level 1 and "123" at level 2.
    ''' </summary>
    Public Function Nueva_Cuenta(ByVal m As Menu) As String
        Dim nFile As NSFile
        Dim Salida As String

        Dim nivelC As String = GetTotal2("NivelesCosto", "")
        ' The levels string is read here as level 3 at position 1, level 2 at 2, level 1 at 3 and
        ' the auxiliary length at positions 6-7.
        Dim niv1 = Mid(nivelC, 3, 1)
        Dim niv2 = Mid(nivelC, 2, 1)
        Dim niv3 = Mid(nivelC, 1, 1)
        Dim niv9 = Mid(nivelC, 6, 2)       ' cuentas sin definir nivel

        Dim Cuenta, cuenta1 As String

        Cuenta = m.GetValue("Cuenta Auxiliar")
        cuenta1 = Cuenta
        Dim Titulo = m.GetValue("Titulo")
        ' A blank title is replaced, so no account is stored without a title.
        If Trim(m.GetValue("Titulo")) = "" Then Titulo = "Cuenta sin Título"

        Salida = "NUEVO"
        ' The code must have exactly the configured auxiliary length before the table is touched.
        If Len(Cuenta) <> CType(niv9, Integer) Then
            Salida = "ERROR La Cuenta Auxiliar debe tener exactamente " & niv9 & " Dígitos"
            Return Salida
        End If

        nFile = New NSFile("", "", False)
        OpenTable(nFile, m.Empresa, "Costo", DatosDir)

        nFile.SeekKey(Cuenta)

        ' A BookMark of 0 after SeekKey means the code was not found, so only a new code proceeds.
        If CType(nFile.BookMark, Integer) = 0 Then
            CrearCuenta(nFile, Cuenta, Titulo, "0")
            ' Parents created here always get the placeholder title, never the user's title.
            Titulo = "Cuenta sin Título"
            If niv3 <> "0" Then
                cuenta1 = Microsoft.VisualBasic.Left(Cuenta, CType(niv3, Integer))
                If nFile.SeekKey(cuenta1) = 0 Then
                    CrearCuenta(nFile, cuenta1, Titulo, "1")
                End If
            End If

            If niv2 <> "0" Then
                cuenta1 = Microsoft.VisualBasic.Left(Cuenta, CType(niv2, Integer))
                nFile.SeekKey(cuenta1)
                If CType(nFile.BookMark, Integer) = 0 Then
                    CrearCuenta(nFile, cuenta1, Titulo, "2")
                End If
            End If

            If niv1 <> "0" Then
                cuenta1 = Microsoft.VisualBasic.Left(Cuenta, CType(niv1, Integer))
                nFile.SeekKey(cuenta1)
                If CType(nFile.BookMark, Integer) = 0 Then
                    CrearCuenta(nFile, cuenta1, Titulo, "3")
                End If
            End If

            Salida = "NUEVO"
        Else
            Salida = "ERROR La cuenta "
            ' The error names the existing account and includes its title when it has one.
            Salida = CType(IIf(Len(Trim(nFile.KField(2))) > 0, Salida & nFile.KField(1) & " ya existe como " & Trim(nFile.KField(2)), Salida & nFile.KField(1) & " ya existe en el Centro de Costo"), String)
        End If
        nFile.CloseDB()

        Return (Salida)

    End Function
    ''' <summary>
    ''' Replaces the title of the account named at the start of the menu caption. The code is the
    ''' text before the first space; with no space, InStr gives 0 and the looked-up code is empty.
    ''' </summary>
    Public Function Editar_Cuenta(ByVal m As Menu) As String
        Dim nFile As NSFileControl4.NSFile
        nFile = New NSFileControl4.NSFile("", "", False)
        Dim Cuenta, Titulo As String
        Dim Salida As String

        OpenTable(nFile, m.Empresa, "COSTO", DatosDir)

        Cuenta = Trim(Microsoft.VisualBasic.Left(m.Caption, InStr(m.Caption, " ")))
        Titulo = m.GetValue("Nuevo Titulo")
        Salida = "EDITAR"

        nFile.SeekKey(Cuenta)

        If CType(nFile.BookMark, Integer) = 0 Then
            Salida = "ERROR La cuenta " & Cuenta & " no existe"

        Else
            nFile.Edit()
            nFile.KField(2) = Titulo
            nFile.Update()
        End If

        nFile.CloseDB()

        Return Salida

    End Function
    ''' <summary>
    ''' Sets the analytical-control flag (field 6) in PLANC on the caption's account and on every
    ''' account whose code starts with it. It returns a table of the affected accounts with Si or
    ''' No.
    ''' </summary>
    Public Function Controla_analitica(ByVal m As Menu) As String
        Dim nFile As NSFile
        Dim Cuenta As String
        Dim Control As String
        Dim Salida As String
        Dim I As Integer

        nFile = New NSFile("", "", False)
        OpenTable(nFile, m.Empresa, "PLANC", DatosDir)

        Cuenta = Trim(Microsoft.VisualBasic.Left(m.Caption, InStr(m.Caption, " ")))
        Control = m.GetValue("Controla Analìtica")
        Salida = "EDITAR"
        I = 0

        nFile.SeekKey(Cuenta)

        If nFile.BookMark = 0 Then
            Salida = "ERROR La cuenta " & Cuenta & " no existe"

        Else
            Dim SB As New StringBuilder
            nFile.MoveFirst()
            Do Until nFile.Eof
                ' Prefix match: for Cuenta "11", codes such as "11", "1101" and "110203" are all
                ' updated.
                If Trim(Microsoft.VisualBasic.Left(nFile.KField(1), Len(Cuenta))) = Cuenta Then
                    nFile.Edit()
                    nFile.KField(6) = Control
                    nFile.Update()

                    SB.Append(nFile.KField(1) & vbTab)
                    SB.Append(nFile.KField(2) & vbTab)
                    If Control = "1" Then
                        SB.Append("Si" & vbCr)
                    Else
                        SB.Append("No" & vbCr)
                    End If
                End If
                I = I + 1
                nFile.MoveNext(True)
            Loop

            nFile.CloseDB()
            If I > 0 Then
                Salida = Present("Control de Cuentas Analítica ", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Centro Costo,*", SB.ToString, "0,0,0", ConfigDir, User, "", "00")
                Return Salida
            End If
        End If

        Return Salida

    End Function
    ''' <summary>
    ''' Deletes a cost-centre account only after confirmation and only if no ANALI entry uses the
    ''' first 10 characters of its code. Otherwise it returns a page listing those entries.
    ''' </summary>
    Function Borrar_Cuenta(ByVal m As Menu) As String

        Dim Salida As String
        Dim cta As String

        cta = Trim(m.GetValue(1))

        If m.GetValue(2) <> "1" Then
            Return "ERROR Debe marcar la casilla 'Seguro de dar de baja?'"
        End If

        Dim rowIndex As Integer

        Dim nFile As NSFile
        Dim nAna As NSFile
        nFile = New NSFile("", "", False)
        nAna = New NSFile("", "", False)
        OpenTable(nAna, m.Empresa, "ANALI", DatosDir)
        nAna.Filter("cuenta analítica = " & Microsoft.VisualBasic.Left(cta, 10), 0, 2000000000, "", "")
        If nAna.RecordCount > 0 Then
            Dim DT As New StringBuilder
            For rowIndex = 1 To nAna.RecordCount
                ' The account is shown only on the first row; later rows put a non-breaking space
                ' in that cell.
                If rowIndex = 1 Then
                    DT.Append(Trim(nAna.KField(19)) & vbTab)
                Else
                    DT.Append(ChrW(160) & vbTab)
                End If
                DT.Append(nAna.KField(6) & vbTab)
                DT.Append(Trim(nAna.KField(4)) & vbTab)
                DT.Append(Trim(nAna.KField(3)) & vbTab)
                DT.Append(nAna.KField(1) & vbCr)
                nAna.MoveNext(True)
            Next
            nAna.CloseDB()
            Salida = DoHTML("Esta Cuenta ya tiene movimientos, y NO puede ser eliminada", m.Empresa, Date.Today.ToShortDateString, "Cuenta,Importe,Descripción,Asiento,Fecha", DT.ToString, "0,3,0,0,0", ConfigDir, "exclamacion.png", False, True, 0, "00")
            Return Salida
        End If
        OpenTable(nFile, m.Empresa, "Costo", DatosDir)


        ' The same 10-character, trimmed code is used for the lookup, so it matches what the
        ' movement check searched.
        nFile.SeekKey(Trim(Microsoft.VisualBasic.Left(cta, 10)))

        If CType(nFile.BookMark, Integer) > 0 Then
            nFile.Delete(nFile.BookMark, False)

        End If

        nAna.CloseDB()
        nFile.CloseDB()
        Return "OK Cuenta eliminada"

    End Function

    ''' <summary>
    ''' Rebuilds the COSTO totals from ANALI after ZeroPlan(nFile). Entries are read in account
    ''' order and accumulated in AnaCtas, and each completed account is handed to RecalUpdatePlan.
    ''' </summary>
    Function RecalculaCentrosDeCosto(ByVal m As Menu) As String

        If m.GetValue(0) <> "1" Then
            Return "ERROR Debe marcar confirmar"
        End If

        Dim nFile As NSFile
        nFile = New NSFile("", "", False)
        OpenTable(nFile, m.Empresa, "COSTO", DatosDir)
        ZeroPlan(nFile)

        Dim nfileA As NSFile
        nfileA = New NSFile("", "", False)

        OpenTable(nfileA, m.Empresa, "ANALI", DatosDir)

        Dim Anterior As String
        ' Row 0 collects entries whose field 5 is "1" and row 1 all others. There are 15 columns:
        ' 0 for type A, 13 for B, 14 for C, and 1-12 for the rest.
        Dim AnaCtas(1, 14) As Double
        Dim columna As Integer
        nfileA.Sort("Cuenta Analítica")
        With nfileA
            .MoveFirst()
            Anterior = .KField(19)
            Do Until .Eof
                ' Control break: when the account changes, the totals gathered so far are passed
                ' to RecalUpdatePlan under the previous account.
                If Anterior <> .KField(19) Then
                    RecalUpdatePlan(nFile, AnaCtas, Anterior)
                    Anterior = .KField(19)
                End If
                Select Case .KField(8)
                    Case Is = "A"
                        columna = 0
                    Case Is = "B"
                        columna = 13
                    Case Is = "C"
                        columna = 14
                    Case Else
                        Try
                            ' Other entries use characters 4-5 of field 1 as the column. For a
                            ' value like "15/03/2024" this gives column 3.
                            columna = CType(Mid(.KField(1), 4, 2), Integer)
                        Catch
                            nfileA.CloseDB()
                            nFile.CloseDB()
                            ' Both tables are closed before the error is raised, so the abort
                            ' leaves neither open.
                            Err.Raise(50555, , "Hay apuntes erroneos...efectuar una auditoria")
                        End Try
                End Select

                If .KField(5) = "1" Then
                    AnaCtas(0, columna) += .KField(6)
                Else
                    AnaCtas(1, columna) += .KField(6)
                End If
                .MoveNext(True)
            Loop
        End With

        ' Flushes the last account, which no account change in the loop ever triggers.
        RecalUpdatePlan(nFile, AnaCtas, Anterior)

        nfileA.CloseDB()

        nFile.CloseDB()
        Return ("OK El Recálculo se completó con éxito")

    End Function
    ''' <summary>
    ''' Recomputes COSTO totals in memory. Fields 12 and 13 (15 slots each) of every account are
    ''' cleared, ANALI amounts are summed per account and column, the sums are written back, and
    ''' CorrigeMayorCentroCostos is called for every account above level 0.
    ''' </summary>
    Function RecalculaCentrosDeCostoXXX(ByVal m As Menu) As String

        Dim nFvb, nFile As NSFile
        nFvb = New NSFile("", "", False)
        nFile = New NSFile("", "", False)

        '---------------------------------------------------------------------------
        '   Recorrer el archivo de analiticas y acumular por centros en una matriz
        '   luego corregir el mayor de cada cuenta 
        '----------------------------------------------------------------------------
        Dim ctaS() As String
        Dim NivS() As String
        Dim AnaCtas(,) As Double
        Dim SumCtas(,) As Double
        Dim colum, kk, ii, ctot As Integer

        OpenTable(nFvb, m.Empresa, "ANALI", DatosDir)

        nFvb.Sort("Cuenta Analítica")
        nFvb.MoveFirst()

        OpenTable(nFile, m.Empresa, "COSTO", DatosDir)
        nFile.Sort("cuenta")
        ctot = nFile.RecordCount
        ' The arrays are 1-based, matching kk; slot 0 of ctaS stays Nothing, so IndexOf on a
        ' trimmed code never returns 0.
        ReDim ctaS(ctot)
        ReDim NivS(ctot)
        ReDim AnaCtas(14, ctot)
        ReDim SumCtas(14, ctot)
        kk = 1
        nFile.MoveFirst()
        Do While nFile.Eof = False
            ctaS(kk) = Trim(nFile.KField(1))
            NivS(kk) = nFile.KField(3)
            nFile.Edit()
            For jj = 12 To 13
                For ii = 0 To 14
                    If nFile.KField(jj, ii) <> "0" Then
                        nFile.KField(jj, ii) = "0"
                    End If
                Next
            Next
            nFile.Update()
            kk += 1
            nFile.MoveNext(True)
        Loop
        Do Until nFvb.Eof
            ' The column defaults to characters 4-5 of field 1. It is overridden only for letters
            ' above "9" in string order, where A, B and C pick 0, 13 and 14.
            colum = CType(Mid(nFvb.KField(1), 4, 2), Integer)
            Dim cta1 = Trim(nFvb.KField(19))
            ' Amounts come from field 13, whereas RecalculaCentrosDeCosto sums field 6.
            Dim imp = CType(nFvb.KField(13), Double)
            Dim tipo = (nFvb.KField(8)).ToUpper
            Select Case tipo
                Case Is > "9"
                    Select Case tipo
                        Case Is = "A"
                            colum = 0
                        Case Is = "B"
                            colum = 13
                        Case Is = "C"
                            colum = 14
                    End Select
            End Select
            Dim DeH = nFvb.KField(5)

            ' Entries whose account is not in COSTO are skipped.
            ii = Array.IndexOf(ctaS, cta1)
            If ii > -1 Then
                If DeH = "1" Then
                    ' Field 5 = "1" amounts go to AnaCtas and later to field 12; all others go to
                    ' SumCtas and field 13.
                    AnaCtas(colum, ii) += imp
                Else
                    SumCtas(colum, ii) += imp
                End If
            End If
            nFvb.MoveNext(True)
        Loop

        nFile.MoveFirst()
        ' Write-back assumes the table is still in the same "cuenta" order and count as when ctaS
        ' was filled, so record jj receives the totals of ctaS(jj).
        For jj = 1 To ctot

            nFile.Edit()
            For i = 0 To 14
                nFile.KField(12, i) = CType(AnaCtas(i, jj), String)
                nFile.KField(13, i) = CType(SumCtas(i, jj), String)
            Next
            nFile.Update()
            nFile.MoveNext(True)
        Next

        For i = 1 To ctot
            ' Only accounts above level 0 are passed on, with the whole code list and count.
            If NivS(i) <> "0" Then
                CorrigeMayorCentroCostos(ctaS(i), nFile, ctot, ctaS)
            End If
        Next

        nFile.CloseDB()
        nFvb.CloseDB()

        Return "OK Centro de Costos Recalculado "

    End Function


End Class
