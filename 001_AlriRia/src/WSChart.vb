Imports System.IO
Imports NSFileControl4
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Linq
Imports System.Collections.Generic

Public Class WSChart
	Public User As String = ""
	Public AppPath As String = ""
	Public Menu As Menu
	Public ID As String = ""
	Public UserName As String = ""

	Dim Empresa As String = ""
	Dim ConfigDir As String = ""
	Dim DatosDir As String = ""
	''' <summary>
	''' Space(2) fixes the length at two characters, so the FileGet call in the constructor reads
	''' two characters from the company file into it.
	''' </summary>
	Dim comun As String = Space(2)
	Dim PlanC As String = ""
	Dim Emp As String = ""
	Dim GrafDir As String = ""

#Region "Constructor"
	''' <summary>
	''' Resolves the company file and reads its code at position 1. From that code it derives PlanC,
	''' the data file every query opens. The Graficos folder under ConfigDir holds one JSON file per
	''' chart and is created if it is absent.
	''' </summary>
	Sub New(ConfigDir1 As String, DatosDir1 As String, Empresa1 As String)
		ConfigDir = ConfigDir1
		DatosDir = DatosDir1
		Empresa = Empresa1

		' A value containing a backslash is taken as a full path; otherwise Empresa "X" becomes
		' DatosDir & "X.nst".
		If Empresa1.Contains("\") Then
			Emp = Empresa
		Else
			Emp = DatosDir & Empresa & ".nst"
		End If

		' A missing company file raises error 50500.
		If Not File.Exists(Emp) Then
			Err.Raise(50500, , "La empresa no existe: " & Empresa)
		End If

		Dim fn As Integer = FreeFile()
		FileOpen(fn, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
		FileGet(fn, comun, 1)
		FileClose(fn)

		' For example, code "01" yields DatosDir & "PLANC01.NSD".
		PlanC = DatosDir & "PLANC" & comun & ".NSD"

		GrafDir = ConfigDir & "Graficos\"

		If Not Directory.Exists(GrafDir) Then
			Directory.CreateDirectory(GrafDir)
		End If
	End Sub
#End Region

	''' <summary>
	''' Dispatches a pipe-separated command: the first field is the operation, the second the chart
	''' name, and the third (WRITE only) the JSON text. Fields after the third are dropped, so JSON
	''' containing "|" is cut off there. Unknown operations return an empty string, and caught
	''' failures return text starting with "ERROR".
	''' </summary>
	Public Function GraphVarios(ByVal Opcion As String) As String
		Dim VarOpcion() As String = Opcion.Split("|")
		Dim s As String

		Select Case VarOpcion(0)
			Case "BALANCE"
				s = Balance(RutaGrafico(VarOpcion(1)))
			Case "READ"
				' RutaGrafico returns Nothing for a rejected name, and File.Exists(Nothing) is
				' False, so such a name reads as empty.
				Dim Archivo As String = RutaGrafico(VarOpcion(1))

				Try
					If File.Exists(Archivo) Then
						s = File.ReadAllText(Archivo)
					Else
						s = ""
					End If
				Catch ex As Exception
					s = "ERROR " & ex.Message
				End Try
			Case "WRITE"
				Try
					' A rejected name gives Nothing, which WriteAllText refuses with an exception
					' that lands in the catch.
					File.WriteAllText(RutaGrafico(VarOpcion(1)), VarOpcion(2))
					' Echoes the stored text back to the caller.
					s = VarOpcion(2)
				Catch ex As Exception
					s = "ERROR El nombre no puede contener caracteres no válidas para nombres de archivo: " & ex.Message
				End Try
			Case "DATA"
				s = GraphData()
			Case "BORRAR"
				Dim Fichero As String = RutaGrafico(VarOpcion(1))
				Try
					If File.Exists(Fichero) Then
						File.Delete(Fichero)
					End If
					' Deleting a file that does not exist, or using a rejected name, still reports
					' OK.
					s = "OK"
				Catch ex As Exception
					s = "ERROR " & ex.Message
				End Try
			Case "LIST"
				s = GraficoList()
			Case Else
				s = ""
		End Select

		Return s
	End Function

	''' <summary>
	''' Maps a chart name to its .json file inside GrafDir. Both paths are normalized by GetFullPath
	''' before the prefix test, so a name such as "..\x" that resolves outside the folder yields
	''' Nothing. A name GetFullPath cannot parse also yields Nothing.
	''' </summary>
	Private Function RutaGrafico(ByVal Nombre As String) As String
		Try
			Dim Base As String = Path.GetFullPath(GrafDir)
			Dim Ruta As String = Path.GetFullPath(Path.Combine(Base, Nombre & ".json"))

			If Not Ruta.StartsWith(Base, StringComparison.OrdinalIgnoreCase) Then Return Nothing

			Return Ruta
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Reads a saved chart definition and returns the account lines from GetBalData for every
	''' series, concatenated in dictionary order. An absent file yields an empty string. Items 1 to
	''' 6 of each series menu supply the account range, account list, mode, level and sign settings.
	''' </summary>
	Public Function Balance(ByVal JsonFile As String) As String
		Dim Serie As New Menu
		Dim Plan As New NSFile("", "", False)

		If Not File.Exists(JsonFile) Then Return ""

		Dim JSS As New JavaScriptSerializer
		Dim Graph As Graph = JSS.Deserialize(Of Global.AlriRia.WSChart.Graph)(File.ReadAllText(JsonFile))

		Dim S As New StringBuilder

		' The plan file is opened once, shared by all series, and closed after the loop.
		Plan.OpenFile(PlanC, System.Reflection.Assembly.GetExecutingAssembly())

		For Each Key As String In Graph.Series.Keys
			Serie = Graph.Series(Key)

			S.Append(GetBalData(Plan, Serie.GetValue(1), Serie.GetValue(2), Serie.GetValue(3), Serie.GetValue(4), Serie.GetValue(5), Serie.GetValue(6), Graph.Periodo, Graph.Acumulado))
		Next

		Plan.CloseDB()
		Return S.ToString
	End Function

	''' <summary>
	''' Returns one tab-separated line per matching account: its first two fields, the debit and
	''' credit totals, and their sum. DHS and HaberAlPositivo are not read here.
	''' </summary>
	Public Function GetBalData(ByVal Plan As NSFileControl4.NSFile, ByVal DesdeCuenta As String, ByVal HastaCuenta As String, ByVal Cuentas As String, ByVal DHS As String, ByVal Nivel As String, ByVal HaberAlPositivo As String, ByVal Periodo As String, ByVal Acumulado As String) As String
		Dim Debe As Double
		Dim Haber As Double
		Dim Filter As String

		Dim CadActual As New System.Text.StringBuilder()

#Region " Leer Fichero "
		Filter = ""
		Debe = 0

		If DesdeCuenta.Trim > "" Then
			Filter = "CUENTA => " + DesdeCuenta + " AND CUENTA <= " + HastaCuenta
		End If

		If Main1.GET_TOTAL("GraficosDesde", Empresa) <> "" Then
			Filter += " desde fecha >=" & Main1.GET_TOTAL("GraficosDesde", Empresa)
		End If

		' Listed accounts are joined with "+", so "430+431" becomes "(CUENTA = 430 OR CUENTA =
		' 431) ", OR-ed after any range condition.
		If Cuentas.Trim > "" Then
			If Filter > "" Then Filter += " OR "
			Filter += "("

			Dim Aux() As String = Cuentas.Split("+")

			For J As Integer = 0 To Aux.Length - 1
				If J > 0 Then
					Filter += " OR "
				End If

				Filter += "CUENTA = " & Aux(J)
			Next

			Filter += ") "
		End If

		' Val turns the level text into a number, so an empty or non-numeric level becomes 0.
		Filter += " AND NIVEL = " & Val(Nivel)

		With Plan
			.Filter(Filter, 0, 2000000000, "", "")
			.MoveFirst()

			While Not .Eof()
				Debe = 0
				Haber = 0

				' Fields 12 and 13 are each summed over slots 0 to 12; Debe and Haber are reset
				' for every record.
				For J As Integer = 0 To 12
					Debe += CDbl(.KField(12, J))
					Haber += CDbl(.KField(13, J))
				Next

				CadActual.Append(.KField(1, 0) & vbTab)
				CadActual.Append(.KField(2, 0) & vbTab)
				CadActual.Append(CStr(Debe) & vbTab)
				CadActual.Append(CStr(Haber) & vbTab)
				CadActual.Append(CStr(Debe + Haber) & vbCrLf)

				.MoveNext(True)
			End While
		End With
#End Region

		Return CadActual.ToString
	End Function

	''' <summary>
	''' Builds one NSChart per .json file in GrafDir and returns them all serialized through
	''' MultiChart. The number of groups per chart follows the period: 13 for monthly (an opening
	''' slot plus twelve months), 4 for quarterly and 1 for annual. These counts match the length of
	''' the lists GetData returns.
	''' </summary>
	Function GraphData() As String
		Dim MClass As New MultiChart
		Dim di As New IO.DirectoryInfo(GrafDir)
		Dim aryFi As IO.FileInfo() = di.GetFiles("*.json")

		Dim sb As New StringBuilder
		For Each FI As IO.FileInfo In aryFi
			Dim json As String = File.ReadAllText(FI.FullName)

			Dim JSS As New JavaScriptSerializer
			Dim Graph As Graph = JSS.Deserialize(Of Global.AlriRia.WSChart.Graph)(json)

			Dim Periodos() As String
			Dim NumPeriodos As Integer = 0

			Select Case Graph.Periodo
				Case AlriRia.WSChart.Periodo.Trimestral
					Periodos = {"1", "2", "3", "4"}
					NumPeriodos = 4
				Case AlriRia.WSChart.Periodo.Anual
					Periodos = {"Anual"}
					NumPeriodos = 1
				Case Else
					Periodos = {"ap", "ene", "feb", "mar", "abr", "may", "jun", "jul", "ago", "sep", "oct", "nov", "dic"}
					NumPeriodos = 13
			End Select

			' Arrays are declared with upper bound Count, one slot more than the series need; only
			' indexes 0 to Count - 1 are filled.
			Dim Data(Graph.Series.Count) As List(Of Double)
			Dim Anno(Graph.Series.Count) As String

			Dim chart As New NSChart
			' The caption is the file name without its extension.
			chart.Caption = FI.Name.Substring(0, FI.Name.Length - FI.Extension.Length)

			chart.ChartType = Graph.Tipo
			chart.AddTitle(Graph.Titulo, 0, "1em Comic Sans MS", "black")
			chart.ShowGroupLegends = True

			Dim Menu As New Menu
			Dim items As New Collection
			Dim J As Integer = -1
			' For a pie or donut type (ChartType above 1) with an annual period, all series share
			' one chart series. Each key becomes its own group with a single value, and each
			' series' item 7 is appended to a comma-separated colour list.
			If CInt(chart.ChartType) > 1 And Graph.Periodo = Periodo.Anual Then
				Dim Name As String = "my test"

				chart.AddSeries(Name, "Red", "Blue", True)

				For Each Key As String In Graph.Series.Keys
					J += 1
					Anno(J) = Key
					Menu = DirectCast(Graph.Series(Key), Menu)
					Data(J) = GetData(Menu.GetValue(1), Menu.GetValue(2), Menu.GetValue(3), Menu.GetValue(4), Menu.GetValue(5), Menu.GetValue(6), Graph.Periodo, Graph.Acumulado)
					If chart.PieChartColors.Length > 0 Then
						chart.PieChartColors += "," & Menu.GetValue(7)
					Else
						chart.PieChartColors = Menu.GetValue(7)
					End If

				Next

				For J = 0 To NumPeriodos - 1
					For K = 0 To Graph.Series.Count - 1
						Dim G As New NSChart.Group
						G.Title = Anno(K)
						G.AddValue(Name, Data(K)(J), Anno(K) & " " & Data(K)(J), "")

						chart.AddGroup(G)
					Next
				Next

			Else
				' In every other case there is one chart series per key, coloured by items 7 and
				' 8, and one group per period holding a value from every series; for example,
				' group "mar" holds Data(K)(3) for each K.
				For Each Key As String In Graph.Series.Keys
					J += 1
					Anno(J) = Key
					Menu = DirectCast(Graph.Series(Key), Menu)
					chart.AddSeries(Key, Menu.GetValue(7), Menu.GetValue(8), True)
					Data(J) = GetData(Menu.GetValue(1), Menu.GetValue(2), Menu.GetValue(3), Menu.GetValue(4), Menu.GetValue(5), Menu.GetValue(6), Graph.Periodo, Graph.Acumulado)
				Next
				For J = 0 To NumPeriodos - 1
					Dim G As New NSChart.Group
					For K = 0 To Graph.Series.Count - 1
						G.Title = Periodos(J)
						G.AddValue(Anno(K), Data(K)(J), Periodos(J) & " " & Data(K)(J), "")
					Next
					chart.AddGroup(G)
				Next
			End If

			MClass.Charts.Add(chart)
		Next

		Return MClass.JSON
	End Function

	''' <summary>
	''' Returns the values for one series, one per period, summed over every account matching a
	''' filter built as in GetBalData.
	''' </summary>
	Function GetData(ByVal DesdeCuenta As String, ByVal HastaCuenta As String, ByVal Cuentas As String, ByVal DHS As String, ByVal Nivel As String, ByVal HaberAlPositivo As String, ByVal Periodo As String, ByVal Acumulado As String) As List(Of Double)
		Dim Data As New List(Of Double)
		Dim Filter As String = ""
		Dim Aux() As String

		If DesdeCuenta.Trim > "" Then
			Filter = "CUENTA => " + DesdeCuenta + " AND CUENTA <= " + HastaCuenta
		End If

		If Cuentas.Trim > "" Then
			If Filter > "" Then Filter += " OR "
			Filter += "("

			Aux = Cuentas.Split("+")

			For J As Integer = 0 To Aux.Length - 1
				If J > 0 Then
					Filter += " OR "
				End If

				Filter += "CUENTA = " & Aux(J)
			Next

			Filter += ") "
		End If

		Filter += " AND NIVEL = " & Val(Nivel)

		Dim AlReves As Boolean = False

		' AlReves flips the sign of the output values when the sign flag is "1".
		If HaberAlPositivo = "1" Then AlReves = True

		HaberAlPositivo = ""

		' Meses accumulates slots 0 to 12 over all matching records; slot 0 is the opening slot
		' shown as "ap".
		Dim Meses(14) As Double
		Dim Debe As Double = 0.0
		Dim Haber As Double = 0.0

		With New NSFile("", "", False)
			.OpenFile(PlanC, System.Reflection.Assembly.GetExecutingAssembly())
			.Filter(Filter, 0, 2000000000, "", "")
			.MoveFirst()

			While Not .Eof()
				For J As Integer = 0 To 12
					' DHS picks the amount: "0" adds fields 12 and 13, "1" takes field 12 only,
					' and "2" takes field 13 only.
					Select Case DHS
						Case "0"
							Haber = CDbl(.KField(12, J)) + CDbl(.KField(13, J))

							If HaberAlPositivo = "1" And Haber < 0 Then Haber = -Haber

							Meses(J) += Haber

						Case "1"
							Meses(J) += CDbl(.KField(12, J))

						Case "2"
							Debe = CDbl(.KField(13, J))

							If HaberAlPositivo = "1" Then Debe = -Debe

							Meses(J) += Debe
					End Select
				Next

				.MoveNext(True)
			End While

			.CloseDB()
		End With

		' For accumulated series, output stops at the last non-zero slot. If activity ends in slot
		' 7, NumMeses is 7 and the later slots are padded below. With no activity at all, NumMeses
		' stays 12.
		Dim NumMeses As Integer = 12

		If Acumulado = "1" Then
			For J As Integer = 12 To 0 Step -1
				If Meses(J) <> 0.0 Then
					NumMeses = J
					Exit For
				End If
			Next
		End If

		Dim Total As Double = 0

		' Monthly ("0") emits one value per slot, as running totals if accumulated. Quarterly
		' ("1") emits at slots 3, 6, 9 and 12, so the first quarter also takes slot 0; the total
		' resets after each emit unless accumulated. Annual ("2") only sums here.
		For J As Integer = 0 To NumMeses
			Select Case Periodo
				Case "0"
					If AlReves Then
						Meses(J) = -Meses(J)
					End If

					If Acumulado = "1" Then
						Total += Meses(J)
						Data.Add(Total)
					Else
						Data.Add(Meses(J))
					End If
				Case "1"
					Total += Meses(J)

					If J > 0 And J Mod 3 = 0 Then
						If AlReves Then
							Data.Add(-Total)
						Else
							Data.Add(Total)
						End If

						If Acumulado <> "1" Then Total = 0
					End If
				Case "2"
					Total += Meses(J)
			End Select
		Next

		' Annual output is a single value, the sum of slots 0 to NumMeses.
		If Periodo = "2" Then
			If AlReves Then
				Total = -Total
			End If
			Data.Add(Total)
		End If

		' Pads truncated accumulated output to full length. Monthly adds zeros up to 13 values.
		' For quarterly with NumMeses 7, J 9 repeats the running total (9 - 7 < 3) and J 12 adds
		' 0, giving 4 values.
		If NumMeses < 12 Then
			For J As Integer = NumMeses + 1 To 12
				Select Case Periodo
					Case "0"
						Data.Add(0.0)
					Case "1"
						If J Mod 3 = 0 Then
							If J - NumMeses < 3 Or J = 3 Then
								Data.Add(If(AlReves, -Total, Total))
							Else
								Data.Add(0.0)
							End If
						End If
				End Select
			Next
		End If

		Return Data
	End Function

	''' <summary>
	''' Lists saved charts one per line, tab-separated: "EDIT", the name with its five-character
	''' ".json" suffix removed, and an icon path.
	''' </summary>
	Public Function GraficoList() As String
		Dim di As New IO.DirectoryInfo(GrafDir)
		Dim aryFi As IO.FileInfo() = di.GetFiles("*.json")
		Dim fi As IO.FileInfo
		Dim sb As New StringBuilder

		For Each fi In aryFi
			sb.Append("EDIT" & vbTab & fi.Name.Substring(0, fi.Name.Length - 5) & vbTab & "/images/borrar.png" & vbCrLf)
		Next

		Return sb.ToString
	End Function

	''' <summary>
	''' Saves the current Menu as a chart, with item 0 naming the file and Menu.JSON as its content.
	''' A rejected name makes WriteAllText throw, which is reported as ERROR.
	''' </summary>
	Function GraficosGrabar() As String
		Try
			File.WriteAllText(RutaGrafico(Menu.GetValue(0)), Menu.JSON)

			Return "OK"
		Catch ex As Exception
			Return "ERROR " & ex.Message
		End Try
	End Function

	<Serializable>
	Public Class MultiChart
		Public Charts As New List(Of NSChart)

		Private Outside As Boolean = True
		''' <summary>
		''' This is the same re-entry guard as Graph.JSON: while the serializer walks Me it reads
		''' this property, and that inner call returns an empty string instead of recursing.
		''' </summary>
		ReadOnly Property JSON As String
			Get
				If Outside = False Then Return ""
				Outside = False

				Dim JSS As New JavaScriptSerializer
				Dim S As String = JSS.Serialize(Me)
				Outside = True

				Return S
			End Get
		End Property
	End Class

	''' <summary>
	''' The underlying values 0, 1 and 2 are the period codes that GetData compares as strings.
	''' </summary>
	Public Enum Periodo As Integer
		Mensual = 0
		Trimestral = 1
		Anual = 2
	End Enum

	Public Enum TipoGrafico As Integer
		Barra = 0
		Linea = 1
		Tarta = 2
		Donut = 3
	End Enum
End Class
