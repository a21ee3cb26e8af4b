Imports System.Text
Imports NSFileControl4
Imports Newtonsoft.Json
Imports System.Text.Json
Imports Infragistics.Excel
Imports Syncfusion.XlsIO
Imports System.Data.SqlClient

Partial Friend Class ObviNor

    Public Function LibroRetencionesGrabarRegistro(m As Menu) As String
        Dim datoslinea(), ElAsiento As String
        Dim numerico As Integer

        Dim Empresa As String = m.GetValue(0)
        Dim Tipo As String = m.GetValue(3)

        Dim Serie As String = m.GetValue(9)

        Dim Fecha As String = m.GetValue(17)
        Dim Asiento As String = m.GetValue(6)
        Dim Filtro As String
        Dim EjCode As Long = m.GetValue(7)


        Dim RFact As New NSFile("")
        Dim cadena As New StringBuilder
        Try

            OpenTable(RFact, m.Empresa, "RET01")

            Filtro = "CLIENTE/PROVEEDOR = " & Empresa & " AND " & "ASIENTO (DOC) CONTABLE = " & Asiento & " AND FECHA CONTABLE =" & Fecha
            RFact.Filter(Filtro)

            RFact.MoveFirst()
            Dim contador As Integer
            ElAsiento = ""
            If RFact.RecordCount <> 0 Then
                For numerico = 1 To RFact.FieldCount - 1

                    Select Case RFact.FieldType(numerico)
                        Case 8

                            If Format(Val(RFact.Fields(numerico)), Right("0000000000", RFact.FieldLength(numerico))) <>
                                UCase(Trim(m.GetValue(numerico - 1))) Then
                                ElAsiento = ElAsiento & numerico & "~"

                            End If
                        Case 3, 6, 7
                            If Trim(m.GetValue(numerico - 1)) = "" Then
                                If RoundD(CDbl(RFact.Fields(numerico)), 2) <> 0 Then ElAsiento = ElAsiento & numerico & "~"

                            ElseIf RoundD(CDbl(RFact.Fields(numerico)), 2) <> RoundD((CDbl(m.GetValue(numerico - 1))), 2) Then
                                ElAsiento = ElAsiento & numerico & "~"
                            End If
                        Case 5
                            If numerico <> 38 Then
                                ElAsiento = ElAsiento & numerico & "~"
                            End If
                        Case Else
                            If Trim(UCase(RFact.Fields(numerico))) <>
                            UCase(Trim(m.GetValue(numerico - 1))) Then ElAsiento = ElAsiento & numerico & "~"
                    End Select


                Next
            End If


            datoslinea = Split(ElAsiento, "~")


            If RFact.BookMark = 0 Then
                RFact.AddNew()
                For numerico = 1 To RFact.FieldCount - 1
                    RFact.Fields(numerico) = m.GetValue(numerico - 1)
                Next
            Else
                RFact.Edit()
                For contador = 0 To UBound(datoslinea)
                    If Trim(datoslinea(contador)) = "" Then Exit For
                    numerico = datoslinea(contador)
                    If numerico = 6 Then
                        RFact.Fields(numerico) = Mid(m.GetValue(numerico - 1), 1, 1)
                    Else
                        RFact.Fields(numerico) = m.GetValue(numerico - 1)
                    End If
                Next

            End If

            RFact.Update()

            Return "OK"
        Catch ex As Exception
            Return "ERROR"
        Finally
            RFact.CloseDB()

        End Try

    End Function

    Public Function LeerRegistroLibroRetenciones(losfiltros As String, ByVal Empresa As String) As String
        Dim Cadena As New StringBuilder
        Dim datoslinea() As String = Split(losfiltros, "~")

        Dim FromBookMark As Integer


        Dim Articulos As New NSFileControl4.NSFile("")
        Dim Extact As New NSFileControl4.NSFile("")

        Try
            OpenTable(Articulos, Empresa, "RET01")
            ' Crear un array bidimensional para almacenar los valores
            Dim valores(,) As Integer = {
                {2, 54},
                {3, 55}
            }

            ' Añadir los nombres de los campos en la primera línea
            Dim Aparece As Boolean = False

            ' Generar la primera línea con los nombres y valores
            For i As Integer = 1 To Articulos.FieldCount - 1
                Aparece = False
                For V As Integer = 0 To valores.GetUpperBound(0)
                    If i = valores(V, 0) Then
                        If i = 2 Then
                            Cadena.Append(Articulos.FieldName(i) & "-" & valores(V, 1) & "-" & "40")
                        Else
                            Cadena.Append(Articulos.FieldName(i) & "-" & valores(V, 1) & "-" & Articulos.FieldLength(i))
                        End If
                        Aparece = True
                    End If
                Next
                If Not Aparece Then
                    Cadena.Append(Articulos.FieldName(i) & "-" & Articulos.FieldType(i) & "-" & Articulos.FieldLength(i))
                End If
                If i <= Articulos.FieldCount - 1 Then Cadena.Append(vbTab)
            Next

            ' Añadir un salto de línea después de la primera línea
            Cadena.Append(vbLf)

            Dim Array(Articulos.FieldCount) As String
            Dim posicion As Integer

            If losfiltros.StartsWith("#") Then
                posicion = datoslinea(0).Substring(1)
                If posicion = 0 Then
                    OpenTable(Extact, Empresa, "EXTRA")
                    Extact.BookMark = datoslinea(1)
                    Dim Fecha As String = Extact.KField(1)
                    Dim Asiento As String = Extact.KField(3)
                    With Extact
                        .Filter("Fecha = " & Fecha & " and Asiento=" & Asiento)
                        .MoveFirst()
                        While Not .Eof
                            If .KField(2).StartsWith("43") Then
                                Array(1) = .KField(2)
                                Array(25) = .KField(6)
                            End If
                            If .KField(2).StartsWith("7") Then
                                Array(5) = .KField(6).Replace("-", "")
                            End If
                            If .KField(2).StartsWith("477") Then
                                Array(11) = CDbl(.KField(6).Replace("-", ""))
                            End If
                            If .KField(2).StartsWith("40") Then
                                Array(1) = .KField(2)
                                Array(25) = .KField(6).Replace("-", "")
                            End If
                            If .KField(2).StartsWith("41") Then
                                Array(1) = .KField(2)
                                Array(25) = .KField(6).Replace("-", "")
                            End If
                            If .KField(2).StartsWith("6") Then
                                Array(5) = .KField(6).Replace("-", "")
                            End If
                            If .KField(2).StartsWith("472") Then
                                Array(11) = CDbl(.KField(6).Replace("-", ""))
                            End If
                            .MoveNext(True)
                        End While
                        .BookMark = datoslinea(1)
                    End With
                    Dim Arr(,) As Integer = {{4, 22}, {7, 3}, {8, 2}, {10, 1}, {18, 1}, {21, 1}, {23, 6}}
                    For i As Integer = 0 To Arr.GetUpperBound(0)
                        Array(Arr(i, 0)) = Extact.KField(Arr(i, 1))
                    Next
                    Array(23) = Array(23).Replace("-", "")
                    Array(12) = CDbl(Array(23)) / CDbl(Array(5)) * 100


                    For i As Integer = 1 To Array.GetUpperBound(0)
                        Cadena.Append(Array(i))
                        If i <> Articulos.FieldCount - 1 Then Cadena.Append(vbTab)

                    Next

                Else
                    Articulos.BookMark = posicion

                    For i As Integer = 1 To Articulos.FieldCount - 1
                        Cadena.Append(Articulos.Fields(i))
                        If i <> Articulos.FieldCount - 1 Then Cadena.Append(vbTab)

                    Next

                End If
            Else


                FromBookMark = datoslinea(4)
                Articulos.Filter("CLIENTE/PROVEEDOR = " & datoslinea(0) & " AND FACTURA No. = " & datoslinea(1).Trim & " AND FECHA FACTURA =" & datoslinea(2))
                Articulos.MoveFirst()

                While Not Articulos.Eof
                    If Articulos.BookMark = FromBookMark Then


                        For i As Integer = 1 To Articulos.FieldCount - 1
                            Cadena.Append(Articulos.Fields(i))
                            If i <> Articulos.FieldCount - 1 Then Cadena.Append(vbTab)

                        Next

                    End If
                    Articulos.MoveNext(True)
                End While

            End If

            Return Cadena.ToString

        Catch ex As Exception
            Return ex.Message
        Finally
            Articulos.CloseDB()
            Extact.CloseDB()


        End Try
    End Function

    Public Function CABECERASIVA(Empresa As String) As String
        Dim Articulos As New NSFileControl4.NSFile("")
        Dim Cadena As New StringBuilder
        Try
            OpenTable(Articulos, Empresa, "Iva01")
            Articulos.MoveFirst()
            Cadena.Clear()

            For i As Integer = 1 To Articulos.FieldCount - 1
                Cadena.Append(Articulos.FieldName(i) & "-" & Articulos.FieldType(i) & "-" & Articulos.FieldLength(i))
                If i <= Articulos.FieldCount - 1 Then Cadena.Append(vbTab)
            Next
            Return Cadena.ToString


        Catch ex As Exception
            Throw
        Finally
            Articulos.CloseDB()
        End Try
        Return ""
    End Function

    Public Function EditarLibroIva(m As Menu, SRTC As String) As String
        Dim Lfich1 As New NSFile("")
        Dim Lista As String = m.GetValue(0)
        Dim CliProve1 As String = m.GetValue(1)
        Dim CliProve2 As String = m.GetValue(2)
        Dim Fecha1 As String = m.GetValue(3)
        Dim Fecha2 As String = m.GetValue(4)
        Dim OrdenDe As String = m.GetValue(5)
        Dim OrdenHasta As String = m.GetValue(6)
        Dim FechaFd As String = m.GetValue(7)
        Dim FechaFh As String = m.GetValue(8)
        Dim filtro As String = ""

        Dim cadena As New StringBuilder

        Try

            filtro = "S/R/T/C = " & Mid(Lista, InStr(Lista, "(") + 1, 1)
            If CliProve1 <> "0" Or CliProve2 <> "9999999999" Then
                If Trim(filtro) <> "" Then
                    filtro = filtro & " AND "
                End If
                filtro = filtro & "CLIENTE/PROVEEDOR >=" & CliProve1 & " AND CLIENTE/PROVEEDOR <= " & CliProve2
            End If
            If Mid(Fecha1, 1, 5) <> "01/01" Or Mid(Fecha2, 1, 5) <> "31/12" Then
                If Trim(filtro) <> "" Then
                    filtro = filtro & " AND "
                End If
                filtro = filtro & "FECHA CONTABLE >=" & Fecha1 & " AND FECHA CONTABLE <=" & Fecha2

            End If
            If OrdenDe <> "0000000000" Or OrdenHasta <> "9999999999" Then
                If Trim(filtro) <> "" Then
                    filtro = filtro & " AND "
                End If
                filtro = filtro & "NUMERO DE ORDEN>=" & OrdenDe & " AND NUMERO DE ORDEN <=" & OrdenHasta
            End If


            If Mid(FechaFd, 1, 5) <> "01/01" Or Mid(FechaFh, 1, 5) <> "31/12" Then
                If Trim(filtro) <> "" Then
                    filtro = filtro & " AND "
                End If
                filtro = filtro & "FECHA FACTURA >=" & FechaFd & " AND FECHA FACTURA <=" & FechaFh
            End If

            OpenTable(Lfich1, m.Empresa, "Iva01")
            If Trim(filtro) <> "" Then Lfich1.Filter(filtro)

            Lfich1.MoveFirst()

            cadena.Clear()
            While Not Lfich1.Eof
                For i As Integer = 1 To Lfich1.FieldCount - 1
                    cadena.Append(Lfich1.Fields(i).Trim)
                    cadena.Append(vbTab)
                Next
                ' Mostramos la clave...
                cadena.Append(Lfich1.KField(1) & "~" & Lfich1.KField(5) & "~" & Lfich1.KField(11) & "~" & Lfich1.KField(8) & "~")
                cadena.Append(vbLf)
                Lfich1.MoveNext(True)
            End While

            Return cadena.ToString().Replace(vbNullChar, "")

        Catch ex As Exception
            Return "MSG:" & ex.Message

        Finally
            Lfich1.CloseDB()
        End Try
        Return ""
    End Function

    Public Function LibroIva(m As Menu, SRTC As String) As String
        Dim Fecha1, Fecha2 As String
        Dim Iva(300, 5) As Double
        Dim TotIva(300, 5) As Double
        Dim cadena As New StringBuilder
        Dim total As Integer
        Dim IndiceIva As Integer
        Fecha1 = m.GetValue(0)
        Fecha2 = m.GetValue(1)
        Dim Lfich1 As New NSFileControl4.NSFile("")
        OpenTable(Lfich1, m.Empresa, "Iva01")
        Try
        Dim Filtro1, ElTipo, Ls_Periodo As String
        IndiceIva = 0
        ElTipo = SRTC
        Dim contador As Long = 0
        contador += 1

        If IsNumeric(Left(m.GetValue(2), 2)) And IsNumeric(Left(m.GetValue(3), 2)) Then
            Filtro1 = "FECHA CONTABLE >= " & Fecha1 & " AND FECHA CONTABLE <=" & Fecha2 & " AND TIPO IVA/IGIC >= " & Left(m.GetValue(2), 2) & " AND TIPO IVA/IGIC <= " & Left(m.GetValue(3), 2)
        Else

            Filtro1 = "FECHA CONTABLE >= " & Fecha1 & " AND FECHA CONTABLE <=" & Fecha2
        End If
        Dim Clave As String
        Clave = ""

        Dim Texto As String = Trim(m.GetValue(6)).ToUpperInvariant()
        For cont = 0 To Texto.Length - 1
            Dim Letra As Char = Texto(cont)
            If Char.IsLetterOrDigit(Letra) Then
                Clave = Clave & Letra
                If Clave.Length = 3 Then Exit For
            End If
        Next


        If Clave <> "" Then
            Filtro1 = Filtro1 & " AND CLAVE OPERACION = " & Clave

        End If
        Lfich1.Filter(Filtro1)

        cadena.Append("*Cuenta" & vbTab & "Nombre" & vbTab & "NIF" & vbTab & "Fecha" & vbTab & "Asiento" & vbTab &
                      "Factura" & vbTab & "Fecha Factura" & vbTab & "Base" & vbTab & "Tipo" & vbTab & "%IVA/IGIC" &
                      vbTab & "%RE" & vbTab & "Cuota" & vbTab & "RE" & vbTab & "Total" & vbCr)

        Lfich1.MoveFirst()

        While Not Lfich1.Eof

            If UCase(Lfich1.KField(10)).Trim = ElTipo.Trim Then

                IndiceIva = ValTIVA(Lfich1.KField(7))
                cadena.Append(Lfich1.KField(1) & vbTab & Lfich1.KField(2) & vbTab & Lfich1.KField(3) & vbTab &
                                           Lfich1.KField(21) & vbTab &
                                               Lfich1.KField(8) & vbTab & Lfich1.KField(5) & vbTab &
                                               Lfich1.KField(11) & vbTab &
                                               Lfich1.KField(6) & vbTab & Lfich1.KField(7) & vbTab &
                                               Lfich1.KField(13) & vbTab & Lfich1.KField(14) & vbTab &
                                               Lfich1.KField(17) & vbTab & Lfich1.KField(18) & vbTab &
                                               Lfich1.KField(15) & vbCr)

                Iva(IndiceIva, 0) += Lfich1.KField(6)
                Iva(IndiceIva, 1) += Lfich1.KField(17)
                Iva(IndiceIva, 2) += Lfich1.KField(18)
                Iva(IndiceIva, 3) += Lfich1.KField(15)
                Iva(IndiceIva, 4) = Lfich1.KField(13)
                Iva(IndiceIva, 5) = Lfich1.KField(14)
                total += 1

            End If
            Lfich1.MoveNext(True)
        End While
        Dim j As Integer = 0
        Do

            cadena.Append(vbCr)
            j += 1
        Loop While j <= 1

        Dim sumar As Integer
        sumar = 0
        For i = 1 To UBound(Iva, 1)
            If Iva(i, 0) <> 0 Then
                sumar = 1
                Dim TipIva As TipoIva = GetTipoIva(i, ConfigDir(), m.Empresa,
                                             DatosDir(""))

                cadena.Append("*" & vbTab & TipIva.Descripcion & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & Iva(i, 0) & vbTab &
                              Format(i, "00") & vbTab &
                              Iva(i, 4) & vbTab & Iva(i, 5) & vbTab &
                              Iva(i, 1) & vbTab & Iva(i, 2) & vbTab & Iva(i, 3) & vbCr)
                TotIva(0, 0) += Iva(i, 0)
                TotIva(0, 1) += Iva(i, 1)
                TotIva(0, 2) += Iva(i, 2)
                TotIva(0, 3) += Iva(i, 3)
                TotIva(0, 4) = TotIva(0, 4) + Iva(i, 4)
                TotIva(0, 5) = TotIva(0, 5) + Iva(i, 5)
            End If

        Next
        cadena.Append("*" & vbTab & "Totales" & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & TotIva(0, 0) & vbTab &
                      vbTab & vbTab & TotIva(0, 5) & vbTab & TotIva(0, 1) & vbTab & TotIva(0, 2) & vbTab & TotIva(0, 3) & vbTab & vbCr)

        If sumar = 0 Then Return "MSG:No se encontraron datos"

        Ls_Periodo = "0"
        Ls_Periodo = m.GetValue(m.Count - 1)
        If Ls_Periodo = "3" Then
            Return Present(m.Caption, m.Empresa, m.GetValue(4) & " Periodo: " & Fecha1 & " a " & Fecha2 & " al " &
                             Now.ToShortDateString, "", cadena.ToString, "20,0,0,0,76,0,0,3,0,3,3,3,3,3", Ls_Periodo, "00")
        Else
            Return Present(m.Caption, m.Empresa, m.GetValue(4) & " Periodo: " & Fecha1 & " a " & Fecha2 & " al " &
                             Now.ToShortDateString, "FALSE", cadena.ToString, "20,0,0,0,76,0,0,3,0,3,3,3,3,3", Ls_Periodo, "00")
        End If
        Finally
            Lfich1.CloseDB()
        End Try

    End Function

End Class
