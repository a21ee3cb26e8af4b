Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Web.HttpContext
Imports CCDIR
Imports NSFileControl4
Imports NSPVariosApp

Partial Public Class CNSII
	Public Function AsignaId(IDCONTROLACTUAL As String) As String
		Dim IdNuevo As String
		IDU += 1
		If IDU = 9999 Then
			IDU = 0
		End If
		IdNuevo = Format(Now, "MMddHHmmssfff") & Format(IDU, "0000")
		Return IdNuevo
	End Function
	Public Sub AsignaTiposiva()
		Dim fiv As IV = New IV With {
			.Descripcion = ""
		}
		Dim ArchivoIV = LgVarios.ArchivoTiposdeiva(Empresa, DatosDir, ConfigDir)
		Dim NFiva As Integer = FreeFile()
		FileOpen(NFiva, ArchivoIV, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.Shared, Len(fiv))
		Dim Reg As Integer = Nothing
		Dim I As Integer
		If Reg < 1 Then
			Try
				Try
					For I = 1 To 300
						FileGet(NFiva, fiv, I)
						ClavesOpTiposIVAIGIC(I) = Replace(fiv.ClaveOp2, Chr(0), " ")
						ClavesOp2TiposIVAIGIC(I) = Replace(fiv.ClaveOp, Chr(0), " ")
					Next
				Catch ex As Exception
					Dim J As Integer = 0
					Reg = 1
					For J = I To 300
						ClavesOpTiposIVAIGIC(J) = "  "
						ClavesOp2TiposIVAIGIC(J) = "  "
					Next
				End Try
				Exit Sub
			Catch ex As Exception
				Exit Sub
			Finally
				FileClose(NFiva)
			End Try
		End If
	End Sub
	Public Function BorrarParaSubirComoA1(Nif As String, IDSII As String, NSerie As String, NumFact As String, LibroReg As String, TCom As String) As String
		Dim NFs As NSFile = New NSFile("", "")
		Dim NFd As NSFile = New NSFile("", "")
		Dim strFiltro As String
		Dim lRegistros As Integer
		Dim Existe As Boolean
		strFiltro = ""
		lRegistros = 0
		Existe = False
		MainMenu.SharedSubs.OpenTable(NFs, Empresa, "NSSII", DatosDir)
		Try
			MainMenu.SharedSubs.OpenTable(NFd, Empresa, "IVA01", DatosDir)
		Catch
			NFs.CloseDB()
			Throw
		End Try
		strFiltro = "NUMERO FACTURA =" & NumFact & " AND TIPO COMUNICACION =" & TCom
		If Nif <> "" Then
			strFiltro &= " AND NIF=" & Nif
		End If
		If Trim(LibroReg) <> "" Then
			strFiltro &= " AND LIBRO REGISTRO =" & LibroReg
		End If
		If Trim(NSerie) <> "" Then
			strFiltro &= " AND SERIE FACTURA LIKE *" & NSerie & "*"
		End If
		Try
			NFs.Filter(strFiltro)
			NFs.MoveFirst()
			If NFs.RecordCount <> 0 Then
				Existe = False
				lRegistros = NFs.RecordCount
				NFs.Delete(-1)
			Else
				strFiltro = "NUMERO FACTURA =" & NumFact
				If Trim(Nif) <> "" Then
					strFiltro &= " AND NIF =" & Nif
				End If
				If Trim(NSerie) <> "" Then
					strFiltro &= " AND SERIE FACTURA LIKE *" & NSerie & "*"
				End If
				NFs.Filter(strFiltro)
				NFs.MoveFirst()
				If NFs.RecordCount <> 0 Then
					lRegistros = NFs.RecordCount
					Existe = False
					NFs.Delete(-1)
				Else
					Existe = True
				End If

			End If
			If Existe = False AndAlso Trim(IDSII) <> "" Then
				If Nif = "" Then
					strFiltro = "ID SII = " & IDSII
				Else
					strFiltro = "n.i.f. =" & Nif & " and ID SII = " & IDSII
				End If
				NFd.Filter(strFiltro)
				While Not NFd.Eof
					NFd.Edit()
					NFd.KField(38) = ""
					NFd.Update()
					NFd.MoveNext()
				End While

			End If

		Catch ex As Exception
		Finally
			NFs.CloseDB()
			NFd.CloseDB()

		End Try
		Return ""
	End Function
	Public Function cCDbl(Valor As String) As Double

		If Valor = "" Then
			cCDbl = 0
		Else
			If Valor.IndexOf("E") > -1 Then
				cCDbl = 0
			Else
				Dim PuntoPos As Integer = InStr(Valor, ".")
				Dim DecSepPos As Integer = InStr(Valor, DecimalSep)
				If DecSepPos <> PuntoPos AndAlso PuntoPos > 0 Then
					If DecSepPos > 0 Then
						If DecSepPos > PuntoPos Then
							Valor = Valor.Replace(".", "")
						Else
							Valor = Valor.Replace(DecimalSep, "")
							Valor = Valor.Replace(".", DecimalSep)
						End If
					Else
						Valor = Valor.Replace(".", DecimalSep)
					End If

				End If
				Try
					cCDbl = CDbl(Valor)
				Catch ex As Exception
					cCDbl = 0
				End Try
			End If
		End If

	End Function


	Public Function ConsultarHisto(Filtro As String) As String
		Dim N As NSFile = New NSFile("", "")
		Dim sb As StringBuilder = New StringBuilder

		MainMenu.SharedSubs.OpenTable(N, Empresa, "NSSII", DatosDir)
		Try
			N.Filter("ID =" & Filtro)
			N.MoveFirst()
			If N.RecordCount <> 0 Then
				While Not N.Eof
					If Trim(N.KField(96)) <> "" Then
						sb.Append(N.KField(96).Trim() & vbCrLf)
					End If
					N.MoveNext()
				End While
			End If
		Catch ex As Exception
			sb.Clear()
			sb.Append(ex.Message)
		Finally
			N.CloseDB()
		End Try

		Return sb.ToString()
	End Function
	Public Function DBLtoSTR(Valor As Double) As String
		Return Replace(Valor.ToString, ",", ".")
	End Function
	Public Function DecimalSep() As String
		Return Mid(1.1, 2, 1)
	End Function
	Public Function IsGoodNIF(NIF As String) As Boolean
		Return m_ComprobarNif(NIF)
	End Function

	Private Function m_ComprobarNif(Nif As String) As Boolean

		' Comprueba que el valor introducido es un no nulo y válido NIF
		' quedando localizada esta funcionalidad en un solo punto.
		' También convierte a mayúsculas.


		Nif = m_CleanNIF(Nif)
		m_ComprobarNif = False

		'se comprueba primero si tiene las 8 letras 'ES' previas, en caso de ser así se eliminan.
		If Len(Nif) >= 8 Then
			If Left$(Nif, 2) = "ES" Then
				Nif = Mid$(Nif, 3)
			End If
			Select Case Left$(Nif, 2)
				Case "AT", "BE", "BG", "CY", "CZ", "DE", "DK", "EE", "EL", "FI", "FR", "GB", "HU", "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL", "PT", "RO", "SE", "SI", "SK"
					m_ComprobarNif = True
				Case Else

					If Left$(Nif, 2) = "ES" Then
						Nif = Mid$(Nif, 3)
					End If
					Select Case Asc(Left$(Nif, 1))
						Case Asc("0"), Asc("1"), Asc("2"), Asc("3"), Asc("4"), Asc("5"), Asc("6"), Asc("7"), Asc("8"), Asc("9")
							If Len(Nif) = 9 Then
								m_ComprobarNif = CheckDig(Nif)
							End If
						Case Asc("X"), Asc("Y"), Asc("Z")
							m_ComprobarNif = CheckDig(Asc(Left$(Nif, 1)) - Asc("X") & Mid$(Nif, 2))
							If Not m_ComprobarNif Then m_ComprobarNif = CheckDig("0" & Mid$(Nif, 2))
						Case Asc("A") To Asc("W")
							m_ComprobarNif = CalculaCIF(Nif)
							If Not m_ComprobarNif Then
								Select Case Left$(Nif, 1)
									Case "R", "W", "N"
										Mid$(Nif, 1, 1) = "Q"
										m_ComprobarNif = CalculaCIF(Nif)
								End Select
							End If
					End Select
			End Select
		End If

	End Function

	Private Function m_CleanNIF(Nif As String) As String


		' Formatea el NIF: lo pasa a Mayúsculas quitándole caracteres extraños.
		Dim Retorno As String
		Dim lLong As Integer

		Dim i As Integer
		Retorno = ""
		Nif = UCase(Trim(Nif))


		lLong = Len(Nif)

		For i = 1 To lLong
			Select Case Asc(Mid$(Nif, i, 1))
				Case Asc("0") To Asc("9"), Asc("A") To Asc("Z")
					Retorno = Retorno & Mid$(Nif, i, 1)
			End Select
		Next

		Return Retorno
	End Function


	Private Function CalculaCIF(ByVal StrVal As String) As Boolean

		' Calcula si es un número de CIF o no lo es.
		' Si StrVal no es un CIF o NIF retornará False.
		Dim i As Long
		Dim lngSuma As Long
		Dim dblPares As Double
		Dim dblPrimero As Double
		Dim dblSegundo As Double
		Dim TheString As String
		Dim Letra As String
		Dim Final As String
		Dim Control As String
		Dim lcontador As Double
		Dim aux1(4) As String
		On Error GoTo LIRINA1

		TheString = Replace(StrVal, "-", "")
		If Len(TheString) < 9 Then
			Exit Function
		End If
		Letra = Mid(TheString, 1, 1)
		Final = Mid(TheString, Len(TheString), 1)
		Control = Mid(TheString, 2, Len(TheString) - 2)


		For i = 2 To Len(Control)
			dblPares += CInt(Mid(Control, i, 1))
			i = i + 1
		Next

		i = 0
		lcontador = 0
		For i = 1 To Len(Control)
			dblPrimero = CInt(Mid(Control, i, 1)) * 2
			aux1(lcontador) = dblPrimero
			lcontador = lcontador + 1
			i = i + 1
		Next

		For lcontador = 0 To UBound(aux1) - 1
			Dim StrAux As String = aux1(lcontador)
			dblPrimero = Int(Mid$(StrAux, 1, 1))
			If Len(StrAux) = 2 Then dblSegundo = Int(Mid$(aux1(lcontador), 2, 1))
			If Len(StrAux) = 1 Then dblSegundo = 0

			dblPrimero = dblPrimero + dblSegundo
			lngSuma += dblPrimero
		Next
		Dim uno As String = Right$(Str(lngSuma + dblPares), 1)
		Dim otro As String = (10 - CInt(uno))
		If CInt(otro) = 10 Then otro = 0
		Dim c(26) As String
		For i = 1 To UBound(c)
			c(i) = Chr(Asc("A") - 1 + i)
		Next
		If UCase(Letra) = "S" Or UCase(Letra) = "P" And Asc(Final) > Asc("A") - 1 Then 'termina en letra
			If Chr(Asc("A") - 1 + (10 - Val(uno))) = Final Then 'son compatibles letra y digito de comprobación
				Return True
			Else
				Return False
			End If

		ElseIf UCase(Letra) = "Q" Then
			If Asc(Final) = CInt(otro) + Asc("A") - 1 Then 'termina en numero
				Return True
			ElseIf Chr(Asc("A") - 1 + (10 - Val(uno))) = Final Then 'son compatibles letra y digito de comprobación
				Return True
			Else
				Return False
			End If

		Else
			If Final = otro Then 'termina en numero o digito de comprobación
				Return True
			Else
				Return False
			End If
		End If
