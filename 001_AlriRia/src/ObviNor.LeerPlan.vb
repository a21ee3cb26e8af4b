Imports System.Text
Imports System.Xml
Imports AlriRia.Main1
Imports NSFileControl4

Partial Friend Class ObviNor

	Private Function GrabaDatos(ByVal m As Menu) As String
		Dim cta As NSFile = New NSFile(String.Empty, String.Empty, False)
		Dim dgl As NSFile = New NSFile(String.Empty, String.Empty, False)
		Dim planc As NSFile = New NSFile(String.Empty, String.Empty, False)
		Dim NewC As Boolean = False
		Dim ctaName As String
		Dim Num As String = ""
		Dim i As Int32 = 1

		Try
			dgl.OpenFile(GlobalDataDir("") & "DATGL00.NSD", System.Reflection.Assembly.GetExecutingAssembly)
			dgl.MoveFirst()
			OpenTable(cta, m.Empresa, "datos")
			OpenTable(planc, m.Empresa, "Planc")

			If m.Count > 19 Then NewC = True
			If NewC Then
				'hay grilla
				ctaName = m.GetValue(dgl.FieldName(1))
				dgl.SeekKey(ctaName)
				If dgl.BookMark = 0 Then dgl.AddNew() Else dgl.Edit()
				For i = 1 To 61
					Select Case i
						Case 1 To 9, 13 To 23, 26 To 31, 59 To 61
							dgl.Fields(i) = m.GetValue(dgl.FieldName(i))
						Case Else
					End Select
				Next

				dgl.Update()

				Num = m.HiddenData
				cta.Filter("CUENTA =" & m.HiddenData)
				cta.MoveFirst()
				If cta.RecordCount <> 0 Then
					Do While Not cta.Eof
						cta.Edit()
						cta.Fields(3) = m.GetValue(dgl.FieldName(1))
						cta.Fields(4) = m.GetValue(dgl.FieldName(5))
						cta.Fields(5) = m.GetValue(dgl.FieldName(13))
						cta.Fields(6) = m.GetValue(dgl.FieldName(14))
						cta.Fields(7) = m.GetValue(dgl.FieldName(15))
						cta.Fields(9) = m.GetValue(dgl.FieldName(17))
						cta.Fields(10) = m.GetValue(dgl.FieldName(18))
						cta.Fields(11) = m.GetValue(dgl.FieldName(19))
						cta.Fields(12) = m.GetValue(dgl.FieldName(21))
						cta.Fields(13) = m.GetValue(dgl.FieldName(26))
						cta.Fields(14) = m.GetValue(dgl.FieldName(27))
						cta.Fields(19) = m.GetValue(dgl.FieldName(30))
						cta.Fields(8) = m.GetValue(dgl.FieldName(16))
						cta.Fields(15) = m.GetValue(dgl.FieldName(28))
						cta.Fields(16) = m.GetValue(dgl.FieldName(29))
						cta.Fields(17) = m.GetValue(dgl.FieldName(22))
						cta.Fields(18) = m.GetValue(dgl.FieldName(23))

						cta.Update()

						cta.MoveNext(True)
					Loop
				End If

				Num = m.HiddenData
				planc.Filter("CUENTA =" & Num)
				planc.MoveFirst()
				If planc.RecordCount <> 0 Then
					planc.Edit()
					planc.KField(14, 0) = ctaName.Trim
					planc.Update()
				End If
			Else
				'Es un Menu Simple
				Num = m.GetValue(cta.FieldName(1))
				ctaName = m.GetValue(cta.FieldName(3))

				i = 1
				cta.SeekKey(Num)
				If cta.BookMark = 0 Then cta.AddNew() Else cta.Edit()
				For i = 1 To 19
					cta.Fields(i) = m.GetValue(cta.FieldName(i))
				Next

				cta.Update()

				planc.Filter("CUENTA =" & Num)
				planc.MoveFirst()
				If planc.RecordCount <> 0 Then
					planc.Edit()
					planc.KField(14, 0) = ctaName
					planc.Update()
				End If
				If m.GetValue(cta.FieldName(3)) <> "" Then
					ctaName = m.GetValue(cta.FieldName(3))
					dgl.SeekKey(ctaName)
					If dgl.BookMark = 0 Then dgl.AddNew() Else dgl.Edit()
					dgl.Fields(2) = m.GetValue(cta.FieldName(2))
					dgl.Fields(1) = m.GetValue(cta.FieldName(3))
					dgl.Fields(5) = m.GetValue(cta.FieldName(4))
					dgl.Fields(13) = m.GetValue(cta.FieldName(5))
					dgl.Fields(14) = m.GetValue(cta.FieldName(6))
					dgl.Fields(15) = m.GetValue(cta.FieldName(7))
					dgl.Fields(17) = m.GetValue(cta.FieldName(9))
					dgl.Fields(18) = m.GetValue(cta.FieldName(10))
					dgl.Fields(19) = m.GetValue(cta.FieldName(11))
					dgl.Fields(21) = m.GetValue(cta.FieldName(12))
					dgl.Fields(26) = m.GetValue(cta.FieldName(13))
					dgl.Fields(27) = m.GetValue(cta.FieldName(14))
					dgl.Fields(30) = m.GetValue(cta.FieldName(19))

					dgl.Fields(16) = m.GetValue(cta.FieldName(8))
					dgl.Fields(28) = m.GetValue(cta.FieldName(15))
					dgl.Fields(29) = m.GetValue(cta.FieldName(16))
					dgl.Fields(22) = m.GetValue(cta.FieldName(17))
					dgl.Fields(23) = m.GetValue(cta.FieldName(18))

					dgl.Update()
				End If
			End If


		Catch ex As Exception
			Return "ERROR " & ex.Message
		Finally
			cta.CloseDB()
			dgl.CloseDB()
			planc.CloseDB()

		End Try

		Return "OK"
	End Function

	Private Function GrabaConfigHTML(ByVal strXML As String) As String
		Dim nfich As Int32
		Dim NomFich As String

		NomFich = ConfigDir() & "HTMConfig.xml"

		Try
			nfich = FreeFile()
			Microsoft.VisualBasic.FileOpen(nfich, NomFich, OpenMode.Output)
			FileClose(nfich)
			FileOpen(nfich, NomFich, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
			FilePut(nfich, strXML, 1)
			FileClose(nfich)
		Catch
			Return "No fue posible grabar el archivo '" & NomFich & "' debe informar este incidente al servicio técnico"
		End Try

		Return "OK"
	End Function

	Private Function LeerExtracto1(ByVal Rdr As XmlTextReader) As String
		Dim Emp As String = ""
		Dim Cta As String = ""
		Dim DesdeFecha As String = ""
		Dim HastaFecha As String = ""
		Dim SQL As String = ""
		Dim Order As String = ""
		Dim x As Int32

		Do While Rdr.Read
			If Rdr.NodeType = XmlNodeType.Element Then
				Select Case Rdr.Name.ToUpper
					Case "EMPRESA"
						Rdr.Read()
						Emp = getEmp(Rdr)
					Case "CUENTA"
						Rdr.Read()
						Cta = Trim(Rdr.Value)
					Case "DESDEFECHA"
						Rdr.Read()
						DesdeFecha = Trim(Rdr.Value)
					Case "HASTAFECHA"
						Rdr.Read()
						HastaFecha = Trim(Rdr.Value)
					Case Else
				End Select
			End If
		Loop


		Dim strXML As New System.Text.StringBuilder
		Dim An As NSFile = New NSFile(String.Empty, String.Empty, False)

		Try
			OpenTable(An, Emp, "EXTRA")

			If DesdeFecha <> "" Then
				DesdeFecha = " AND FECHA => " & DesdeFecha
			End If
			If HastaFecha <> "" Then
				HastaFecha = " AND FECHA <= " & HastaFecha
			End If

			SQL = "CUENTA = " & Cta & DesdeFecha & HastaFecha
			Order = "FECHA+ASIENTO"

			With An
				.Filter(SQL)
				.Sort(Order)
				.MoveFirst()
				Do While Not .Eof
					strXML.Append(.Fields(1))
					For x = 2 To 25
						strXML.Append(vbTab & .Fields(x).Trim)
					Next
					strXML.Append(vbCrLf)
					.MoveNext(True)
				Loop
			End With
		Catch ex As Exception
			An.CloseDB()
			Return "ERROR: " & ex.Message
		End Try

		An.CloseDB()

		Return strXML.ToString.Replace(vbNullChar, "")

	End Function

	Private Function LeerAnaliticaPorEnlaceOld(ByVal Enlace As String) As String
		Dim Analiti As NSFile = New NSFile(String.Empty, String.Empty, False)

		Dim strXML As New StringBuilder
		Dim ExistenReg As Boolean = False
		Dim Titulo As String = ""

		Try
			OpenTable(Analiti, EmpName, "ANALI")
			With Analiti
				.Filter("ANALITICA=" & Enlace)
				.MoveFirst()
				Do While Not .Eof
					strXML.Append(.KField(19).Trim & vbTab & .KField(4).Trim & vbTab & .KField(6).Trim & vbCrLf)
					Titulo = .KField(1) & " - " & .KField(3) & " - " & .KField(2)
					ExistenReg = True
					.MoveNext(True)
				Loop
			End With
		Catch ex As Exception
			Analiti.CloseDB()
			Return "ERROR " & ex.Message
		End Try

		Analiti.CloseDB()

		If Not ExistenReg Then
			Return NSMenus.DoHTML("Analitica", EmpName, Titulo, "Analitica", "SIN DATOS", "0", ConfigDir(), "", False, True, 0, "00")
		Else
			Return NSMenus.DoHTML("Analitica", EmpName, Titulo, "Analitica,Descripción,Importe", strXML.ToString, "36,0,3", ConfigDir(), "", False, True, 0, "00")
		End If

	End Function

	Private Function LeerLibroIVA(ByVal Rdr As XmlTextReader) As String
		Dim Emp As String = ""
		Dim SRTC As String = ""
		Dim DesdeFecha As String = ""
		Dim HastaFecha As String = ""
		Dim FiltroFecha As String = ""
		Dim OrderFecha As String = ""
		Dim SQL As String = ""
		Dim x As Int32

		Do While Rdr.Read
			If Rdr.NodeType = XmlNodeType.Element Then
				Select Case UCase(Rdr.Name)
					Case "EMPRESA"
						Rdr.Read()
						Emp = getEmp(Rdr)
					Case "SRTC"
						Rdr.Read()
						SRTC = Trim(Rdr.Value)
					Case "DESDEFECHA"
						Rdr.Read()
						DesdeFecha = Trim(Rdr.Value)
					Case "HASTAFECHA"
						Rdr.Read()
						HastaFecha = Trim(Rdr.Value)
					Case "FECHACONTABLE"
						Rdr.Read()
						FiltroFecha = Trim(Rdr.Value)
					Case Else
				End Select
			End If
		Loop


		Dim strXML As New System.Text.StringBuilder
		Dim An As NSFile = New NSFile(String.Empty, String.Empty, False)

		Try
			OpenTable(An, Emp, "IVA01")
			If FiltroFecha = "TRUE" Then 'Filtrar por Fecha Contable...
				SQL = "FECHA CONTABLE =>" & DesdeFecha & " AND FECHA CONTABLE <=" & HastaFecha & " AND S/R/T/C =" & SRTC.ToUpper
				OrderFecha = "FECHA CONTABLE"
			Else 'Fecha Factura
				SQL = "FECHA FACTURA =>" & DesdeFecha & " AND FECHA FACTURA <=" & HastaFecha & " AND S/R/T/C =" & SRTC.ToUpper
				OrderFecha = "FECHA FACTURA"
			End If

			With An
				.Filter(SQL)
				.Sort(OrderFecha)
				.MoveFirst()
				Do While Not .Eof
					strXML.Append(.Fields(1))
					For x = 2 To .FieldCount
						strXML.Append(vbTab & .Fields(x).Trim)
					Next
					strXML.Append(vbCrLf)
					.MoveNext(True)
				Loop
			End With
		Catch ex As Exception
			An.CloseDB()
			Return "ERROR: " & ex.Message
		End Try

		An.CloseDB()

		Return strXML.ToString

	End Function

	Private Function LeerCuenta(ByVal Rdr As XmlTextReader) As String
		Dim Emp As String = ""
		Dim Cta As String = ""
		Dim Plan As String = "PLANC"
		Dim Dhs As String = ""
		Dim Desde As String = ""
		Dim Hasta As String = ""
		Dim result As String

		Do While Rdr.Read
			If Rdr.NodeType = XmlNodeType.Element Then
				Select Case UCase(Rdr.Name)
					Case "EMPRESA"
						Rdr.Read()
						Emp = getEmp(Rdr)
					Case "CUENTA"
						Rdr.Read()
						Cta = Trim(Rdr.Value)
					Case "PLAN"
						Rdr.Read()
						Plan = Trim(Rdr.Value)
					Case "DHS"
						Rdr.Read()
						Dhs = Trim(Rdr.Value)
					Case "DESDE"
						Rdr.Read()
						Desde = Trim(Rdr.Value)
					Case "HASTA"
						Rdr.Read()
						Hasta = Trim(Rdr.Value)
					Case Else
				End Select
			End If
		Loop

		Dim strXML As New System.Text.StringBuilder
		Dim planc As NSFile = New NSFile(String.Empty, String.Empty, False)

		'run the plan
		Dim DHS2 As Double()
		Dim DhsCuenta As Double()
		Dim x As Integer

		OpenTable(planc, Emp, Plan)

		If Cta.IndexOf("*") > -1 Then
			ReDim DHS2(3)
			planc.Filter("CUENTA LIKE " & Cta)
			With planc
				.MoveFirst()
				Do While Not .Eof
					DhsCuenta = GetDHS(planc, CInt(Desde), CInt(Hasta), GetTotal("APERTURA", Emp))
					For x = 0 To 3
						DHS2(x) += DhsCuenta(x)
					Next
					.MoveNext(True)
				Loop
			End With
		Else
			If planc.SeekKey(Cta) = 0 Then
				planc.CloseDB()
				Return "ERROR: La cuenta no existe"
			End If
			DHS2 = GetDHS(planc, CInt(Desde), CInt(Hasta), GetTotal("APERTURA", Emp))
		End If

		planc.CloseDB()

		'devolvemos el resultado DHS
		Select Case Dhs.ToUpper
			Case "D"
				result = DHS2(0)
			Case "H"
				result = DHS2(1)
			Case "S"
				result = Main1.RoundD(DHS2(0) + DHS2(1), 2)
			Case Else
				result = "ERROR: Tipo no correcto (DHS)"
		End Select

		Return result

	End Function

	Private Function LeerPlan(ByVal RDR As XmlTextReader) As String
		Dim Emp As String = ""
		Dim Cta As String = ""
		Dim Plan As String = "PLANC"
		Dim result As String
		Dim x As Short
		Dim Acumulado As Double

		Do While RDR.Read
			If RDR.NodeType = XmlNodeType.Element Then
				Select Case UCase(RDR.Name)
					Case "EMPRESA"
						RDR.Read()
						Emp = getEmp(RDR)
					Case "CUENTA"
						RDR.Read()
						Cta = Trim(RDR.Value)
					Case "PLAN"
						RDR.Read()
						Plan = Trim(RDR.Value)
					Case Else
				End Select
			End If
		Loop


		Dim strXML As New System.Text.StringBuilder
		Dim planc As NSFile = New NSFile(String.Empty, String.Empty, False)

		'run the plan
		OpenTable(planc, Emp, Plan)

		If planc.SeekKey(Cta) <> 0 Then
			strXML.Append("<?xml version=""1.0"" standalone=""yes"" ?>" + vbCrLf)
			strXML.Append("<DATOS Tipo='0,7,7,7,7' Ancho='15,12,12,12,12' Fields='Periodo,Debe,Haber,SaldoMes,Acumulado' >" + vbCrLf)
			For x = 0 To 14
				Dim Debe As Double
				Dim Haber As Double
				Dim Saldo As Double

				Debe = planc.KField(12, x)
				Haber = planc.KField(13, x)
				Saldo = Debe + Haber
				Acumulado = Acumulado + Debe + Haber

				strXML.Append("<Mes>" + vbCrLf)
				strXML.Append("<Periodo>" & Encode(MES(x)) & "</Periodo>")
				strXML.Append("<Debe>" + NSFormat(Debe, "###,###,##0.00") + "</Debe>")
				strXML.Append("<Haber>" + NSFormat(Haber, "###,###,##0.00") + "</Haber>" + vbCrLf)
				strXML.Append("<SaldoMes>" + NSFormat(Saldo, "###,###,##0.00") + "</SaldoMes>" + vbCrLf)
				If Plan = "COSTO" Then
					If Saldo <> 0 Then
						strXML.Append("<Acumulado>" + NSFormat(Acumulado, "###,###,##0.00") + "</Acumulado>" + vbCrLf)
					Else
						strXML.Append("<Acumulado>" + NSFormat(0, "###,###,##0.00") + "</Acumulado>" + vbCrLf)
					End If
				Else
					strXML.Append("<Acumulado>" + NSFormat(Acumulado, "###,###,##0.00") + "</Acumulado>" + vbCrLf)
				End If
				strXML.Append("</Mes>" + vbCrLf)
			Next
			strXML.Append("</DATOS>" & vbCrLf)

			planc.CloseDB()
			result = strXML.ToString
		Else
			planc.CloseDB()
			result = ""
		End If

		Return result

	End Function

End Class
