Imports System.Web
Imports System.IO
Imports System.Web.HttpRequest
Imports NSFileControl4
Imports System.Text


Partial Friend Class ObviNor


    Private Function UltimosApuntesFA(ByVal Empresa As String, ByVal ConClase As Boolean) As String

        Dim Total As Integer = 0
        Dim TotLineas As Integer = 0
        Dim DCTA As String = ""
        Dim DDesde As String = ""
        Dim DHasta As String = ""
        Dim DXDesde As String = ""
        Dim DXHasta As String = ""
        Dim O As New NSFile
        OpenTable(O, Empresa, "Extra")
        Dim Año As String
        Año = Format(Now.AddDays(1), "dd/MM/yy")
        Dim BK As New List(Of Integer)

        With O
            If Right(Año, 2) <> RightYear(Mid(Año, 4, 2)) Then
                .MoveLast()
                DDesde = .KField(1)
                DXDesde = .KField(3)
                DCTA = .KField(3)
                Do
                    TotLineas += 1
                    .MovePrevious()
                    If .Bof Then
                        Exit Do
                    Else
                        If DCTA <> .KField(3) Then
                            Total += 1
                        End If
                    End If
                    DCTA = .KField(3)
                    If TotLineas > 50 Then Exit Do
                Loop Until DCTA = ""
            Else
                .Index = 1
                .SeekKey(Año, NSFile.SeekEnum.adSeekAfterEQ)
                If .BookMark = 0 Then .MovePrevious()
                Do
                    If DCTA <> .KField(3) Then
                        If DCTA = "" Then
                            DDesde = .KField(1)
                            DXDesde = .KField(3)
                        End If
                        DCTA = .KField(3)
                        Total += 1
                        If TotLineas > 50 Then Exit Do
                    End If
                    TotLineas += 1
                    .MovePrevious()
                Loop Until .Bof
            End If
            DHasta = .KField(1)
            DXHasta = .KField(3)
            If DDesde = "" Then DDesde = DHasta
            If DXDesde = "" Then DXDesde = DXHasta

            If DHasta = "" And DDesde = "" Then
                .CloseDB()
                Return "MSGNo hay apuntes contables"
            Else
                .SeekKey(New String() {DHasta, DXHasta}, NSFile.SeekEnum.adSeekAfterEQ)
                Dim Contar As Integer = 0
                Do Until .Eof
                    If .BookMark > 0 Then BK.Add(.BookMark)
                    Contar += 1
                    .MoveNext()
                Loop
            End If

            .CloseDB()
            O = Nothing
            Return GetDatosDiario3("6", Empresa, BK, 1, True, True, False, 0, 0, 0, True, "Últimos Apuntes", ConClase)
        End With
    End Function

    ''' <summary>
    ''' Obtiene un valor booleano a partir de un string de un menu
    ''' </summary>
    Private Function MenuBoolean(ByVal m As Menu, ByVal index As Integer) As Boolean
        Try
            Dim s As String = m.GetValue(index)

            If String.IsNullOrWhiteSpace(s) Then Return False
            s = s.Trim()

            ' comparaciones seguras: "1" -> True, "true" (insensible a mayúsculas) -> True
            Return (s = "1") OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Devuelve un valor booleano asociado a un item de tipo checkbox en un menu. Los checkbox se
    ''' almacenan en el menu existente siendo 1 el valor que puede tomar un checkbox marcado.
    ''' Den cambio los chekboxes cuando son uno simple, forman parte del grupo desplegable CheckBox
    ''' y se almacenan como texto (true o false).
    ''' Con esta función contempla ambos sistemas siendo +true+ cuando es 1 o true
    ''' </summary>
    ''' <param name="m">Menu</param>
    ''' <param name="Index">Posición del menu en el que se encuentra el checkbox a buscar su valor</param>
    Private Function MenuCheckboxValue(m As Menu, Index As Integer) As Boolean
        Dim Valor As String = m.GetValue(Index)
        If String.IsNullOrWhiteSpace(Valor) Then Return False
        If Valor = "1" Then
            Return True
        Else
            Dim Res As Boolean
            If Boolean.TryParse(Valor, Res) Then
                Return Res
            Else
                Return False
            End If
        End If
    End Function

    Public Function Diario(ByVal m As Menu) As String


        Dim ficajustado As String

        ficajustado = m.GetValue(2)
        If Len(ficajustado) = 5 Then
            ficajustado = ficajustado & "/" & GetTotal("AÑO")
        End If
        Dim DesdeFecha As String
        Dim HastaFecha As String
        DesdeFecha = ficajustado
        HastaFecha = ""

        If m.Count > 14 Then

            HastaFecha = m.GetValue(15)

        Else

            HastaFecha = ""

        End If

        Return GetDatosDiario(HastaFecha, m.Empresa, m.GetValue(0), DesdeFecha, m.GetValue(1), m.GetValue(3), m.GetValue(4), m.GetValue(5), m.GetValue(6), MenuBoolean(m, 11), MenuBoolean(m, 12), MenuBoolean(m, 13), CInt(m.GetValue(8)), CDbl(m.GetValue(9)), -CDbl(m.GetValue(10)), MenuBoolean(m, 7), "Diario", MenuBoolean(m, 14), MenuBoolean(m, 16), MenuBoolean(m, 17))

    End Function


    Public Function ULCase(ByVal TXTX As String) As String

        Dim A As Integer

        ULCase = LCase(TXTX)
        Mid(ULCase, 1, 1) = UCase(Mid(TXTX, 1, 1))
        A = InStr(A + 1, ULCase, " ")
        Do Until A = 0
            Mid(ULCase, A + 1, 1) = UCase(Mid(ULCase, A + 1, 1))
            A = InStr(A + 1, ULCase, " ")
        Loop

    End Function

    Public Function GetDatosDiario2(ByVal Salida As String, ByVal Empresa As String, ByVal DesdeFecha As String, ByVal HastaFecha1 As String, ByVal DesdeAsiento As String, ByVal HastaAsiento As String, Optional ByVal FechaDiario As String = "", Optional ByVal DesdeDiario As String = "0", Optional ByVal HastaDiario As String = "z", Optional ByVal IncluirDiario As Boolean = True, Optional ByVal IncluirRef As Boolean = False, Optional ByVal IncluirCanal As Boolean = False, Optional ByVal Apte As Integer = 0, Optional ByVal TDebe As Double = 0, Optional ByVal THaber As Double = 0, Optional ByVal SaltoAsiento As Boolean = True, Optional ByVal TituloDiario As String = "Diario", Optional ByVal OrdenarPorAsiento As Boolean = False, Optional ByVal ConClase As Boolean = True) As String
        'Salidas
        '0-Pantalla lista

        If (DesdeFecha = "ERROR") Or (HastaFecha1 = "ERROR") Then
            Return ""
        End If

        Dim Ctas As String = ""
        Dim Nctab As String
        Dim rCta As String = ""
        Dim HastaFecha As Date = HastaFecha1
        Dim TotFra As Integer = 0
        Dim pFecha As String = ""
        Dim pRef As String = ""
        Dim pCanal As String = ""
        Dim Lin As String
        Dim ordenalf As Boolean = True
        Dim DirPDF As String = DatosDir()
        Dim LinPDF As String = ""


        Dim IncluirDesdeDiario As Boolean
        Dim NoImpAsiento As Boolean


        Dim MaxLin As Integer = MaxLineas(False)
        Dim MasAsiento As String = ""

        If Salida = "" Then ' Si no definimos el tipo de salida cogemos el previo en la tabla de Sistema "Salida"
            Salida = Me("Salida")
        End If
        If Salida = "" Then Salida = "1" 'Si no ha leido el valor es porque esta vacio, así que le damos un valor por defecto.

        If Salida = "1" Or Salida = "6" Then
            ordenalf = True
        Else
            ordenalf = False
        End If

        If FechaDiario = "" Then FechaDiario = Now.ToShortDateString

        If (DesdeDiario = "0" Or DesdeDiario = "1") And (HastaDiario = "C" Or HastaDiario = "z") Then
            IncluirDesdeDiario = False
        Else
            IncluirDesdeDiario = True
        End If

        Dim Ini As String = GetTotal("IVA1").Trim
        Dim Fin As String = GetTotal("IVA4").Trim


        Dim Efec1 As String = GetTotal("EFECTOS1").Trim
        Dim Efec2 As String = GetTotal("EFECTOS2").Trim

        If Fin.Length = 0 Then Fin = "z"
        If Ini.Length = 0 Then Ini = "z"
        If Efec1.Length = 0 Then Efec1 = "z"
        If Efec2.Length = 0 Then Efec2 = "z"

        Dim Resp As StringBuilder = New StringBuilder
        Dim O As NSFile = New NSFile
        Dim Plan As NSFile = New NSFile
        Dim MAnal As NSFile = New NSFile

        OpenTable(O, Empresa, "Extra")
        OpenTable(Plan, Empresa, "Planc")
        OpenTable(MAnal, Empresa, "Anali")

        Dim seek(1) As String


        If OrdenarPorAsiento Then
            seek(0) = DesdeAsiento
            seek(1) = DesdeFecha
            If Len(seek(1)) = 5 Then
                seek(1) = seek(1) & "/" & GetTotal("AÑO")
            End If
            O.Index = 3
        Else
            seek(0) = DesdeFecha
            seek(1) = DesdeAsiento
            If Len(seek(0)) = 5 Then
                seek(0) = seek(0) & "/" & GetTotal("AÑO")
            End If
            O.Index = 1
        End If
        O.SeekKey(seek, NSFile.SeekEnum.adSeekAfterEQ)

        Dim PreMas As String = ""
        Dim Barra As String = ""
        If ConClase Then
            Barra = vbTab
            PreMas = "-"
        End If
        If IncluirRef Then pRef = vbTab & "Referencia"
        If IncluirCanal Then pCanal = vbTab & "Canal"
        If IncluirDiario Then pFecha = vbTab & "Diario"
        Lin = "*" & Barra & vbTab & "Cuenta" & Barra & PreMas & vbTab & "Fecha" & vbTab & "Asiento" & vbTab & "Descripción" & pRef & pCanal & pFecha & vbTab & "Debe" & vbTab & "Haber" 'Linea inicial descriptiva
        If TDebe <> 0 Or THaber <> 0 Then
            If IncluirRef Then pRef = vbTab
            If IncluirCanal Then pCanal = vbTab
            If IncluirDiario Then pFecha = vbTab
            Resp.Append(Barra & vbTab & vbTab & vbTab & vbTab & "Acumulados anteriores" & pRef & pCanal & pFecha & vbTab & TDebe & vbTab & THaber & vbCr)
        End If


        Dim ADes As String = O.KField(3)
        Dim Totald As Double
        Dim TotalH As Double
        Dim Impreso As Boolean

        Dim Di As Date

        Do Until O.Eof
            If O.KField(3) <> ADes Then 'Cuando hay cambio de asiento se resetlas variables del asiento.
                If SaltoAsiento Then
                    If ConClase Then
                        Resp.Append(Chr(9) & "even" & Chr(9))
                    End If
                    Impreso = True
                    If IncluirRef Then pRef = vbTab
                    If IncluirCanal Then pCanal = vbTab
                    If IncluirDiario Then pFecha = vbTab
                    If TotFra > MaxLin And Salida = "1" Then ' Aviso de límite de registros
                        MasAsiento = O.KField(1) & ";" & HastaFecha1 & ";" & O.KField(3) & ";" & HastaAsiento & ";" & FechaDiario & ";" & DesdeDiario & ";" & HastaDiario & ";" & IncluirDiario & ";" & IncluirRef & ";" & IncluirCanal & ";" & Apte & ";" & TDebe & ";" & THaber & ";" & SaltoAsiento
                        MasAsiento = "<a href=" & Chr(34) & "javascript:NS.AceptarAjax(701,'" & System.Uri.EscapeDataString(HttpUtility.JavaScriptStringEncode(MasAsiento)) & "')" & Chr(34) & ">MAS</a>"
                    Else
                        MasAsiento = ""
                    End If

                    If TituloDiario = "Diario" Then
                        Resp.Append(Barra & vbTab & MasAsiento & vbTab & vbTab & vbTab & "Total Asiento" & pRef & pCanal & pFecha & vbTab & Totald & vbTab & TotalH & vbCr)
                    End If
                    Resp.Append(ControlChars.Cr)
                    Totald = 0
                    TotalH = 0
                    ADes = O.KField(3)
                End If
                If TotFra > MaxLin Then Exit Do
            End If

            If Resp.Length > 10000000 Then Exit Do

            Di = CDate(O.KField(1))
            If Di > HastaFecha Then 'Comparación de fechas
                Exit Do
            ElseIf Di = HastaFecha Then
                If O.KField(3) > HastaAsiento Then
                    Exit Do
                End If
            End If

            NoImpAsiento = False

            If IncluirDesdeDiario Then
                Nctab = O.KField(8)
                If Nctab < DesdeDiario Or Nctab > HastaDiario Then
                    NoImpAsiento = True
                End If
            End If

            If Not NoImpAsiento Then
                If ConClase Then
                    Resp.Append(O.BookMark & vbTab & vbTab)
                End If
                Nctab = ""
                TotFra = TotFra + 1
                Apte = Apte + 1
                Ctas = O.KField(2)
                Plan.SeekKey(Ctas, NSFile.SeekEnum.adSeekAfterEQ)

                If Plan.BookMark <> 0 Then
                    If ordenalf And ConClase Then
                        Nctab = GetTituloCta(Ctas, Plan.KField(2).Trim) & vbTab
                        If Plan.KField(6) = "1" Then
                            rCta = GetAnali(O, MAnal, "<b>A</b>")
                        ElseIf Ctas.StartsWith(Fin) Or Ctas.StartsWith(Ini) Then
                            rCta = GetIva(O, "<b>I</b>")
                        ElseIf Efec1.Contains(Ctas.Substring(0, 3)) Or Efec2.Contains(Ctas.Substring(0, 3)) Then
                            rCta = GetEfect(O, "<b>C</b>")
                        Else
                            rCta = ""
                        End If
                        rCta = rCta & vbTab
                    Else
                        If ConClase Then
                            rCta = Plan.KField(2)
                        Else
                            rCta = ""
                        End If

                    End If

                Else
                    If ConClase Then
                        Nctab = GetTituloCta(Ctas, "Cuenta inexistente") & vbTab
                        rCta = vbTab
                    Else
                        rCta = "Cuenta inexistente"
                    End If
                End If
                Impreso = False
                If IncluirCanal Then pCanal = vbTab & O.KField(14)
                If IncluirRef Then pRef = vbTab & O.KField(22)
                If IncluirDiario Then pFecha = vbTab & O.KField(8)

                LinPDF = HttpUtility.HtmlEncode(O.KField(4).Trim).Replace(" ", "&nbsp;")

                If ordenalf Then
                    If File.Exists(DirPDF & Empresa & "\" & CFECHA(O.KField(1)) & O.KField(3) & O.KField(2) & ".pdf") Then
                        Dim N As String = "pdf" & O.BookMark
                        LinPDF = "<a href=" & Chr(34) & "javascript:ShowPDF('" & CFECHA(O.KField(1)) & O.KField(3) & O.KField(2) & ".pdf', '" & Encode(O.KField(4)).Trim & "','" & N & "')" & Chr(34) & " id='" & N & "'" & ">" & LinPDF & "</a>"
                    End If


                    If O.KField(16).Length > 0 Then
                        LinPDF = "<span style='white-space:nowrap';>" & LinPDF & GetNotas(O) & "</span>"
                    End If

                End If


                Select Case O.KField(5)
                    Case "1" 'DEBE
                        Resp.Append(O.KField(7) & vbTab & O.KField(2) & vbTab & Nctab & rCta & O.KField(1) & vbTab & O.KField(3) & vbTab & LinPDF & pRef & pCanal & pFecha & vbTab & O.KField(6) & vbTab)
                        Totald = Totald + O.KField(6)
                        TDebe = TDebe + O.KField(6)
                    Case "2" 'HABER
                        Resp.Append(O.KField(7) & vbTab & O.KField(2) & vbTab & Nctab & rCta & O.KField(1) & vbTab & O.KField(3) & vbTab & LinPDF & pRef & pCanal & pFecha & vbTab & vbTab & O.KField(6))
                        TotalH = TotalH + O.KField(6)
                        THaber = THaber + O.KField(6)
                End Select


                Resp.Append(vbTab & O.KField(3) & O.KField(1))
                Resp.Append(vbCrLf)

            End If
            O.MoveNext()
        Loop

        O.CloseDB()
        Plan.CloseDB()
        MAnal.CloseDB()

        If IncluirRef Then pRef = vbTab
        If IncluirCanal Then pCanal = vbTab
        If IncluirDiario Then pFecha = vbTab
        If TituloDiario = "Diario" Then
            If SaltoAsiento And Not Impreso Then
                Resp.Append(Barra & vbTab & vbTab & vbTab & vbTab & "Total Asiento" & pRef & pCanal & pFecha & vbTab & Totald & vbTab & TotalH & vbCr)
            End If
            Resp.Append(Barra & vbTab & vbTab & vbTab & vbTab & "Total Diario" & pRef & pCanal & pFecha & vbTab & TDebe & vbTab & THaber & vbCr)
        End If
        If IncluirRef Then pRef = ",0"
        If IncluirCanal Then pCanal = ",0"
        If IncluirDiario Then pFecha = ",0"
        If ConClase Then Barra = "0,"
        Dim Formato As String = Barra & "0,20," & Barra & "0,63,0" & pRef & pCanal & pFecha & ",3,3,0"

        Return Formato & "|" & Lin & "|" & Resp.ToString
    End Function

End Class