FIN:
		Exit Function
LIRINA1:
		CalculaCIF = False
		Resume FIN


	End Function
	Private Function CheckDig(ByVal Nif As String) As Boolean


		On Error Resume Next
		CheckDig = False

		If Val(Nif) > 2147483648 Then
			Exit Function
		End If
		Dim Nifnum As Long, NifMod23 As Long
		Nifnum = Val(Nif)
		NifMod23 = Nifnum - Int(Nifnum / 23) * 23
		If Right$(Nif, 1) = Mid$("TRWAGMYFPDXBNJZSQVHLCKET", NifMod23 + 1, 1) Then

			CheckDig = True
		End If
	End Function
	Private Function Encode(Text As String) As String
		Text = System.Net.WebUtility.HtmlEncode(Text)
		Return Text.Replace("'", "&apos;")

	End Function

	'SE USA PARA SACAR UN ARBOL CON LOS FICHEROS
	Private Function GetFilesFromFolders(ID As String, RootFolder As String, Position As Integer, FunctionName As String, FileType As String, ShowExtensions As Boolean, BackGroundColor As String, ASPXPage As String, Funct As String, ReturnFullPath As Boolean, MainPath As String, BackGroundImage As String, CloseOnOk As String) As String

		Dim sb As New System.Text.StringBuilder
		Dim sbAux As New System.Text.StringBuilder
		If Not (MainPath.EndsWith("\")) Then MainPath &= "\"
		Dim Files() As String

		Try
			Files = Directory.GetDirectories(RootFolder)
		Catch ex As Exception
			Return "ERROR:" & ex.Message & "<br/>"
		End Try

		Dim subfolder As String = ""
		Dim subfolders As String = ""
		Dim currentfolder As String = ""
		Dim BackGroundImageCSS As String = ""
		If BackGroundImage <> "" Then BackGroundImageCSS = "background-image: url(" & BackGroundImage & ");"
		currentfolder = Mid(RootFolder, InStrRev(RootFolder, "\") + 1)
		If Position = 0 Then
			sb.Append("<div id='markup" & ID & "' class= 'roundCorners' style='padding-right: 20px; padding-top: 2px; padding-bottom: 2px; padding-left: 2px; background-color:" & BackGroundColor & ";" & BackGroundImageCSS & "text-align:left; font-size: 16px;'>" & vbCrLf)
			sb.Append("   <ul id='UL" & ID & "' class='nsLL'>" & vbCrLf)
		End If
		Dim DirInfo As New DirectoryInfo(RootFolder)
		Dim Files2 As FileInfo() = DirInfo.GetFiles(FileType)
		Dim Abierta As Boolean = False
		If Files2.Length > 0 And Position > 0 Then
			'abrimos el nodo.
			sb.Append(Space(10 * Position) & "<li class='nsLL'>" & currentfolder & vbCrLf)
			sb.Append(Space(10 * Position) & "   <ul>" & vbCrLf)
			Abierta = True
		End If
		For Each subfolder In Files
			subfolders = GetFilesFromFolders(ID, subfolder, Position + 1, FunctionName, FileType, ShowExtensions, BackGroundColor, ASPXPage, Funct, ReturnFullPath, MainPath, BackGroundImage, CloseOnOk)
			If subfolders = "X" Then
				Return "X"
			End If
			If subfolders.Length > 0 And Not Abierta And Position > 0 Then
				Abierta = True
				'abrimos el nodo.
				sb.Append(Space(10 * Position) & "<li class='nsLL'>" & currentfolder & vbCrLf)
				sb.Append(Space(10 * Position) & "   <ul>" & vbCrLf)
			End If
			sb.Append(subfolders)
		Next

		'Si hay Archivos pintamos los hijos.
		Dim path As String = ""
		Dim Currentfile As String = ""
		Dim displayFile As String = ""
		If Files2.Length > 0 Then
			If InStr(path, "'") > 0 Then System.Diagnostics.Debugger.Break()
			If ReturnFullPath = True Then
				path = RootFolder.Replace("\", "/") & "/"
			Else
				path = RootFolder.Substring(MainPath.Length).Replace("\", "/") & "/"
			End If
			path = Encode(path)
			For Each theFile As FileInfo In Files2
				Currentfile = Encode(theFile.Name)
				Currentfile = Currentfile.Replace("'", "&apos;")
				displayFile = Currentfile
				If ShowExtensions = False Then displayFile = displayFile.Substring(0, displayFile.Length - theFile.Extension.Length)
				If FunctionName.Length > 0 Then
					sb.Append(Space(10 * Position) & "     <li><a href='javascript:" & FunctionName & "(""" & Funct & """,""" & ASPXPage & """,""" & path & Currentfile & """)'>" & displayFile & "</a></li>" & vbCrLf)
				Else
					sb.Append(Space(10 * Position) & "     <li><a href='javascript:NS.MenuAjax(""" & Funct & """,""" & ASPXPage & """,""" & path & Currentfile & ""","""","""",""" & ID & """," & CloseOnOk & ")'>" & displayFile & "</a></li>" & vbCrLf)
				End If
			Next
		End If
		If Position = 0 Then
			sb.Append("   </ul>" & vbCrLf)
			sb.Append("</div>" & vbCrLf)
		Else
			If Abierta = True Then
				'Cerramos el nodo.
				sb.Append(Space(10 * Position) & "   </ul>" & vbCrLf)
				sb.Append(Space(10 * Position) & "</li>" & vbCrLf)
			End If
		End If

		Return sb.ToString()
	End Function
End Class
