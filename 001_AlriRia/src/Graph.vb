Imports System.Web.Script.Serialization
Imports NSFileControl4

Partial Public Class WSChart
	<Serializable>
	Public Class Graph
		Public Titulo As String = ""
		Public Periodo As Periodo = WSChart.Periodo.Mensual
		Public Acumulado As String = ""
		Public Tipo As TipoGrafico = WSChart.TipoGrafico.Barra
		Public Series As New Dictionary(Of String, Menu)
		Private Outside As Boolean = True
		''' <summary>
		''' Outside marks that serialization is already running. JavaScriptSerializer reads this
		''' property while serializing Me, and that inner read returns an empty string instead of
		''' recursing. The setter ignores its value.
		''' </summary>
		Property JSON As String
			Get
				If Outside = False Then Return ""
				Outside = False

				Dim JSS As New JavaScriptSerializer
				Dim S As String = JSS.Serialize(Me)
				Outside = True

				Return S
			End Get
			Set(value As String)

			End Set
		End Property

		''' <summary>
		''' Series are keyed by the value of the menu's first item, and a repeated key replaces the
		''' earlier series.
		''' </summary>
		Public Sub AddSerie(ByVal Serie As Menu)
			If Series.ContainsKey(Serie.Items(0).Value) Then
				Series(Serie.Items(0).Value) = Serie
			Else
				Series.Add(Serie.Items(0).Value, Serie)
			End If
		End Sub

		Public Sub EditSerie(ByVal Serie As Menu)
			Series(Serie.Items(0).Value) = Serie
		End Sub

		Public Sub RemoveSerie(ByVal Key As String)
			Series.Remove(Key)
		End Sub
	End Class
End Class
