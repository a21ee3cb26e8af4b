Imports NSFileControl4
Imports NSFileControl4.NSFile
Imports System.IO
Imports System.Text
Imports System.Xml
Imports AlriRia.MainMenu
Imports AlriRia.Main1
Imports AlriRia.MenuConfig

Module NSMenus
	''' <summary>
	''' Forwards every argument unchanged to Present, so both entry points produce identical output
	''' for the same inputs.
	''' </summary>
	Function Present3(header As String,
                   Empresa As String,
                   Fecha As String,
                   ListHeadings As String,
                   Datos As String,
                   ColType As String,
                   ConfigDir As String,
                   User As String,
                   Optional Salida As String = "",
                   Optional TipoUser As String = "00") As String
		Return Present(header,
                   Empresa,
                   Fecha,
                   ListHeadings,
                   Datos,
                   ColType,
                   ConfigDir,
                   User,
                   Salida,
                   TipoUser)
	End Function
	''' <summary>
	''' Picks the output format from Salida. When Salida is empty it is read from the user's global
	''' configuration. A blank User stops the call early with an error string, before any
	''' configuration is read. Codes "1", "2" and "3" produce the XML listing. Code "4" produces
	''' full HTML with the three header lines. Any other code produces HTML without the header
	''' lines.
	''' </summary>
	Function Present(ByVal header As String,
                   ByVal Empresa As String,
                   ByVal Fecha As String,
                   ByVal ListHeadings As String,
                   ByVal Datos As String,
                   ByVal ColType As String,
                   ByVal ConfigDir As String,
                   ByVal User As String,
                   Optional ByVal Salida As String = "",
                   Optional ByVal TipoUser As String = "00") As String

		If User = "" Then Return "ERROR: USUARIO NO DEFINIDO"
		If Salida = "" Then
			Salida = GlobalConfig("Salida", ConfigDir, User)
		End If

		Select Case Salida
			Case "1", "2"
				Return DoXML(header, Empresa, Fecha, ListHeadings, Datos, ColType, Salida)
			Case "3"
				Return DoXML(header, Empresa, Fecha, ListHeadings, Datos, ColType, Salida)
			Case "4"
				Return DoHTML(header, Empresa, Fecha, ListHeadings, Datos, ColType, ConfigDir,,,, , TipoUser)
			Case Else
				' The tenth positional argument is SinCabecera, so this branch suppresses the
				' title, company and date headings that the "4" branch keeps.
				Return DoHTML(header, Empresa, Fecha, ListHeadings, Datos, ColType, ConfigDir,,, True,, TipoUser)
		End Select

	End Function

	''' <summary>
	''' Builds a complete HTML page for a tab-separated data grid. Presentation settings come from
	''' HTMConfig.xml, or from hard-coded defaults when that file is empty. The first character of
	''' each row's first cell acts as a marker. Each entry in ColType selects how the matching
	''' column is rendered: as a number, a link, a checkbox, a text box or plain text.
	''' </summary>
	Function DoHTML(ByVal header As String,
                  ByVal Empresa As String,
                  ByVal Fecha As String,
                  ByVal ListHeadings As String,
                  ByVal Datos As String,
                  ByVal ColType As String,
                  ByVal ConfigDir As String,
                  Optional ByVal imagen As String = "",
                  Optional ByVal SinDatos As Boolean = False,
                  Optional ByVal SinCabecera As Boolean = False,
                  Optional ByVal ButtonAceptar As Integer = 0,
                  Optional ByVal TipoUser As String = "00") As String
		Dim C As Integer
		Dim VaciZero As String = ""
		Dim Borde As Integer = 0
		Dim ColorCuad As String = ""
		Dim NSHtml_BkColor(3) As String
		Dim XHead(2) As XHeader
		Dim MoneySeparator As String
		Dim J As Integer
		Dim Decimales As String
		Dim TraerAll As Boolean
		Dim TraerFila As Boolean
		Dim NumbTB As Integer = 0
		' Gives the form a time-based id. For example, a long time of "14:05:33" becomes
		' "14_05_33" and then "form_05_33" after the first three characters are dropped. The
		' Aceptar link later passes this id back.
		Dim FormNameT As String = "form_" & Now.ToLongTimeString.Replace(":", "_").Substring(3)
		TraerAll = False
		' Finds the locale's thousands separator by formatting 9999 with grouping and taking the
		' second character: "9,999" yields ",", and "9.999" yields ".". Numeric cells that already
		' contain this character are printed as they are.
		MoneySeparator = Mid$(Format$(9999, "#,###"), 2, 1)

		' Parametros de presentacion

		Dim MenuData As String = LeerConfigHTML(ConfigDir)
		If Len(MenuData) > 0 Then
			Dim STROUT As StringReader = New StringReader(MenuData)
			Dim MenuRDR As New XmlTextReader(STROUT)
			Dim Menu As New Menu
			Menu = XML2Menu(MenuRDR)

			' Settings are looked up by their display captions with a 1-based suffix, so header
			' slot C reads the caption ending "(C+1)". Alignment codes 0, 1 and 2 map to LEFT,
			' CENTER and RIGHT. Any other code leaves Align unset.
			For C = 0 To 2
				XHead(C).Incluir = Menu.GetValue("Incluir (" & C + 1 & ")")
				XHead(C).TipoCabecera = Menu.GetValue("Tipo de Cabecera (" & C + 1 & ")")
				XHead(C).Fuente = Menu.GetValue("Fuente de letra (" & C + 1 & ")")
				XHead(C).TamañoFuente = Menu.GetValue("Tamaño de fuente (" & C + 1 & ")")
				XHead(C).Color = Menu.GetValue("Color de fuente (" & C + 1 & ")")
				Select Case UCase(Menu.GetValue("Alineación (" & C + 1 & ")"))
					Case "0"
						XHead(C).Align = "LEFT"
					Case "1"
						XHead(C).Align = "CENTER"
					Case "2"
						XHead(C).Align = "RIGHT"
				End Select
			Next
			NSHtml_BkColor(0) = Menu.GetValue("Fondo de la página")
			NSHtml_BkColor(1) = Menu.GetValue("Fondo de la tabla")
			NSHtml_BkColor(2) = Menu.GetValue("Color de números positivos")
			NSHtml_BkColor(3) = Menu.GetValue("Color de números negativos")
			Dim dec As Integer = Menu.GetValue("Número de decimales")
			Decimales = "###,###,###,##0"
			' Extends the number mask with as many zero decimals as configured. For example, 2
			' gives "###,###,###,##0.00", and 0 leaves it without decimals.
			If dec > 0 Then Decimales = Decimales & "." & New String("0", dec)
			VaciZero = Menu.GetValue("Representar valores a cero con")
			Borde = Menu.GetValue("Ancho (0 = no existe)")
			ColorCuad = Menu.GetValue("Color de la cuadrícula")
		Else
			' Default headings shrink in importance: slot 0 uses H1 at font size 5, slot 1 uses H2
			' at size 4, and slot 2 uses H3 at size 3.
			For C = 0 To 2
				XHead(C).Incluir = True
				XHead(C).TipoCabecera = C + 1
				XHead(C).Fuente = ""
				XHead(C).TamañoFuente = 5 - C
				XHead(C).Color = "DARKRED"
				XHead(C).Align = "CENTER"
			Next
			NSHtml_BkColor(0) = "WHITE"
			NSHtml_BkColor(1) = "WHITE"
			NSHtml_BkColor(2) = "BLACK"
			NSHtml_BkColor(3) = "RED"
			Decimales = "###,###,###,##0.00"
		End If

		Dim html As New StringBuilder()

		html.Append("<html>")
		html.Append("<head>")
		html.Append("<title>" & header & "</title>")

		html.Append("<!--")
		' Settings are written inside an HTML comment in the head. The show flag is only emitted
		' when there is no Aceptar button.
		If ButtonAceptar = 0 Then html.Append("<show>true</show>")

		html.Append("<scrollbars>true</scrollbars>")
		html.Append("-->")
		html.Append("</head>")
		html.Append("<form id='" & FormNameT & "' BGCOLOR=" & Chr(34) & NSHtml_BkColor(0) & Chr(34) & ">")

		' TraerAll is always False here, so one wrapping div is always opened here and closed
		' after the table.
		If Not TraerAll Then
			If SinDatos Then
				html.Append("<div  align=" & Chr(34) & "left" & Chr(34) & " style= "" maxheight:340px; z-index:1; overflow: auto"">")
			ElseIf ButtonAceptar > 0 Then
				html.Append("<div align='center'>")
				html.Append("<div id='presentHTML' align='center' style='max-height:340px; overflow:auto; z-index:auto; left:10px; top: 40px; border: thin solid #E9E3AD;   background-color: White''>")
			Else
				html.Append("<div id='presentHTML'>")
			End If
		End If

		If Not SinCabecera Then
			html.Append(DoHeader(0, XHead, header, imagen))
			html.Append(DoHeader(1, XHead, Empresa))
			html.Append(DoHeader(2, XHead, Fecha))
		End If

		Dim headings() As String
		Dim strdata(,) As String
		' Headings are tab-separated when the list contains a tab, otherwise comma-separated.
		If InStr(ListHeadings, vbTab) Then
			headings = Split(ListHeadings, vbTab)
		Else
			headings = Split(ListHeadings, ",")
		End If
		strdata = Tab2Array(Datos, vbTab)
		html.Append("<table class=""nstable"" style=""border-collapse:collapse;font-size:14px;white-space:nowrap;"" align=center bordercolor=" & ColorCuad & " bgcolor=" & Chr(34) & NSHtml_BkColor(1) & Chr(34) & " border=" & Borde & "  cellPadding=""3""> ")

		' A heading row is only written when there are at least two headings. An empty or
		' single-entry list yields none.
		If UBound(headings) > 0 Then
			html.Append("<TR>")
			For C = 0 To UBound(headings)
				html.Append("<TH>" & headings(C) & "</TH>")
			Next
			html.Append("</TR>")
		End If

		Dim ColTypes() As String
		ColTypes = Split(ColType, ",")

		Dim CC As Integer

		' Unless headings are explicitly "FALSE" or the first row is a section title, an empty
		' heading list makes the first data row serve as the column titles. CC = 1 then skips that
		' row in the body loop.
		If UCase(ListHeadings) <> "FALSE" Then
			If Left(strdata(0, 0), 1) <> "_" Then
				If Len(ListHeadings) = 0 Then
					' Primera fila de la tabla PARA TODOS LOS REPORTES (PARECE EXTRAÑO)
					html.Append(HeaderRow(strdata))
					CC = 1
				End If
			End If
		End If

		Dim XT As String = ""
		Dim Colspan As String = ""
		For C = CC To UBound(strdata)
			TraerFila = False
			' Row markers on the first cell: a leading "-" is removed both before and after the
			' type marker. "_" turns the row into one heading cell spanning every column. "*"
			' renders each cell as TH instead of TD.
			If Left(strdata(C, 0), 1) = "-" Then
				strdata(C, 0) = Mid(strdata(C, 0), 2)
			End If
			If Left(strdata(C, 0), 1) = "_" Then
				' Spans all columns of the array. Columns are zero-based, hence the + 1.
				Colspan = UBound(strdata, 2) + 1
				TraerFila = True
				strdata(C, 0) = Mid(strdata(C, 0), 2)
			ElseIf Left(strdata(C, 0), 1) = "*" Then
				XT = "TH"
				strdata(C, 0) = Mid(strdata(C, 0), 2)
			Else
				XT = "TD"
			End If
			If Left(strdata(C, 0), 1) = "-" Then
				strdata(C, 0) = Mid(strdata(C, 0), 2)
			End If
			html.Append("<TR> ")
			If TraerFila Then
				html.Append("<TH colspan=" & Colspan & ">" & strdata(C, 0) & "</TH>")
			Else
				For J = 0 To UBound(strdata, 2)
					' Columns beyond the listed types are written as plain cells with no
					' formatting.
					If UBound(ColTypes) < J Then
						html.Append("<TD>" & strdata(C, J) & "</TD>")
						Continue For
					End If
					Select Case CInt(ColTypes(J))
						' Numeric columns: zero values show the configured zero text, negatives
						' use the negative colour and positives the positive colour. Text already
						' containing the thousands separator is kept as is, while everything else
						' is parsed by Vav and reformatted with the decimal mask. In heading rows
						' a zero value is printed unchanged.
						Case 2, 3, 4, 6, 7
							If Vav(strdata(C, J)) = 0 Then
								If XT = "TH" Then
									html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
								Else
									html.Append("<" & XT & " ALIGN=RIGHT>" & VaciZero & "</" & XT & ">")
								End If
							ElseIf Vav(strdata(C, J)) < 0 Then
								html.Append("<" & XT & " ALIGN=RIGHT>")
								html.Append("<FONT COLOR=" & NSHtml_BkColor(3) & ">")
								If InStr(strdata(C, J), MoneySeparator) > 0 Then
									html.Append(strdata(C, J))
								Else
									html.Append(Format(Vav(strdata(C, J)), Decimales))
								End If
								html.Append("</FONT></" & XT & ">")
							Else
								html.Append("<" & XT & " ALIGN=RIGHT>")
								html.Append("<FONT COLOR=" & NSHtml_BkColor(2) & ">")
								If InStr(strdata(C, J), MoneySeparator) > 0 Then
									html.Append(strdata(C, J))
								Else
									html.Append(Format(Vav(strdata(C, J)), Decimales))
								End If
								html.Append("</FONT></" & XT & ">")
							End If
						Case 20
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
							Else
								' The cell value becomes both the link text and the second
								' argument of NS.AceptarAjax with code "61".
								html.Append("<" & XT & "><a href='javascript:NS.AceptarAjax(""61"",""" & strdata(C, J) & """)'>" & strdata(C, J) & "</a></" & XT & ">")
							End If
						Case 30
							' Checkbox cell in the form "state|name". A state of "1" checks the
							' box, and the optional second part becomes its name. Ids CB0, CB1, …
							' share the NumbTB counter with the text boxes.
							Dim style As String = "type='checkbox' "
							Dim id As String = "id='CB" & NumbTB & "' "
							NumbTB += 1
							Dim str() As String = Split(strdata(C, J), "|")
							If str.Length > 1 Then
								id += " name='" & str(1) & "'"
							End If
							If str(0) = "1" Then id += " checked "
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
							Else
								html.Append("<" & XT & " align='center'><input " & style & id & "/></" & XT & ">")
							End If
						Case 36
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
							Else
								' When GET_TOTAL returns "1" for this company, the link argument
								' joins this cell and the next column as "value=next". That form
								' needs a column after this one.
								If GET_TOTAL("ModuloElectricas", Empresa) = "1" Then
									html.Append("<" & XT & "><a href='javascript:NS.AceptarAjax(""36"",""" & strdata(C, J) & "=" & strdata(C, J + 1) & """)'>" & strdata(C, J) & "</a></" & XT & ">")
								Else
									html.Append("<" & XT & "><a href='javascript:NS.AceptarAjax(""36"",""" & strdata(C, J) & """)'>" & strdata(C, J) & "</a></" & XT & ">")
								End If
							End If
						Case 63
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
							Else
								' Compares the user type as a string. For example, "02" or higher
								' shows plain text, while "00" and "01" get a CargarAsiento link
								' that also takes the previous column, so this type cannot be in
								' column 0.
								If TipoUser > "01" Then
									html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
								Else
									html.Append("<" & XT & "><a href='javascript:CargarAsiento(""" & strdata(C, J) & """,""" & strdata(C, J - 1) & """)'>" & strdata(C, J) & "</a></" & XT & ">")
								End If
							End If
						Case 76
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J) & "</" & XT & ">")
							Else
								' LeerAsiento receives the previous column first and this cell
								' second, the reverse order of column type 63.
								html.Append("<" & XT & "><a href='javascript:LeerAsiento(""" & strdata(C, J - 1) & """,""" & strdata(C, J) & """)'>" & strdata(C, J) & "</a></" & XT & ">")
							End If
						Case 77
							' Text box cell. The value "name|value" is split into name and trimmed
							' value, while a value without "|" becomes the value only. The
							' tabindex is taken after the counter increments, so box TB0 gets
							' tabindex 1.
							Dim style As String = "type='text' "
							Dim id As String = " id='TB" & NumbTB & "' "
							NumbTB += 1
							Dim str() As String = Split(strdata(C, J), "|")
							If str.Length > 1 Then
								id += " value='" & str(1).Trim & "'"
								id += " name='" & str(0).Trim & "'"
							Else
								id += " value='" & strdata(C, J).Trim & "' "
							End If
							id += " maxlength='35' "
							id += " size='35' "
							id += " tabindex='" & NumbTB & "' "
							If XT = "TH" Then
								html.Append("<" & XT & ">" & strdata(C, J).Trim & "</" & XT & ">")
							Else
								html.Append("<" & XT & " align='left'><input " & style & id & "/></" & XT & ">")
							End If
						Case Else
							html.Append("<" & XT & " align='left'>" & strdata(C, J) & "</" & XT & ">")
					End Select
				Next
			End If
			html.Append("</TR>")
		Next

		html.Append("</TABLE>")

		' Closes the scrolling inner div and adds an image link. That link hands the button code
		' and this form's id to NS.HTMLAceptar.
		If ButtonAceptar > 0 Then
			html.Append("</div><div style='padding-top:10px'>")
			html.Append("<a style='color: transparent' href=""javascript:NS.HTMLAceptar(" & ButtonAceptar & ", '" & FormNameT & "');""><img id='aceptarImg' src= okBig align='center' /></a> " & vbCrLf)
			html.Append("</div>")
		End If
		If Not TraerAll Then html.Append("</div>")
		html.Append("</form>")
		html.Append("</html>")

		Return html.ToString()

	End Function
	''' <summary>
	''' Builds an editable grid table whose cells are keyed by table number, row and column, so
	''' client script can address them. Rows are split on CRLF and fields on tabs. The type "10"
	''' columns become read-only shaded cells, and every other column becomes an INPUT wired to
	''' GrdName.TBkd on keydown. retval is always empty, so appending it adds nothing.
	''' </summary>
	Function DoInnerHTML(ByVal Heading As String,
                       ByVal Numero As String,
                       ByVal ListHeadings As String,
                       ByVal Datos As String,
                       ByVal ColType As String,
                       ByVal ColWidth As String,
                       ByVal GrdName As String,
                       Optional ByVal BackgroundColor As String = "khaki") As String
		Dim retval As String = ""
		Dim html As New StringBuilder()

		Dim ColTam() As String = Split(ColWidth, ",")
		Dim TCol() As String = Split(ColType, ",")

		html.Append("<TABLE id=tabla" & Numero & ">" & retval)
		html.Append("<TBODY id=tbody" & Numero & ">" & retval)
		html.Append("<TR>" & retval)
		'hay cabeceras
		Dim headings() As String = Split(ListHeadings, ",")
		For iFila = 0 To UBound(headings)
			html.Append("<TH style=""BACKGROUND-COLOR: " & BackgroundColor & """>" & headings(iFila) & "</TH>" & retval)
		Next
		html.Append("</TR>" & retval)
		Dim Filas() As String = Split(Datos, vbCrLf)
		Dim Columnas() As String
		Dim obj, sIdTD As String
		Dim idColText, idColNum As Integer

		For iFila = 0 To UBound(Filas)
			html.Append("<TR>" & retval)
			Columnas = Split(Filas(iFila), vbTab)
			' Rows with fewer than two fields produce no cells.
			If UBound(Columnas) > 0 Then
				idColText = -1
				idColNum = -1
				For iColumn = 0 To UBound(Columnas)
					' Separate counters number editable and type "10" columns. For example, types
					' "10,5,3" give ids h_N_r_0, tb_N_r_0 and tb_N_r_1, so the editable ids stay
					' contiguous. TCol and ColTam need an entry for every field.
					If CInt(TCol(iColumn)) <> 10 Then
						idColText = idColText + 1
					Else
						idColNum = idColNum + 1
					End If

					sIdTD = "tb_" & Numero & "_" & iFila & "_" & idColText
					obj = " onkeydown=""" & GrdName & ".TBkd(event, '" & sIdTD & "')"" "
					Select Case TCol(iColumn)
						Case "10"
							sIdTD = "h_" & Numero & "_" & iFila & "_" & idColNum
							html.Append("<TD id=" & sIdTD & " style=""BACKGROUND-COLOR: khaki"">" & Columnas(iColumn).Trim & "</TD>")
						Case "3"
							' Type "3" inputs are right-aligned, keep the value untrimmed and
							' carry tag="1". Other inputs are left-aligned with a trimmed value.
							html.Append("<TD><INPUT id=" & sIdTD & " style=""TEXT-ALIGN: right"" size=" & ColTam(iColumn) & " value=""" & Columnas(iColumn) & """ tag=""1""" & obj & "></TD>" & retval)
						Case Else
							html.Append("<TD><INPUT id=" & sIdTD & " style=""TEXT-ALIGN: left""" & ColTam(iColumn) & " size=" & ColTam(iColumn) & " value=""" & Columnas(iColumn).Trim & """" & obj & "></TD>" & retval)
					End Select
				Next iColumn
				html.Append("</TR>" & retval)
			End If
		Next iFila

		html.Append("</TBODY></TABLE>" & retval)

		Return html.ToString
	End Function
	''' <summary>
	''' Turns the HTMConfig XML into a Menu. EMPRESA is URL-decoded, while TITULO and FUNCT are
	''' copied as they are.
	''' </summary>
	Private Function XML2Menu(RDR As XmlTextReader) As Menu
		Dim Menu As New Menu
		Dim curDesc As String = ""
		Dim curCodi As String = ""
		Dim curClave As String = ""
		Dim curTipo As nsenums.NSVars

		While RDR.Read
			RDR.MoveToContent()
			If RDR.NodeType = XmlNodeType.Element Then
				Select Case RDR.Name
					Case "EMPRESA"
						RDR.Read()
						Menu.Empresa = System.Web.HttpUtility.UrlDecode(RDR.Value)
					Case "TITULO"
						RDR.Read()
						Menu.Caption = RDR.Value
					Case "FUNCT"
						RDR.Read()
						Menu.Funct = RDR.Value
					Case "ITEM"
                        ' The inner loop reads to the end of the document, so every later element
                        ' is handled here. Each DESCRIPCION stores the previously collected item
                        ' before starting a new one, and the last item is stored after the loop.
                        ' CLAVE is reset per item, but VALOR and TIPO carry over from the previous
                        ' item when absent.
                        curClave = ""
                        While RDR.Read()
                            If RDR.NodeType = XmlNodeType.Element Then
                                Select Case RDR.Name
                                    Case "DESCRIPCION"
                                        If curDesc <> "" Then Menu.AddItem(curDesc, curCodi, curTipo, curClave)
                                        RDR.Read()
                                        curDesc = RDR.Value
                                        curClave = ""
                                    Case "TIPO"
                                        RDR.Read()
                                        curTipo = RDR.Value
									Case "VALOR"
										RDR.Read()
										curCodi = RDR.Value
									Case "CLAVE"
										RDR.Read()
										curClave = RDR.Value
								End Select
							End If
						End While
						If curDesc <> "" Then Menu.AddItem(curDesc, curCodi, curTipo, curClave)
				End Select
			End If
		End While

		Return Menu
	End Function
    ''' <summary>
    ''' Returns the HTML presentation settings, first creating the file from the embedded template
    ''' when it does not exist. ConfigDir is concatenated directly, so it must end with a path
    ''' separator. The file is read as Windows-1252, which keeps accented captions such as "Tamaño"
    ''' matching the lookups in DoHTML.
    ''' </summary>
    Function LeerConfigHTML(ByVal ConfigDir As String) As String

        ' Copiar de plantilla si no existe
        If Not System.IO.File.Exists(ConfigDir & "HTMConfig.xml") Then
            System.IO.File.WriteAllBytes(ConfigDir & "HTMConfig.xml", LoadBinaryResource("HTMConfig.xml"))
        End If

        Return System.IO.File.ReadAllText(ConfigDir & "HTMConfig.xml", System.Text.Encoding.GetEncoding(1252))

    End Function
    ''' <summary>
    ''' Renders one of the three heading slots using that slot's heading level, alignment, font
    ''' face, colour and size. Only slot 0 with a non-empty image gets a 72×72 picture from ./Images
    ''' before the text. A slot whose Incluir flag is false renders as an empty string.
    ''' </summary>
    Function DoHeader(ByVal TH As Integer, ByRef TipoHeader() As XHeader, ByVal HeaderDatos As String, Optional ByVal IMAGEN As String = "") As String

        If TH = 0 And IMAGEN <> "" Then
            If TipoHeader(TH).Incluir Then
                Return "<H" & TipoHeader(TH).TipoCabecera & " ALIGN=""" & TipoHeader(TH).Align & """><FONT FACE=" & TipoHeader(TH).Fuente & " COLOR=" & TipoHeader(TH).Color & " SIZE=" & TipoHeader(TH).TamañoFuente & "><img src=./Images/" & IMAGEN & " width=72 height=72>" & HeaderDatos & "</FONT></H" & TipoHeader(TH).TipoCabecera & ">"
            Else
                Return ""
            End If
        Else
            If TipoHeader(TH).Incluir Then
                Return "<H" & TipoHeader(TH).TipoCabecera & " ALIGN=""" & TipoHeader(TH).Align & """><FONT FACE=" & TipoHeader(TH).Fuente & " COLOR=" & TipoHeader(TH).Color & " SIZE=" & TipoHeader(TH).TamañoFuente & ">" & HeaderDatos & "</FONT></H" & TipoHeader(TH).TipoCabecera & ">"
            Else
                Return ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Writes row 0 of the array as TH cells, one per column.
    ''' </summary>
    Function HeaderRow(ByVal xarray(,) As String) As String

        ' devuelve una fila HTML con los titulos de columna del array datos

        Dim X As Integer
        Dim retStr As New StringBuilder

        retStr.Append("<TR> ")
        For X = 0 To UBound(xarray, 2)
            retStr.Append("<TH>" & xarray(0, X) & "</TH>")
        Next
        retStr.Append("</TR>")

        Return retStr.ToString
    End Function
    ''' <summary>
    ''' Parses a cell as a number, returning 0 for blank text. It also returns 0 when the first
    ''' character is outside the range "+" to "9", covering sign, comma, dot, slash and digits,
    ''' because the function then ends without a value. With On Error Resume Next, conversion errors
    ''' do not propagate to the caller. Strings without a dot go to the locale-aware CDbl. Strings
    ''' with a dot go to CDbl or to Val depending on the comma test, and Val reads only the dot as
    ''' the decimal separator.
    ''' </summary>
    Function Vav(ByVal StrVal As String) As Double
        On Error Resume Next

        StrVal = Trim(StrVal)
        If Len(StrVal) = 0 Then Return 0

        ' Select Case
        Select Case Asc(StrVal)
            Case 43 To 57
                If InStr(StrVal, ".") = 0 Then
                    Return CDbl(StrVal)
                ElseIf InStr(StrVal, ",") And InStr(StrVal, ".") Then
                    Return CDbl(StrVal)
                Else
                    Return Val(StrVal)
                End If

        End Select

    End Function
    ''' <summary>
    ''' Returns one MES value when both months are equal, otherwise both joined with " a ".
    ''' </summary>
    Function GetPeriodo(ByVal DesdeMes As Integer, ByVal HastaMes As Integer) As String

        If DesdeMes = HastaMes Then
            Return MES(DesdeMes)
        Else
            Return MES(DesdeMes) & " a " & MES(HastaMes)
        End If

    End Function

    ''' <summary>
    ''' Writes 15 period totals from rows 0 and 1 of dh into fields 12 and 13 of the account record,
    ''' then zeroes dh. Arrays are references, so the caller sees the cleared values. When SeekKey
    ''' leaves BookMark at 0 the account is treated as missing, so a placeholder record is added and
    ''' sought again before editing. A blank account only zeroes the totals.
    ''' </summary>
    Sub RecalUpdatePlan(ByVal plan As NSFile, ByVal dh(,) As Double, ByVal cuenta As String)
        Dim J As Integer

        If Trim(cuenta) = "" Then
            For J = 0 To 14
                dh(0, J) = 0
                dh(1, J) = 0
            Next J
            Exit Sub
        End If

        plan.SeekKey(cuenta)
        If plan.BookMark = 0 Then
            plan.AddNew()
            plan.KField(1, 0) = cuenta
            plan.KField(2, 0) = "Cuenta sin titulo"
            plan.KField(3, 0) = "0"
            plan.Update()
            plan.SeekKey(cuenta)
        End If

        plan.Edit()
        For J = 0 To 14
            plan.KField(12, J) = dh(0, J)
            plan.KField(13, J) = dh(1, J)
            dh(0, J) = 0
            dh(1, J) = 0
        Next J

        plan.Update()

    End Sub
    ''' <summary>
    ''' Writes one level of debit and credit totals into the account. Only non-zero values overwrite
    ''' fields, so stored values survive a zero total. The level is zeroed afterwards, except when
    ''' the account is blank or not found, which leaves the totals untouched.
    ''' </summary>
    Sub PutMayor(ByVal Nivel As Integer, ByVal Cuenta As String, ByVal Plan As NSFile, ByRef Debe(,) As Double, ByRef Haber(,) As Double)
        Dim j As Integer
        If Len(Trim(Cuenta)) = 0 Then Exit Sub
        Plan.SeekKey(Cuenta)
        If Plan.BookMark = 0 Then Exit Sub
        Plan.Edit()
        For j = 0 To 14
            If Debe(Nivel, j) <> 0 Then Plan.KField(12, j) = Debe(Nivel, j)
            If Haber(Nivel, j) <> 0 Then Plan.KField(13, j) = Haber(Nivel, j)
            Debe(Nivel, j) = 0
            Haber(Nivel, j) = 0
        Next j
        Plan.Update()
    End Sub
    Sub Clear(ByRef Col As Collection)
        Dim C As Integer

        ' Removes from the last index down, because Collection is 1-based and removing from the
        ' front would shift the remaining indices.
        For C = Col.Count To 1 Step -1
            Col.Remove(C)
        Next C

    End Sub
    ''' <summary>
    ''' Produces the listing described above for the XML outputs. It escapes each cell, formats
    ''' numeric columns, and records the widest text per column in MaxSize. Numeric column types are
    ''' 3, 6, 7 and 80 to 85.
    ''' </summary>
    Function DoXML(ByVal Header As String,
                   ByVal Empresa As String,
                   ByVal Fecha As String,
                   ByVal ListHeadings As String,
                   ByVal Datos As String,
                   ByVal ColType As String,
                   ByVal Salida As String) As String

        ' FORMATO:
        '<?xml version="1.0" standalone="yes" ?>
        '<Listado>
        '<Header>XXXX</Header>
        '<EMPRESA>XXXX</EMPRESA>
        '<Fecha>XXXX</Fecha>
        '<ColTypes>5,5,5,5,5,5,5,5,5,5,5,5</ColTypes>
        '<ListHeadings>XXX...XXX</ListHeadings>
        '<Salida>X</Salida>
        '<MaxSize>XXX...XXX</MaxSize>
        '<Rows>
        '<Row C0="XXXXXX" C1="XXX..XXX" C2="XXXX" C3="X"/>
        '<Row C0="XXXXXX" C1="XXX..XXX" C2="XXXX" C3="X"/>
        '</Rows>
        '</Listado>
        Dim C As Integer
        Dim C1 As Integer
        Dim D As Integer
        Dim strdata(,) As String
        Dim MaxS() As Integer
        Dim InpLng As Integer
        Dim WAux As String = ""
        Dim ColTypes() As Integer = StringToIntArray(ColType)
        Dim xml As New StringBuilder()
        Dim xmlRows As New StringBuilder()

        xml.Append("<?xml version=""1.0"" standalone=""yes"" ?>" & vbCrLf)
        xml.Append("<Listado>" & vbCrLf)
        xml.Append("<Header>" & Header & "</Header>" & vbCrLf)
        xml.Append("<EMPRESA>" & System.Web.HttpUtility.UrlDecode(Empresa) & "</EMPRESA>" & vbCrLf)
        xml.Append("<Fecha>" & Fecha & "</Fecha>" & vbCrLf)
        xml.Append("<ColTypes>" & ColType & "</ColTypes>" & vbCrLf)

        strdata = Tab2Array(Datos, vbTab)
        ' With "FALSE", the first data row supplies the headings and C = 1 starts the body at the
        ' second row. Otherwise C stays 0. C1 is still 0 on the first read.
        If ListHeadings = "FALSE" Then
            C = 1
            ListHeadings = Trim(strdata(0, C1))
            For C1 = 1 To UBound(strdata, 2)
                ListHeadings = ListHeadings & "," & Trim(strdata(0, C1))
            Next
        End If
        If ListHeadings = "" Then
            ' With no headings, writes empty names separated by commas, one per column type. For
            ' example, ColType "5,5,5" gives ",,".
            ListHeadings = String.Join(",", New String(ColType.Split(",").GetUpperBound(0)) {})
        End If
        xml.Append("<ListHeadings>" & ListHeadings & "</ListHeadings>" & vbCrLf)
        xml.Append("<Salida>" & Salida & "</Salida>" & vbCrLf)
        ' The width array covers whichever is larger, data columns or column types, so MaxSize
        ' lists at least one width per type.
        ReDim MaxS(UBound(strdata, 2))
        If UBound(MaxS) < UBound(ColTypes) Then ReDim MaxS(UBound(ColTypes))

        xmlRows.Append("<Rows>" & vbCrLf)

        For D = 0 To UBound(ColTypes)
            Select Case ColTypes(D)
                Case 3,
                     6,
                     7,
                     80, 81, 82, 83, 84, 85
                    ' Numeric columns start from a minimum width of 10 regardless of their
                    ' content.
                    MaxS(D) = 10 ' PARA ENSANCHAR LAS DE NUMEROS 
            End Select
        Next 'D

        ' AÑADIR (BC) BEFORE LISTADO EN EXCEL
        If Salida = "3" Then
            ' For Salida "3" the "_" and "*" markers are removed, so those rows are formatted and
            ' measured like ordinary rows below.
            For D = C To UBound(strdata)
                If strdata(D, 0).StartsWith("_") Or strdata(D, 0).StartsWith("*") Then
                    strdata(D, 0) = strdata(D, 0).Substring(1)
                End If
            Next
        End If

        For D = C To UBound(strdata)
            xmlRows.Append("<Row")
            For C1 = 0 To UBound(strdata, 2)
                Dim str As String

                ' A cell containing a double quote has quotes turned into apostrophes, and only
                ' otherwise is "&" replaced by "&#38;". This keeps the value inside the attribute
                ' quotes.
                If InStr(strdata(D, C1), Chr(34)) > 0 Then
                    str = Replace(Trim(strdata(D, C1)), Chr(34), "'")

                ElseIf InStr(strdata(D, C1), "&") > 0 Then
                    str = Replace(Trim(strdata(D, C1)), "&", "&#" & Asc("&") & ";")
                Else
                    str = Trim(strdata(D, C1))
                End If
                ' Rows still starting with "_" or "*" are written without number formatting and do
                ' not count towards column widths.
                Select Case Left$(strdata(D, 0), 1)
                    Case "_", "*"
                    Case Else
                        If Trim(str) <> "" Then
                            Select Case ColTypes(C1)
                                Case 3,
                                    6,
                                    7,
                                    80, 81, 82, 83, 84, 85 '  CUALQUIER TIPO DE NUMERO PUES TIENEN IMPLICITO UN SIGNO BLANCO.
                                    If IsNumeric(str) Then str = NSFormat(cCDbl(str), "###,###,##0.00")
                            End Select
                        End If
                        If str <> Nothing Then
                            InpLng = str.Length
                            If InpLng > MaxS(C1) Then MaxS(C1) = InpLng
                        End If
                End Select
                xmlRows.Append(" C" & C1 & "=""" & str & """")
            Next

            xmlRows.Append("/>" & vbCrLf)
        Next D

        xmlRows.Append("</Rows>" & vbCrLf)

        For D = 0 To UBound(ColTypes)
            Select Case ColTypes(D)
                Case 3,
                     6,
                     7,
                     80, 81, 82, 83, 84, 85 '  CUALQUIER TIPO DE NUMERO PUES TIENEN IMPLICITO UN SIGNO BLANCO.
                    ' Adds one to every numeric column width to leave room for the sign.
                    MaxS(D) = MaxS(D) + 1
            End Select
        Next

        WAux = CStr(MaxS(0))
        For C1 = 1 To UBound(MaxS)
            WAux = WAux & "," & MaxS(C1).ToString
        Next

        xml.Append("<MaxSize>" & WAux & "</MaxSize>" & vbCrLf)
        xml.Append(xmlRows.ToString)

        xml.Append("</Listado>")

        Return xml.ToString
    End Function
    ''' <summary>
    ''' Splits the text and converts each part with CInt. For example, "5,3,10" gives {5, 3, 10},
    ''' and a non-numeric part makes CInt throw.
    ''' </summary>
    Public Function StringToIntArray(Str As String, Optional SplitChar As String = ",") As Integer()
        Dim sa() As String, ia() As Integer, i As Integer

        sa = Str.Split(SplitChar)
        ReDim ia(UBound(sa))
        For i = 0 To UBound(sa)
            ia(i) = CInt(sa(i))
        Next
        Return ia
    End Function
End Module
