' Quicksorts data in two ways: string and double values are sorted indirectly by reordering the
' subscript array XRegs, while integer arrays are reordered directly. Callers fill varWords or
' varDoubles and XRegs first, then call ManualQSSA or ManualQSDA. Afterward the values stay put
' and XRegs lists their subscripts in ascending order of value. SortLong reorders and returns the
' array it receives.
Option Strict Off
Option Explicit On 

Public Class NQSort
	'Quicksort
	'Sort String Array
	Public varWords() As String
	'Sort Double Array
	Public varDoubles() As Double
	
	Private Sub NQSortStr(ByVal LowerBound As Integer, ByVal UpperBound As Integer)
		Dim I As Integer
		Dim J As Integer
		Dim Pivot As String
		Dim temp As String
		Dim n As Integer
		I = LowerBound
		J = UpperBound
		' The / yields a Double that is rounded to even when used as a subscript, so bounds 0 and
		' 3 give slot 2 and bounds 0 and 1 give slot 0.
		Pivot = varWords(XRegs((I + J) / 2))
		Do
			temp = varWords(XRegs(I))
			Do While temp < Pivot
				I = I + 1
				If I > UpperBound Then Exit Do
				temp = varWords(XRegs(I))
			Loop
			
			temp = varWords(XRegs(J))
			Do While temp > Pivot
				J = J - 1
				If J < LowerBound Then Exit Do
				temp = varWords(XRegs(J))
			Loop
			
			' Only subscripts are swapped, so the strings in varWords never move.
			If I <= J Then
				n = XRegs(I)
				XRegs(I) = XRegs(J)
				XRegs(J) = n
				I = I + 1
				J = J - 1
			End If
		Loop Until I > J
		' Each side recurses only while it still spans at least two slots.
		If J > LowerBound Then Call NQSortStr(LowerBound, J)
		If I < UpperBound Then Call NQSortStr(I, UpperBound)
	End Sub
	
	Public Sub ManualQSSA()
		Call NQSortStr(0, UBound(varWords))
	End Sub
	
	Public Sub ManualQSDA()
		Call NQSort2(0, UBound(varDoubles))
	End Sub
	
	''' <summary>
	''' Must hold at least UBound+1 valid subscripts of the array being sorted, such as 0 through n.
	''' </summary>
	Public XRegs() As Integer 'Subscripts register
	
	Private Sub NQSort2(ByVal LowerBound As Integer, ByVal UpperBound As Integer)
		Dim I As Integer
		Dim J As Integer
		Dim Pivot As Double
		Dim temp As Double
		I = LowerBound
		J = UpperBound
		Pivot = varDoubles(XRegs((I + J) / 2))
		Do
			temp = varDoubles(XRegs(I))
			Do While temp < Pivot
				I = I + 1
				If I > UpperBound Then Exit Do
				temp = varDoubles(XRegs(I))
			Loop
			
			temp = varDoubles(XRegs(J))
			Do While temp > Pivot
				J = J - 1
				If J < LowerBound Then Exit Do
				temp = varDoubles(XRegs(J))
			Loop
			
			If I <= J Then
				temp = XRegs(I)
				XRegs(I) = XRegs(J)
				XRegs(J) = temp
				I = I + 1
				J = J - 1
			End If
		Loop Until I > J
		If J > LowerBound Then Call NQSort2(LowerBound, J)
		If I < UpperBound Then Call NQSort2(I, UpperBound)
	End Sub
	
	Private varLong() As Integer
	Public Function SortLong(ByVal LongArray() As Integer) As Integer ()
		' Arrays are references, so the caller's array is sorted in place and that same array is
		' returned.
		varLong = LongArray
		Call NQSort4(0, UBound(varLong))
		SortLong = varLong
	End Function
	
	Private Sub NQSort4(ByVal LowerBound As Integer, ByVal UpperBound As Integer)
		Dim temp As Integer
		Dim I As Integer
		Dim J As Integer
		Dim Pivot As Integer
		I = LowerBound
		J = UpperBound
		Pivot = varLong((I + J) / 2)
		Do
			temp = varLong(I)
			Do While temp < Pivot
				I = I + 1
				If I > UpperBound Then Exit Do
				temp = varLong(I)
			Loop
			
			temp = varLong(J)
			Do While temp > Pivot
				J = J - 1
				If J < LowerBound Then Exit Do
				temp = varLong(J)
			Loop
			
			If I <= J Then
				temp = varLong(I)
				varLong(I) = varLong(J)
				varLong(J) = temp
				I = I + 1
				J = J - 1
			End If
		Loop Until I > J
		
		If J > LowerBound Then Call NQSort4(LowerBound, J)
		If I < UpperBound Then Call NQSort4(I, UpperBound)
	End Sub
End Class
