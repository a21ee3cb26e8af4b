' Builds a semicolon-separated cost report from the company's EXTRA table for the date range in
' Menu values 0 and 1. Each row gets a cost group and subgroup from the user's glossary CSV, and
' records whose account isn't in the glossary are skipped. PDFs for kept rows are copied under a
' generated reference and zipped if any exist. AppPath, DatosDir, Menu and UserName must be set
' first.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Web
Public Class BetelWS
	Public AppPath As String = ""
	Public DatosDir As String = ""
	Public Menu As AlriRia.Menu
	Public ID As String = ""
	Public UserName As String = ""


	Function BetelGestionFin2() As String
		Dim found As Boolean = False
		Dim RefArx As String = ""
		Dim PdfFile As String = ""
		Dim Glosario As String = ""
		Dim FileName = AppPath & "\betel\" & UserName & "\glosario.csv"
		If File.Exists(FileName) Then
			Glosario = File.ReadAllText(AppPath & "\betel\" & UserName & "\glosario.csv").Replace(vbLf, "")
		Else
			Return "ERROR El archivo " & FileName & " no existe"
		End If
		' Line feeds were removed, so splitting on carriage return gives one glossary row per
		' element; GetGrupoCoste treats row 0 as a header.
		Dim G() As String = Glosario.Split(vbCr)
		Dim Final = New System.Text.StringBuilder
		Final.Append($"REF.ARX.;PROVEEDOR;FECHA PAGO;CUENTA;CUENTAOK;ASIENTO;CONCEPTO;FORMA DE PAGO;IMPORTE;NOTAS;GRUPO COSTE;SUBGRUPO COSTE;IMAGEN{vbCrLf}")
		Dim wAsiento As String = ""
		Dim NumAsiento = 0
		Dim Filter = "FECHA >= " & Menu.GetValue(0) & " AND FECHA <= " & Menu.GetValue(1) & " AND DIARIO < A"
		Dim m1 = New NSFileControl4.NSFile
		MainMenu.SharedSubs.OpenTable(m1, Menu.Empresa, "EXTRA", DatosDir)
		Dim Path As String = DatosDir & Menu.Empresa & "\"
		Dim ExportPath = AppPath & "\Downloads\Zip\"
		If Directory.Exists(ExportPath) Then Directory.Delete(ExportPath, True)
		Dim Prefix = Menu.GetValue(2)
		Directory.CreateDirectory(ExportPath)
		Dim SourceFile = ""
		With m1
			Try
			.Filter(Filter)
			.MoveFirst()
			Do While Not .EOF
				' The counter restarts for each entry, so three records of one entry get suffixes
				' 00, 01 and 02.
				If wAsiento <> .KField(3) Then
					NumAsiento = 0
					wAsiento = .KField(3)
				End If
				Dim Cuenta As String = .KField(2).Trim
				Dim grupoCoste As String = GetGrupoCoste(Cuenta, G, 3)
				If grupoCoste = "NO" Then GoTo cicle
				' Field 3 needs at least six characters for Substring(3, 3).
				RefArx = Prefix & .KField(3).Substring(3, 3) & Format(NumAsiento, "00")
				PdfFile = ""

				SourceFile = Path & Main1.CFECHA(m1.KField(1)) & m1.KField(3) & m1.KField(2) & ".pdf"

				If File.Exists(SourceFile) Then
					found = True
					File.Copy(SourceFile, ExportPath & RefArx & ".pdf")
					PdfFile = RefArx
				End If
				Dim importe As Double = .KField(6)
				Dim SubGrupoCoste As String = GetGrupoCoste(Cuenta, G, 1)
				Final.Append($"{RefArx};;")
				Final.Append($"{.KField(1)};{Cuenta};{.KField(2)};{.KField(3)};{.KField(4)};;{.KField(6)};{.Fields("Notas")};{grupoCoste};{SubGrupoCoste};{PdfFile}")
				Final.Append(vbCrLf)
				NumAsiento += 1

cicle:
				.MoveNext(True)
			Loop
			Finally
			.CloseDB()
			End Try
		End With
		If found Then
			Dim Zip = AppPath & "\Downloads\" & Menu.Id.Substring(0, 8) & ".zip"
			' CreateFromDirectory fails if the target zip already exists, so the old one is
			' removed first.
			If File.Exists(Zip) Then File.Delete(Zip)
			System.IO.Compression.ZipFile.CreateFromDirectory(ExportPath, Zip)
		End If
		Return Final.ToString
	End Function
	Function GetGrupoCoste(Cuenta As String, G() As String, Field As Integer) As String
		' The loop starts at 1 to skip the header, and the first row that begins with the account
		' wins, so an empty account matches row 1.
		For i = 1 To G.GetUpperBound(0)
			If G(i).StartsWith(Cuenta) Then
				Dim Values = G(i).Split(";"c)
				Return Values(Field)
			End If

		Next
		Return "NO"
	End Function
End Class
