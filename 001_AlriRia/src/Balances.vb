' Builds a two-sided special balance report (left and right blocks of lines, each with a current
' and an optional prior-year amount) from a binary layout file and the company's account tables.
' DoBalanceEspecial reads the layout into B1 and Formula, then Read_table fills Cant and the
' running Totales per side, and CORREGIR_HABER, SUMAR_FORMULAS, GETTOTALS and optionally
' STRIP_SALDOS finish the amounts in that order. SetData turns the result into tab-separated text
' for NSMenus.Present. State passes through class fields (Cant, Totales, Saldo, Negate,
' Total1/Total2, Debe/Haber), so these steps must run in sequence on one instance.
Imports NSFileControl4

Class Balances
	Public DatosDir As String
	Public ConfigDir As String
	Public Empresa As String
	Public User As String
	Dim Max_Lines As Short
	''' <summary>
	''' Layout text per line: columns 1-3 are the left side (type code, label, extra text) and 4-6
	''' the same for the right side.
	''' </summary>
	Dim B1(,) As String
	Dim Negate As Boolean
	Dim tip As Integer
	Dim Formula(,) As String
	Dim nine As Boolean
	Dim Saldo As Double
	''' <summary>
	''' Amounts per line: 1 and 2 are left current and prior, 3 and 4 are right current and prior.
	''' </summary>
	Dim Cant(,) As Double
	''' <summary>
	''' Running sums by subtotal level 0-9 over the same four amount columns; every posted amount is
	''' added to all levels, and only levels 1-9 are reset when a subtotal line reads them, so level
	''' 0 holds the side's grand total.
	''' </summary>
	Dim Totales(9, 4) As Double
	Dim EntreFechas As Boolean
	Dim Total1 As Double
	Dim Total2 As Double
	Dim Extra As New NSFile("", "", False)
	Dim Extra1 As New NSFile("", "", False)
	Dim Plan As New NSFile("", "", False)
	Dim Plan1 As New NSFile("", "", False)
	Dim Debe(14) As Double
	Dim Haber(14) As Double
	'fechas 
	Dim DesdeFecha As String
	Dim HastaFecha As String
	Dim DesdeFecha9 As String
	Dim HastaFecha9 As String
	Dim mes1 As Integer
	Dim mes2 As Integer
	Dim apert As Integer
	Dim CL1(2) As String
	Dim FechConta As String
	Dim Fech_Ano_Ant As String
	Dim Natural As Integer
	Public Function DoBalanceEspecial(ByVal m As Menu, ByVal EntreFechas1 As Boolean, ByVal BalDir As String) As String
		EntreFechas = EntreFechas1
		Empresa = m.Empresa
		Dim E As String
		Dim fileError As Boolean
		Dim cfiscal As String
		Dim NN As Integer
		Dim NLine As String
		Dim j As Integer
		Dim i As Integer
		Dim k As Integer
		Dim sp As Integer
		Dim T As Integer
		Dim A1 As String
		Dim A11 As String
		' Fiscal opening month, used by get_debe_haber to rotate the monthly buckets.
		Natural = GetTotal("Apertura", DatosDir, Empresa)
		Try
			' Menu values used: 0 layout file name, 1-2 dates or months, 3 comparative flag, 4
			' comparative company, 5 drop-zero-lines flag.
			FileOpen(21, BalDir & m.GetValue(0) & ".nsb", OpenMode.Binary, OpenAccess.Read)
		Catch exc As Exception
			Return "ERROR No se encontraron los Archivos de Balances  '.NSB' "
		End Try
		If EntreFechas Then
			DesdeFecha = m.GetValue(1)
			HastaFecha = m.GetValue(2)
		Else
			mes1 = m.GetValue(1)
			mes2 = m.GetValue(2)
		End If
		cfiscal = m.GetValue(4)
		fileError = m.GetValue(5)
		NN = 0
		i = 0
		j = 0
		k = 0
		sp = 0
		T = 0
		FechConta = "20" & GetTotal("Año", DatosDir, Empresa)
		' Comparative mode needs both the flag and a company; the prior-year date range keeps the
		' day and month and swaps the last two characters for the other company's year, so dates
		' must end in a two-digit year.
		If m.GetValue(3) = "1" And cfiscal <> "" Then
			Dim cfi As String
			cfi = GetTotal("Año", DatosDir, cfiscal)
			nine = True
			Fech_Ano_Ant = "20" & cfi
			If EntreFechas Then
				DesdeFecha9 = Left(DesdeFecha, Len(DesdeFecha) - 2) & cfi
				HastaFecha9 = Left(HastaFecha, Len(HastaFecha) - 2) & cfi
			End If
		End If
		If mes1 <> mes2 Then
			NLine = MES(mes1) & " a " & MES(mes2) & " "
		Else
			NLine = MES(mes1) & " "
		End If
		NLine = NLine & "al " & Now.ToShortDateString & " "
		MainMenu.SharedSubs.OpenTable(Extra, m.Empresa, "EXTRA", DatosDir)
		MainMenu.SharedSubs.OpenTable(Plan, m.Empresa, "PLANC", DatosDir)
		If nine Then
			MainMenu.SharedSubs.OpenTable(Extra1, cfiscal, "EXTRA", DatosDir)
			MainMenu.SharedSubs.OpenTable(Plan1, cfiscal, "PLANC", DatosDir)
		End If
		ReDim Totales(9, 4)
		Dim txt7(6) As String
		ReDim Totales(9, 4)
		CL1(0) = Space(26)
		CL1(1) = Space(20)
		CL1(2) = Space(20)
		' Layout file: three fixed-width headers (26, 20, 20 characters), a Short line count, then
		' the rest of the file as delimited text.
		Seek(21, 1)
		For i = 0 To 2
			FileGet(21, CL1(i))
		Next
		FileGet(21, Max_Lines)
		' Sizes the buffer to every remaining byte so one FileGet reads the whole line text.
		A1 = Space(LOF(21) - Seek(21) + 1)
		FileGet(21, A1)
		FileClose(21)
		ReDim B1(Max_Lines + 2, 8)
		ReDim Formula(2, Max_Lines + 2)
		ReDim Cant(Max_Lines + 2, 4)
		k = 1
		For i = 1 To Max_Lines
			sp = 0
			' Each line has eight fields ending at whichever of tab or CR comes first; fields 4
			' and 8 are the left and right formulas, the other six go to B1 in order.
			For T = 1 To 8
				j = InStr(k, A1, Chr(9))
				NN = InStr(k, A1, Chr(13))
				If NN < j And NN <> 0 Then j = NN
				If j = 0 Then
					A11 = Mid(A1, k)
				Else
					A11 = Mid(A1, k, j - k)
				End If
				Select Case T
					Case 4
						Formula(1, i) = A11
					Case 8
						Formula(2, i) = A11
					Case Else
						sp = sp + 1
						B1(i, sp) = A11
				End Select
				k = j + 1
			Next T
			' When no delimiter is left, j is 0 and k returns to 1, which ends parsing after this
			' line.
			If k = 1 Then Exit For
		Next i
		Read_table(Column:=1, tip:=1)
		Read_table(Column:=2, tip:=4)
		CORREGIR_HABER()
		SUMAR_FORMULAS()
		GETTOTALS()
		If fileError Then STRIP_SALDOS()
		If nine Then
			Extra1.CloseDB()
			Plan1.CloseDB()
		End If
		Extra.CloseDB()
		Plan.CloseDB()
		If nine Then
			E = NSMenus.Present(CL1(0), m.Empresa, NLine, "FALSE", SetData(), "0,0,3,3,0,0,3,3", ConfigDir, User, "", "00")
		Else
			E = NSMenus.Present(CL1(0), m.Empresa, NLine, "FALSE", SetData(), "0,0,3,0,0,3", ConfigDir, User, "", "00")
		End If
		Return E
	End Function
	Sub Read_table(ByVal Column As Integer, ByVal tip As Integer)
		Dim i As Integer
		Dim Subcta As String
		Dim Cuenta(30) As String
		Dim Cla As String
		Dim t1 As Integer
		Dim n1 As Integer
		Dim n2 As Integer
		For i = 1 To Max_Lines
			' Left side uses codes in B1 column 1 with the account in column 2; the right side
			' uses columns 4 and 5.
			Select Case B1(i, tip)
				Case "N"
					Negate = False
					Fill_Xarray(Column:=Column, Linea:=i, Cuenta:=B1(i, tip + 1))
				Case "M"

				Case "F"
					If Len(Formula(Column, i)) = 0 Then
					Else
						' Formula terms are comma-separated: "(X)" splits X's detail accounts by
						' sign, "-X" subtracts X, anything else adds X.
						Cuenta = Split(Formula(Column, i), ",")
						For t1 = 0 To UBound(Cuenta)
							If InStr(Cuenta(t1), "(") Then
								Negate = False
								Subcta = Mid(Trim(Cuenta(t1)), 2)
								Subcta = Left(Subcta, Len(Subcta) - 1)
								fill_Xarray_551(Column:=Column, Linea:=i, Cuenta:=Subcta)
							Else
								Cla = Left(Trim(Cuenta(t1)), 1)
								If Cla = "-" Then
									Negate = True
									Fill_Xarray(Column:=Column, Linea:=i, Cuenta:=Mid(Trim(Cuenta(t1)), 2))
								Else
									Negate = False
									Fill_Xarray(Column:=Column, Linea:=i, Cuenta:=Cuenta(t1))
								End If
							End If
						Next
					End If
				Case "S"

				' Subtotal line: copies the level's running sums (e.g. code "2" reads Totales(2,
				' ...)) and zeroes them so the next "2" line totals only what follows.
				Case "1" To "9"
					If Column = 1 Then
						n1 = 1
						n2 = 2
					Else
						n1 = 3
						n2 = 4
					End If
					Cant(i, n1) = Totales(Val(B1(i, tip)), n1)
					Cant(i, n2) = Totales(Val(B1(i, tip)), n2)
					Totales(Val(B1(i, tip)), n1) = 0
					Totales(Val(B1(i, tip)), n2) = 0
			End Select

		Next i
	End Sub
	Sub Fill_Xarray(ByVal Linea As Integer, ByVal Column As Integer, ByVal Cuenta As String)
		Get_saldos(Linea:=Linea, Cuenta:=Trim(Cuenta), Fi:=1, Column:=Column)
		If nine Then Get_saldos(Linea:=Linea, Cuenta:=Trim(Cuenta), Fi:=9, Column:=Column)
	End Sub
	Sub Get_saldos(ByVal Linea As Integer, ByVal Cuenta As String, ByVal Fi As Integer, ByVal Column As Integer)
		Dim Saldo1 As Double
		Dim Saldo2 As Double
		Dim i As Integer
		Dim n As Integer
		' Target column: current year (Fi 1) goes to 1 or 3, the comparative year (Fi 9) to 2 or
		' 4, depending on side.
		If Fi = 1 And Column = 1 Then n = 1
		If Fi = 1 And Column = 2 Then n = 3
		If Fi = 9 And Column = 1 Then n = 2
		If Fi = 9 And Column = 2 Then n = 4
		Saldo = 0
		If EntreFechas Then
			Saldo = getSaldoPlanEntreFechas(Fi, Cuenta)
		Else
			getanyplan(Fi, Cuenta)
			get_debe_haber(apert, mes1, mes2, Saldo1, Saldo2)
			Saldo = Saldo1 + Saldo2
		End If
		' Negate is set by Read_table before the call and applies to both years of the same term.
		If Negate Then Saldo = -Saldo
		Cant(Linea, n) = Cant(Linea, n) + Saldo
		For i = 0 To 9
			Totales(i, n) = Totales(i, n) + Saldo
		Next i
	End Sub
	Sub fill_Xarray_551(ByVal Linea As Integer, ByVal Column As Integer, ByVal Cuenta As String)
		Cuenta = Trim(Cuenta)
		get_saldos_551(Plan, 1, Linea, Column, Cuenta)
		If nine Then get_saldos_551(Plan1, 9, Linea, Column, Cuenta)
	End Sub
	Sub get_saldos_551(ByVal NSF As NSFile, ByVal fi As Integer, ByVal Linea As Integer, ByVal Column As Integer, ByVal Cuenta As String)
		Dim i As Integer
		Dim n As Integer
		If fi = 1 And Column = 1 Then n = 1
		If fi = 1 And Column = 2 Then n = 3
		If fi = 9 And Column = 1 Then n = 2
		If fi = 9 And Column = 2 Then n = 4
		Saldo = 0
		' Matches every plan account starting with the term (prefix plus wildcard, cut to 10
		' characters).
		NSF.Filter("Cuenta = " & Left(Trim(Cuenta) & "*", 10))
		NSF.MoveFirst()
		Do While Not NSF.Eof
			' Only records whose field 3 is "0" are summed.
			If NSF.KField(3) = "0" Then
				If EntreFechas Then
					Saldo = getSaldoPlanEntreFechas(fi, NSF.KField(1))
				Else
					Saldo = 0
					GetPlanDebeHaber(NSF)
					' A range such as 11 to 2 wraps: months 11-12 plus apert through 2.
					If mes1 > mes2 Then
						For i = mes1 To 12
							Saldo = Saldo + RoundD(Debe(i), 2)
							Saldo = Saldo + RoundD(Haber(i), 2)
						Next
						For i = apert To mes2
							Saldo = Saldo + RoundD(Debe(i), 2)
							Saldo = Saldo + RoundD(Haber(i), 2)
						Next
					Else
						For i = mes1 To mes2
							Saldo = Saldo + RoundD(Debe(i), 2)
							Saldo = Saldo + RoundD(Haber(i), 2)
						Next
					End If
				End If
				' Left side takes only positive balances and right side only negative ones, so one
				' "(X)" term can feed both sides without double counting.
				If Saldo > 0 And Column = 1 Then
					Acumular(Linea, n)
				ElseIf Saldo < 0 And Column = 2 Then
					Acumular(Linea, n)
				End If
			End If
			NSF.MoveNext()
		Loop
	End Sub
	Sub Acumular(ByVal Linea As Integer, ByVal Column1 As Integer)
		Dim i As Integer
		Cant(Linea, Column1) = Cant(Linea, Column1) + Saldo
		For i = 0 To 9
			Totales(i, Column1) = Totales(i, Column1) + Saldo
		Next i
	End Sub
	''' <summary>
	''' Right-side amounts accumulate negative, so flipping the sign shows them positive; this must
	''' run before SUMAR_FORMULAS and GETTOTALS, which read the corrected values.
	''' </summary>
	Sub CORREGIR_HABER()
		Dim t As Integer
		For t = 1 To Max_Lines
			Cant(t, 3) = -Cant(t, 3)
			Cant(t, 4) = -Cant(t, 4)
		Next
		For t = 0 To 9
			Totales(t, 3) = -Totales(t, 3)
			Totales(t, 4) = -Totales(t, 4)
		Next
	End Sub
	''' <summary>
	''' Evaluates "S" lines from signed formulas over other lines' labels, writing negative results
	''' as 0.
	''' </summary>
	Sub SUMAR_FORMULAS()
		Dim Op_Add As Boolean = True
		Dim Subctanea As Boolean
		Dim sing(0) As Boolean
		Dim p As Integer, Cnta(0) As String
		Dim a As Double
		Dim b As Double
		Dim ca As Integer
		Dim cb As Integer
		Dim j As Integer
		Dim i As Integer
		Dim c As Integer
		Dim t As Integer
		For i = 1 To Max_Lines
			For j = 1 To 2
				If j = 1 Then
					p = 1
					ca = 1
					cb = 2
				Else
					p = 4
					ca = 3
					cb = 4
				End If
				If B1(i, p) = "S" Then
					a = 0
					b = 0
					If (Trim(Formula(j, i)) <> "") AndAlso (Asc(Formula(j, i)) <> 0) Then
						separate2(Formula(j, i), Cnta, sing, c)
						For t = 1 To c
							Subctanea = False
							' A "[X]" term is stripped to X and contributes only when the running
							' result for that column is already nonzero.
							If InStr(Cnta(t), "[") <> 0 Then
								Subctanea = True
								Cnta(t) = Mid(Cnta(t), InStr(Cnta(t), "[") + 1)
								Cnta(t) = Left(Cnta(t), InStr(Cnta(t), "]") - 1)
							End If
							FIND_DATA(t, Cnta)
							If Subctanea Then
								If a = 0 Then Total1 = 0
								If b = 0 Then Total2 = 0
							End If
							' sing(t) is True when term t was preceded by "-": for "A + B - C"
							' separate2 gives False, False, True and a = A + B - C.
							Select Case sing(t)
								Case False
									a = a + Total1
									b = b + Total2
								Case Op_Add
									a = a - Total1
									b = b - Total2
								Case Else

							End Select
						Next
					End If
					If a > 0 Then
						Cant(i, ca) = a
					Else
						Cant(i, ca) = 0
					End If
					If b > 0 Then
						Cant(i, cb) = b
					Else
						Cant(i, cb) = 0
					End If
				End If
			Next
		Next
	End Sub
	''' <summary>
	''' Looks up the first left-side line whose label contains the term, then the right side if
	''' none; the result lands in Total1/Total2 as current and prior amounts.
	''' </summary>
	Sub FIND_DATA(ByVal yy As Integer, ByVal Cuenta() As String)
		Dim beta1 As Integer
		Dim beta2 As Integer
		Dim beta3 As Integer
		Dim alfa1 As Boolean
		Dim i As Integer
		alfa1 = False
		Total1 = 0
		Total2 = 0
		For i = 1 To Max_Lines
			If InStr(B1(i, 2), Cuenta(yy)) Then
				alfa1 = True
				Select Case B1(i, 1)
					' Computed lines give their own amounts; other codes stop the search with
					' zeros.
					Case "F", "S", "1" To "9"
						Total1 = Cant(i, 1)
						Total2 = Cant(i, 2)
						Exit For
					' Header line: sums the lines below until one with non-blank text indented no
					' deeper than the header; blank lines are included.
					Case "T"
						beta1 = Len(B1(i, 2)) - Len(LTrim(B1(i, 2)))
						For beta2 = i + 1 To Max_Lines
							beta3 = Len(LTrim(B1(beta2, 2)))
							If beta3 <> 0 Then
								If Len(B1(beta2, 2)) - beta3 <= beta1 Then GoTo 1000
							End If
							Total1 = Total1 + Cant(beta2, 1)
							Total2 = Total2 + Cant(beta2, 2)
						Next
						Exit For
					Case Else
						Exit For
				End Select
			End If
		Next i
1000:	If Not alfa1 Then
			For i = 1 To Max_Lines
				If InStr(B1(i, 5), Cuenta(yy)) Then
					alfa1 = True
					Select Case B1(i, 4)
						Case "F", "S", "1" To "9"
							Total1 = Cant(i, 3)
							Total2 = Cant(i, 4)
							Exit Sub
						Case "T"
							beta1 = Len(B1(i, 5)) - Len(LTrim(B1(i, 5)))
							For beta2 = i + 1 To Max_Lines
								beta3 = Len(LTrim(B1(beta2, 5)))
								If beta3 <> 0 Then
									If Len(B1(beta2, 5)) - beta3 <= beta1 Then GoTo 1001
								End If
								Total1 = Total1 + Cant(beta2, 3)
								Total2 = Total2 + Cant(beta2, 4)
							Next
							Exit Sub
						Case Else
							Exit For
					End Select
				End If
			Next
		End If
1001:
	End Sub
	''' <summary>
	''' Header row, then one row per line; column count (8 comparative, 6 otherwise) must match the
	''' format string passed to Present.
	''' </summary>
	Function SetData() As String
		Dim T As Integer
		Dim txtdbl(4) As String
		Dim t0 As String
		t0 = vbTab
		Dim Aa As New System.Text.StringBuilder
		If nine Then
			Aa.Append(t0 & CL1(1) & t0 & FechConta & t0 & Fech_Ano_Ant & t0 & t0 & CL1(2) & t0 & FechConta & t0 & Fech_Ano_Ant & vbCrLf)
		Else
			Aa.Append(t0 & CL1(1) & t0 & FechConta & t0 & t0 & CL1(2) & t0 & FechConta & vbCrLf)
		End If
		For T = 1 To Max_Lines
			txtdbl(1) = NSFormat(Cant(T, 1), "###,###,##0.00")
			txtdbl(2) = NSFormat(Cant(T, 2), "###,###,##0.00")
			txtdbl(3) = NSFormat(Cant(T, 3), "###,###,##0.00")
			txtdbl(4) = NSFormat(Cant(T, 4), "###,###,##0.00")
			If nine Then
				Aa.Append(B1(T, 2) & t0 & B1(T, 3) & t0 & txtdbl(1) & t0 & txtdbl(2) & _
						  t0 & B1(T, 5) & t0 & B1(T, 6) & t0 & txtdbl(3) & t0 & txtdbl(4) & vbCrLf)
			Else
				Aa.Append(B1(T, 2) & t0 & B1(T, 3) & t0 & txtdbl(1) & t0 _
						  & B1(T, 5) & t0 & B1(T, 6) & t0 & txtdbl(3) & vbCrLf)
			End If
		Next
		Return Aa.ToString
	End Function
	''' <summary>
	''' Compacts each side independently, dropping lines whose two amounts are both zero except "D"
	''' and "G" lines, then blanks the leftover rows and sets Max_Lines to the longer side.
	''' </summary>
	Sub STRIP_SALDOS()
		Dim T As Integer
		Dim po1 As Integer
		Dim po2 As Integer
		po1 = 0
		po2 = 0
		For T = 1 To Max_Lines
			If B1(T, 1) = "D" Or B1(T, 1) = "G" Then
				po1 = po1 + 1
				B1(po1, 1) = B1(T, 1)
				B1(po1, 2) = B1(T, 2)
				B1(po1, 3) = B1(T, 3)
				Cant(po1, 1) = Cant(T, 1)
				Cant(po1, 2) = Cant(T, 2)
			Else
				If Cant(T, 1) = 0 And Cant(T, 2) = 0 Then
				Else
					po1 = po1 + 1
					B1(po1, 1) = B1(T, 1)
					B1(po1, 2) = B1(T, 2)
					B1(po1, 3) = B1(T, 3)
					Cant(po1, 1) = Cant(T, 1)
					Cant(po1, 2) = Cant(T, 2)
				End If
			End If
			If B1(T, 4) = "D" Or B1(T, 4) = "G" Then
				po2 = po2 + 1
				B1(po2, 4) = B1(T, 4)
				B1(po2, 5) = B1(T, 5)
				B1(po2, 6) = B1(T, 6)
				Cant(po2, 3) = Cant(T, 3)
				Cant(po2, 4) = Cant(T, 4)
			Else
				If Cant(T, 3) = 0 And Cant(T, 4) = 0 Then
				Else
					po2 = po2 + 1
					B1(po2, 4) = B1(T, 4)
					B1(po2, 5) = B1(T, 5)
					B1(po2, 6) = B1(T, 6)
					Cant(po2, 3) = Cant(T, 3)
					Cant(po2, 4) = Cant(T, 4)
				End If
			End If
		Next T
		For T = po1 + 1 To Max_Lines
			B1(T, 1) = ""
			B1(T, 2) = ""
			B1(T, 3) = ""
			Cant(T, 1) = 0
			Cant(T, 2) = 0
		Next
		For T = po2 + 1 To Max_Lines
			B1(T, 4) = ""
			B1(T, 5) = ""
			B1(T, 6) = ""
			Cant(T, 3) = 0
			Cant(T, 4) = 0
		Next
		If po1 > po2 Then
			Max_Lines = po1
		Else
			Max_Lines = po2
		End If
	End Sub
	''' <summary>
	''' Balances the two sides: a "D" line shows the gap on the side that is smaller, and "G" lines
	''' show the side's grand total.
	''' </summary>
	Sub GETTOTALS()
		Dim u1A As Double
		Dim u2A As Double
		Dim u1Dif As Double
		Dim u2Dif As Double
		' Example: left 1000, right 1200 gives u1 = -200, so the left "D" shows 200, the right "D"
		' shows 0, and a left "G" after the "D" shows 1200.
		Dim u1 As Double = Totales(0, 1) - Totales(0, 3)
		Dim u2 As Double = Totales(0, 2) - Totales(0, 4)
		If u1 > 0 Then
			u1Dif = 0
			u1A = u1
		Else
			u1A = 0
			u1Dif = -u1
		End If
		If u2 > 0 Then
			u2Dif = 0
			u2A = u2
		Else
			u2A = 0
			u2Dif = -u2
		End If
		Dim t As Integer
		For t = 1 To Max_Lines
			If B1(t, 1) = "G" Then
				Cant(t, 1) = Totales(0, 1)
				Cant(t, 2) = Totales(0, 2)
			End If
			If B1(t, 1) = "D" Then
				Cant(t, 1) = u1Dif
				Cant(t, 2) = u2Dif
				' Raising the left total to the right one only affects "G" lines below the "D"
				' line, so layout order matters.
				If u1 < 0 Then Totales(0, 1) = Totales(0, 3)
				If u2 < 0 Then Totales(0, 2) = Totales(0, 4)
			End If
			If B1(t, 4) = "G" Then
				Cant(t, 3) = Totales(0, 3)
				Cant(t, 4) = Totales(0, 4)
			End If
			If B1(t, 4) = "D" Then
				Cant(t, 3) = u1A
				Cant(t, 4) = u2A
				If u1 > 0 Then Totales(0, 3) = Totales(0, 1)
				If u2 > 0 Then Totales(0, 4) = Totales(0, 2)
			End If
		Next
	End Sub
	''' <summary>
	''' Splits a "+"/"-" expression into Cuenta(1..cn) and sets SIGNO(k) for the operator before
	''' term k; SIGNO(1) stays False so the first term is added.
	''' </summary>
	Private Sub separate2(ByVal Campo As String, ByRef Cuenta() As String, ByRef SIGNO() As Boolean, ByRef cn As Integer)
		Dim i As String
		Dim ant As Integer
		Dim ant1 As Integer
		Dim ant2 As Integer
		cn = 0
		ant = 1
		Do
			' SIGNO(cn + 2) records the operator after term cn + 1, which is the sign of the next
			' term.
			ReDim Preserve SIGNO(cn + 2)
			ant1 = InStr(ant, Campo, "-")
			ant2 = InStr(ant, Campo, "+")
			If ant2 = 0 Then
				SIGNO(cn + 2) = True
			Else
				If ant1 > ant2 Or (ant1 = 0) Then
					ant1 = ant2
					SIGNO(cn + 2) = False
				Else
					SIGNO(cn + 2) = True
				End If
			End If
			If ant1 = 0 Then
				i = Mid(Campo, ant)
				i = RTrim(LTrim(i))
				If i = "" Then
					Exit Do
				Else

					cn = cn + 1
					ReDim Preserve Cuenta(cn)
					Cuenta(cn) = RTrim(i)
					Exit Sub
				End If
			Else
				cn = cn + 1
				ReDim Preserve Cuenta(cn)
				Cuenta(cn) = LTrim(RTrim(Mid(Campo, ant, ant1 - ant)))
				ant = ant1 + 1
			End If
		Loop
	End Sub
	Sub getanyplan(ByVal FI As Integer, ByVal Cuenta As String)
		If FI = 9 Then
			GetPlan(Plan1, Cuenta)
		Else
			GetPlan(Plan, Cuenta)
		End If
	End Sub
	Sub GetPlan(ByVal NsPlan As NSFile, ByVal Cuenta As String)
		NsPlan.Index = 1
		NsPlan.SeekKey(Cuenta, NSFile.SeekEnum.adseekfirsteq)
		GetPlanDebeHaber(NsPlan)
	End Sub
	Sub GetPlanDebeHaber(ByVal NSF As NSFile)
		Dim i As Integer
		' A zero bookmark means no record was positioned, so the buckets are zeroed rather than
		' left from the previous account.
		If NSF.Bookmark <> 0 Then
			For i = 0 To 14
				Debe(i) = NSF.KField(12, i)
				Haber(i) = NSF.KField(13, i)
			Next i
		Else
			For i = 0 To 14
				Debe(i) = 0.0#
				Haber(i) = 0.0#
			Next i
		End If
	End Sub
	''' <summary>
	''' Sums Importe of movements in the date range for accounts starting with the term, using the
	''' comparative table and dates when FI is 9; an empty account yields 0.
	''' </summary>
	Public Function getSaldoPlanEntreFechas(ByVal FI As Integer, ByVal Cuenta As String) As Double
		Dim C1 As String
		If Len(Trim(Cuenta)) = 0 Then
			getSaldoPlanEntreFechas = 0
			Exit Function
		End If
		C1 = Left(Trim(Cuenta) & "*", 10)
		If FI = 9 Then
			Extra1.Filter("Cuenta like " & C1 & " and Fecha => " & DesdeFecha9 & " And Fecha <= " & HastaFecha9)
			getSaldoPlanEntreFechas = Extra1.sum("Importe")
		Else
			Extra.Filter("Cuenta like " & C1 & " and Fecha => " & DesdeFecha & " And Fecha <= " & HastaFecha)
			getSaldoPlanEntreFechas = Extra.sum("Importe")
		End If
	End Function
	Sub get_debe_haber(ByVal apert As Integer, ByVal mes1 As Integer, ByVal Mes2 As Integer, ByRef DebAct As Double, ByRef HabAct As Double)
		Dim aa As Integer
		Dim i As Integer
		DebAct = 0
		HabAct = 0
		' With a fiscal year not starting in month 1, buckets are rotated so index 1 is the
		' opening month; indexes 0, 13 and 14 keep their place.
		If Natural > 1 Then
			Dim Debe1(14) As Double
			Dim Haber1(14) As Double
			Dim mes11 As Integer
			Dim mes121 As Integer
			Debe1(0) = Debe(0)
			Haber1(0) = Haber(0)
			Debe1(13) = Debe(13)
			Haber1(13) = Haber(13)
			Debe1(14) = Debe(14)
			Haber1(14) = Haber(14)
			' Example: Natural 4 maps index 1 to month 4 and index 10 to month 1.
			aa = Natural - 1
			For i = 1 To 12
				aa = aa + 1
				If aa = 13 Then aa = 1
				Debe1(i) = Debe(aa)
				Haber1(i) = Haber(aa)
			Next i
			If mes1 = 0 Or mes1 > 12 Then
				mes11 = mes1
			Else
				' Converts a calendar month to the rotated index: with Natural 4, month 4 gives
				' 13, wrapped to 1, and month 1 gives 10.
				mes11 = 13 - Natural + mes1
				If mes11 > 12 Then mes11 = mes11 - 12
			End If
			If Mes2 = 0 Or Mes2 > 12 Then
				mes121 = Mes2
			Else
				mes121 = 13 - Natural + Mes2
				If mes121 > 12 Then mes121 = mes121 - 12
			End If
			For i = mes11 To mes121
				DebAct = DebAct + Debe1(i)
				HabAct = HabAct + Haber1(i)
			Next i
		Else
			For i = mes1 To Mes2
				DebAct = DebAct + RoundD(Debe(i), 2)
				HabAct = HabAct + RoundD(Haber(i), 2)
			Next i
		End If
	End Sub
End Class
