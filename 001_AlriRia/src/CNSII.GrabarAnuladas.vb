Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Text.Json
Imports System.Security.Permissions

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.Web.Security.AntiXss
Imports System.Web


Partial Public Class CNSII

	'--------------------------------------------------------------------------
	' GrabarAnuladas graba las respuesats de hacienda a los ficheros anulados
	Public Function GrabarAnuladas(ByVal LibroRegistro As String, ByVal INFO As String, ByVal InfoOriginal As String) As String

		Dim ObjectFile As NSFileControl4.NSFile
		ObjectFile = New NSFileControl4.NSFile("", "", False)
		Dim RecursosNecesarios(13) As String
		Dim ElementosNecesarios(-1) As String
		Dim ArrayInfoOriginal() As Object = Split(InfoOriginal, vbCrLf)
		Dim ArrayElementosNecesarios() As Object
		Dim inicio_tag As String = ""
		Dim fin_tag As String = ""
		Dim temp As String = ""
		Dim CSVBusqueda As String = ""
		Dim Estado As String = ""
		Dim TextoError As String = ""
		Dim NumSerieFac As String = ""
		Dim FechaFac As String = ""
		Dim TipoCom As String = ""
		Dim IDFac As String = ""
		Dim cont1 As Long
		Dim cont2 As Long
		Dim NifPresentador As String = ""
		Dim Err As String = ""

		If EsIVA Then
			' Errores de INFO
			' Errores de Envio_Facturas
			RecursosNecesarios(0) = UCase("siiR:respuestalinea")
			' Datos de la factura
			RecursosNecesarios(1) = UCase("sii:NumSerieFacturaEmisor")
			RecursosNecesarios(2) = UCase("sii:FechaExpedicionFacturaEmisor")
			' Resultados de hacienda
			RecursosNecesarios(3) = UCase("siiR:EstadoRegistro")
			RecursosNecesarios(4) = UCase("siiR:CodigoErrorRegistro")
			RecursosNecesarios(5) = UCase("siiR:DescripcionErrorRegistro")
			RecursosNecesarios(6) = UCase("siiR:CSV")
			' Errores generales
			RecursosNecesarios(7) = UCase("faultstring")
			RecursosNecesarios(8) = UCase("<div class=""AEAT_bloque_errores"">")
			RecursosNecesarios(9) = UCase("sii:NIF")
			RecursosNecesarios(10) = UCase("siiR:EstadoEnvio")
			RecursosNecesarios(11) = UCase("sii:TipoComunicacion")
			RecursosNecesarios(12) = UCase("sii:NIFPresentador")

		Else

			' Errores de INFO
			' Errores de Envio_Facturas
			RecursosNecesarios(0) = UCase("ns4:respuestalinea")
			' Datos de la factura
			RecursosNecesarios(1) = UCase("NumSerieFacturaEmisor")
			RecursosNecesarios(2) = UCase("FechaExpedicionFacturaEmisor")
			' Resultados de hacienda
			RecursosNecesarios(3) = UCase("ns4:EstadoRegistro")
			RecursosNecesarios(4) = UCase("ns4:CodigoErrorRegistro")
			RecursosNecesarios(5) = UCase("ns4:DescripcionErrorRegistro")
			RecursosNecesarios(6) = UCase("ns4:CSV")
			' Errores generales
			RecursosNecesarios(7) = UCase("faultstring")
			RecursosNecesarios(8) = UCase("<div class=""AEAT_bloque_errores"">")
			RecursosNecesarios(9) = UCase("NIF")
			RecursosNecesarios(10) = UCase("ns4:EstadoEnvio")
			RecursosNecesarios(11) = UCase("sii:TipoComunicacion")
			RecursosNecesarios(12) = UCase("NIF")
		End If

		' -----------------------------------------------------------------------------------
		' Obtengo las respuestas de hacienda
		' -----------------------------------------------------------------------------------
		inicio_tag = InStr(1, UCase(INFO), RecursosNecesarios(6), CompareMethod.Binary)
		fin_tag = InStr(1, UCase(INFO), "/" & RecursosNecesarios(6), CompareMethod.Binary)
		If inicio_tag = 0 And fin_tag = 0 Then
			' No hay respuesta de hacienda, la factura no se ha grabado.
			inicio_tag = InStr(1, UCase(INFO), RecursosNecesarios(4), CompareMethod.Binary)
			fin_tag = InStr(1, UCase(INFO), "/" & RecursosNecesarios(4), CompareMethod.Binary)
			If inicio_tag = 0 And fin_tag = 0 Then
				' No hay errores con codigo que justifiquen el no envio
				inicio_tag = InStr(1, UCase(INFO), RecursosNecesarios(7), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(INFO), "/" & RecursosNecesarios(7), CompareMethod.Binary)
				If inicio_tag = 0 And fin_tag = 0 Then
					' Tampoco hay ningun error con mensaje
					GrabarAnuladas = "ERROR No se consigue procesar el fichero, este contiene lo siguiente:" & vbCrLf & vbCrLf & INFO
					Exit Function
				Else
					' Error de servicio
					TextoError = Mid(INFO, inicio_tag + Len("/" & RecursosNecesarios(7)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(7)) - 1)
					If TextoError = "Remote host closed connection during handshake" Then
						GrabarAnuladas = "Error en el envio: El servidor de Hacienda ha cortado la comunicación con su PC. Inténtelo de nuevo mas tarde." & vbCrLf &
							"Si el error persiste, contacte asistencia técnica "
						Exit Function
					Else
						If InStr(UCase(TextoError), "DB2 NO") <> 0 Then
							GrabarAnuladas = "Error en el envio: El servidor de Hacienda devuelve el mensaje de que la conexión con ella no está disponible. Inténtelo de nuevo mas tarde." & vbCrLf &
							"Si el error persiste, contacte asistencia técnica "
							Exit Function
						Else
							If InStr(UCase(TextoError), "NOT SEND") <> 0 Then
								GrabarAnuladas = "Error en el envio: El servidor de Hacienda devuelve el mensaje de que la conexión con ella no está disponible. Inténtelo de nuevo mas tarde." & vbCrLf &
							"Si el error persiste, contacte asistencia técnica "
								Exit Function
							Else

								If Trim(TextoError) <> "" Then
									GrabarAnuladas = "Error en el envio: " & TextoError
									Exit Function
								Else
									GrabarAnuladas = "El fichero no se ha presentado en Hacienda, intente presentar de nuevo, si la incidencia persiste, contacte con soporte técnico"
									Exit Function
								End If


							End If
						End If
					End If
				End If
			Else
				'Codigo de error recogido, se procesan las respuestas por linea
			End If

		Else
			' Hay respuesta de hacienda
			If inicio_tag <> 0 And fin_tag <> 0 Then
				CSVBusqueda = Mid(INFO, inicio_tag + Len("/" & RecursosNecesarios(6)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(6)) - 1)

				inicio_tag = InStr(1, UCase(INFO), RecursosNecesarios(10), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(INFO), "/" & RecursosNecesarios(10), CompareMethod.Binary)
				If inicio_tag <> 0 And fin_tag <> 0 Then
					NifPresentador = Mid(INFO, inicio_tag + Len("/" & RecursosNecesarios(10)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(10)) - 1)
				End If


				inicio_tag = InStr(1, UCase(INFO), RecursosNecesarios(12), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(INFO), "/" & RecursosNecesarios(12), CompareMethod.Binary)
				If inicio_tag <> 0 And fin_tag <> 0 Then
					NifPresentador = Replace(Mid(INFO, inicio_tag + Len("/" & RecursosNecesarios(12)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(12)) - 1), vbCrLf, "")
				End If
			End If

		End If

		temp = INFO
		Do While 1
			inicio_tag = InStr(1, UCase(temp), RecursosNecesarios(0), CompareMethod.Binary)
			fin_tag = InStr(1, UCase(temp), "/" & RecursosNecesarios(0), CompareMethod.Binary)
			If inicio_tag = 0 Then
				Exit Do
			Else
				' Memorizo la respuesta de Hacienda (correcta, error parcial, error total)
				ReDim Preserve ElementosNecesarios(CInt(cont1))
				ElementosNecesarios(cont1) = Mid(temp, inicio_tag, fin_tag - inicio_tag)
				temp = Mid(temp, CInt(fin_tag + Len("/" & RecursosNecesarios(0) & ">")))
				' Paso al siguiente elemento.
				cont1 = cont1 + 1
			End If
		Loop

		MainMenu.SharedSubs.OpenTable(ObjectFile, Empresa, "NSSII", DatosDir)
		Try

			ObjectFile.MoveFirst()

			' Analizo todas las respuestas
			For cont1 = 0 To UBound(ElementosNecesarios)

				' Obtengo el Num Serie Fac y la fecha
				inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(1), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(1), CompareMethod.Binary)

				NumSerieFac = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(1)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(1)) - 1)

				inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(2), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(2), CompareMethod.Binary)
				FechaFac = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(2)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(2)) - 1)

				' Obtengo el estado de la factura
				inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(3), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(3), CompareMethod.Binary)
				Estado = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(3)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(3)) - 1)

				' Obtengo los errores
				If UCase(Estado) = "CORRECTO" Then
					TipoCom = ""
					TextoError = ""
					' NO hay Errores 
				Else
					inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(4), CompareMethod.Binary)
					fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(4), CompareMethod.Binary)
					TipoCom = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(4)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(4)) - 1)
					inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(5), CompareMethod.Binary)
					fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(5), CompareMethod.Binary)
					TextoError = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(5)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(5)) - 1)
					TextoError = LimpiarErroresLetrasXMLHacienda(TextoError)
				End If

				' Obtengo el ID de la factura para grabarlo
				inicio_tag = InStr(1, UCase(ElementosNecesarios(cont1)), RecursosNecesarios(9), CompareMethod.Binary)
				fin_tag = InStr(1, UCase(ElementosNecesarios(cont1)), "/" & RecursosNecesarios(9), CompareMethod.Binary)
				If Val(inicio_tag) <> 0 And Val(fin_tag) <> 0 Then
					NifEmisor = Mid(ElementosNecesarios(cont1), inicio_tag + Len("/" & RecursosNecesarios(9)), fin_tag - inicio_tag - Len("/" & RecursosNecesarios(9)) - 1)
				Else
					NifEmisor = ""
				End If

				For cont2 = 0 To UBound(ArrayInfoOriginal) - 1
					ArrayElementosNecesarios = Split(CStr(ArrayInfoOriginal(cont2)), vbTab)
					If ArrayElementosNecesarios.Length > 16 Then
						If ArrayElementosNecesarios(7) = NumSerieFac Then
							IDFac = CStr(ArrayElementosNecesarios(15))
							Exit For
						End If
					End If
				Next

				ObjectFile.Filter("ID =" & IDFac, 0, 2000000000, "", "")
				ObjectFile.MoveFirst()

				If ObjectFile.RecordCount <> 0 Then
					Do While Not ObjectFile.Eof

						Dim TempOF As String = ObjectFile.KField(NSFileControl4.ucFieldConstants.Documento).Trim

						If UCase(Estado) = "CORRECTO" Or TipoCom = "3001" Then
							' -------------------------------------------
							' Es anulada
							'--------------------------------------------
							ObjectFile.Edit()
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Valor) = "1"
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion) = "ANULADO"
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Codigo) = "Factura anulada el " & Format(Now, "dd/MM/yy") & " a las " & Now.TimeOfDay.ToString() & " por el usuario " & User
							If TipoCom = "3001" Then
								ObjectFile.KField(NSFileControl4.ucFieldConstants.Documento) = Now & " Estado: " & Estado & ".  " & vbCrLf & TipoCom & TextoError & vbCrLf & vbCrLf & TempOF
							Else
								ObjectFile.KField(NSFileControl4.ucFieldConstants.Documento) = Now & " Estado: ANULADO.  " & vbCrLf & vbCrLf & TempOF
							End If

							Estado = "ANULADO"
						Else
							' -------------------------------------------
							' Es emitida 
							'--------------------------------------------
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Valor) = "0"
							ObjectFile.KField(NSFileControl4.ucFieldConstants.CodigoPostal) = CSVBusqueda
							ObjectFile.KField(NSFileControl4.ucFieldConstants.BaseImponible) = Trim(TipoCom & " " & TextoError)
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion) = Estado

							ObjectFile.KField(NSFileControl4.ucFieldConstants.Documento) = Now & " Estado: " & Estado & ".  " & vbCrLf & TipoCom & TextoError & vbCrLf & vbCrLf & TempOF
							ObjectFile.KField(NSFileControl4.ucFieldConstants.Periodo) = "EMITIDAS"
						End If

						ObjectFile.Update()
						ObjectFile.MoveNext(True)
					Loop
				End If
				IDFac = ""
			Next

		Catch ex As Exception
				Err = "ERROR :" & ex.ToString
		Finally
			ObjectFile.CloseDB()
		End Try

		If Err <> "" Then
			GrabarAnuladas = Err
		Else
			GrabarAnuladas = "OK"
		End If
	End Function
	Public Function LeerTodas(ByVal Filtro As String) As String
		' ***********************************************
		' Funcion que nos devuelve las facturas del libro y periodo indicados,
		' una por linea y con los campos separados por tabuladores
		' ***********************************************

		Dim ObjectFile As NSFileControl4.NSFile
		ObjectFile = New NSFileControl4.NSFile("", "", False)
		Dim Filtros() As String = Split(Filtro, "|")
		Dim Texto As New System.Text.StringBuilder
		Dim Cont As Long
		Dim cont1 As Long
		Dim Err As String = ""

		MainMenu.SharedSubs.OpenTable(ObjectFile, Empresa, "NSSII", DatosDir)
        Dim Perio As Integer = Val(Filtros(1))
        Filtros(1) = Perio.ToString("00")

        Try

            ObjectFile.Filter("LIBRO REGISTRO = " & Trim(Filtros(0)) & " AND PERIODO = " & Filtros(1), 0, 2000000000, "", "")
            ObjectFile.MoveFirst()

            Do While ObjectFile.Eof = False

                cont = cont + 1

                Select Case UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim)
                    Case "ACEPTADOCONERRORES"
                        Texto.Append("<b><font color=darkorange>" & UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim) & "</font color=darkorange></b>" & Chr(9))
                    Case "ANULADO"
                        Texto.Append("<b><font color=grey>" & UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim) & "</font color=grey></b>" & Chr(9))
                    Case "CORRECTO"
                        Texto.Append("<b>" & UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim) & "</b>" & Chr(9))
                    Case "INCORRECTO"
                        Texto.Append("<b><font color=orangered>" & UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim) & "</font color=orangered></b>" & Chr(9))
                    Case Else
                        Texto.Append("<b>" & UCase(ObjectFile.KField(NSFileControl4.ucFieldConstants.Autorizacion).Trim) & "</b>" & Chr(9))
                End Select

                For cont1 = 1 To 14
                    Texto.Append(ObjectFile.KField(cont1).Trim & Chr(9))
                Next
                Texto.Append(ObjectFile.KField(NSFileControl4.ucFieldConstants.CodigoPostal).Trim & Chr(9))
                Texto.Append(ObjectFile.KField(NSFileControl4.ucFieldConstants.InternetExplorer).Trim & Chr(9))
                Texto.Append("Images\bt2\spanishrevenue.png" & Chr(9))
                Texto.Append("Images\bt2\InvoiceSearch.png" & Chr(9))

                If (cont Mod 2) = 0 Then
                    Texto.Append("odd")
                Else
                    Texto.Append("even")
                End If

                Texto.Append(vbCrLf)
                ObjectFile.MoveNext(True)
            Loop
        Catch ex As Exception
            Err = ex.Message

        Finally
            ObjectFile.CloseDB()

        End Try


		If Err = "" Then
			Err = Texto.ToString()
		End If
		LeerTodas = Err
	End Function


End Class
