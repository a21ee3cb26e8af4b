Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Math
Imports System.Drawing.Color
Imports System.Drawing
Imports System.Web.UI.WebControls

Imports Newtonsoft.Json
Imports NSFileControl4
Imports System.Collections.Generic
Imports System.Web.Services
Imports AlriRia.MainMenu
Imports Microsoft.VisualBasic
Imports Microsoft
Imports System.Text
Imports System.Text.Json
Imports System.IO

Partial Friend Class ObviNor


    Public Function GetDatosDiario3(ByVal Salida As String, ByVal Empresa As String, ByVal Regs As List(Of Integer), ByVal Index As Integer, Optional ByVal IncluirDiario As Boolean = True, Optional ByVal IncluirRef As Boolean = False, Optional ByVal IncluirCanal As Boolean = False, Optional ByVal Apte As Integer = 0, Optional ByVal TDebe As Double = 0, Optional ByVal THaber As Double = 0, Optional ByVal SaltoAsiento As Boolean = True, Optional ByVal TituloDiario As String = "Diario", Optional ByVal ConClase As Boolean = True) As String
        Dim Cta As String = ""
        Dim AsAnt As String = ""

        Dim Anali As String = ""
        Dim Canal As String = ""
        Dim Ref As String = ""
        Dim ND As String = ""
        Dim ES As Boolean = True
        Dim NuevoAsiento As Boolean

        Dim DirDatos As String = DatosDir("")

        Dim Mp As String
        Dim MaxL As Integer
        Dim asiento As String = ""

        Dim DebeAs As Double
        Dim HaberAs As Double

        Dim Cont As Integer = 0

        MaxL = MaxLineas(False)

        Dim DD As String = ""

        If GetTotal("Num_Diario", "") = "2" Then
            IncluirCanal = True
            IncluirDiario = False
        End If

        If LocalIp AndAlso Browser = "IE" AndAlso BrowserVersion = "9" Then
        End If
        If Salida = "" Then Salida = Me("Salida", "")
        If Salida = "" Then Salida = "1"

        If Salida = "1" Or Salida = "6" Then
            ES = True
        Else
            ES = False
        End If

        Dim C1 As String = GetTotal("IVA1", "").Trim
        Dim C2 As String = GetTotal("IVA4", "").Trim
        Dim C3 As String = GetTotal("EFECTOS1", "").Trim
        Dim C4 As String = GetTotal("EFECTOS2", "").Trim
        Dim Rete As String = GET_TOTAL("Cuenta Retencion", DirDatos & Empresa & ".nst").Trim
        Dim Clientes As String = GET_TOTAL("CLIENTES", DirDatos & Empresa & ".nst").Trim

        If Rete = "" Then Rete = "ZZ"
        If Clientes = "" Then Clientes = "ZZ"

        If C2.Length = 0 Then C2 = "z"
        If C1.Length = 0 Then C1 = "z"
        If C3.Length = 0 Then C3 = "z"
        If C4.Length = 0 Then C4 = "z"

        Dim MTabla As New System.Text.StringBuilder

        Dim DB As New NSFileControl4.NSFile("", "", False)
        Dim DBPlanC As New NSFileControl4.NSFile("", "", False)
        Dim DBAnali As New NSFileControl4.NSFile("", "", False)
        Dim DBElectric As New NSFileControl4.NSFile("", "", False)
        Dim ModuloElectricas As Boolean = GET_TOTAL("ModuloElectricas", DatosDir("") & Empresa) = "1"

        OpenTable(DB, Empresa, "Extra")
        OpenTable(DBPlanC, Empresa, "Planc")
        OpenTable(DBAnali, Empresa, "Anali")
        If ModuloElectricas Then
            OpenTable(DBElectric, Empresa, "MELEC")
        End If

        Dim Res(1) As String
        Dim B1 As String = ""
        Dim B2 As String = ""
        If ConClase Then
            B1 = Chr(9)
            B2 = "-"
        End If

        If IncluirRef Then Ref = Chr(9) & "Referencia"
        If IncluirCanal Then Canal = Chr(9) & "Canal"
        If IncluirDiario Then ND = Chr(9) & "Diario"

        asiento = "*" & B1 & Chr(9) & "Cuenta" & B1 & B2 & Chr(9) & "Fecha" & Chr(9) & "Asiento" & Chr(9) & "Descripción" & Ref & Canal & ND & Chr(9) & "Debe" & Chr(9) & "Haber"


        If TDebe <> 0 Or THaber <> 0 Then
            If IncluirRef Then Ref = Chr(9)
            If IncluirCanal Then Canal = Chr(9)
            If IncluirDiario Then ND = Chr(9)
            MTabla.Append(B1 & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "Acumulados anteriores" & Ref & Canal & ND & Chr(9) & TDebe & Chr(9) & THaber & Chr(13))
        End If

        Dim Marcas As New System.Text.StringBuilder
        Marcas.Append(Index & "|")
        Dim Referencias(1) As String
        Try
        For Each Reg As Integer In Regs
            DB.BookMark = Reg
            If DB.BookMark > 0 Then

                Marcas.Append(Reg & ",")

                If AsAnt = "" Then AsAnt = DB.KField(3, 0)

                If DB.KField(3, 0) <> AsAnt Then
                    If SaltoAsiento Then
                        If ConClase Then
                            MTabla.Append(Chr(9) & "even" & Chr(9))
                        End If
                        NuevoAsiento = True
                        If IncluirRef Then Ref = Chr(9)
                        If IncluirCanal Then Canal = Chr(9)
                        If IncluirDiario Then ND = Chr(9)
                        If TituloDiario = "Diario" Then
                            MTabla.Append(B1 & Chr(9) & DD & Chr(9) & Chr(9) & Chr(9) & "Total Asiento" & Ref & Canal & ND & Chr(9) & DebeAs & Chr(9) & HaberAs & Chr(13))
                        End If
                        MTabla.Append(Chr(13))

                        DebeAs = 0
                        HaberAs = 0
                        AsAnt = DB.KField(3, 0)
                    End If

                End If
                If MTabla.Length > 10000000 Then Exit For
                If ConClase Then
                    MTabla.Append(DB.BookMark & Chr(9) & Chr(9))
                End If
                Dim DesCta As String = ""
                Cont += 1

                Apte += 1
                Cta = DB.KField(2, 0)

                DBPlanC.SeekKey(Cta)
                If Not DBPlanC.BookMark = 0 Then
                    If ES And ConClase Then
                        DesCta = GetTituloCta(Cta, DBPlanC.KField(2, 0).Trim) & vbTab
                        If DBPlanC.KField(6, 0) = "1" Then
                            If ModuloElectricas Then
                                Anali = GetAnali(DB, DBElectric, "<b>E</b>")
                            Else
                                Anali = GetAnali(DB, DBAnali)
                            End If


                        ElseIf Cta.StartsWith(C2) Or Cta.StartsWith(C1) Then
                            Anali = GetIva(DB)
                        ElseIf C3.Contains(Cta.Substring(0, 3)) Or C4.Contains(Cta.Substring(0, 3)) Then
                            Anali = GetEfect(DB)
                        ElseIf Cta.StartsWith(Rete) Or Cta.StartsWith(Clientes) Then
                            Anali = GetRet(DB)
                        Else
                            Anali = ""
                        End If
                        Anali &= vbTab
                    Else
                        If ConClase Then
                            Anali = DBPlanC.KField(2, 0) & vbTab & vbTab
                        Else
                            Anali = ""
                        End If


                    End If
                Else
                    If ConClase Then
                        DesCta = GetTituloCta(Cta, "Cuenta inexistente") & vbTab
                        Anali = vbTab
                    Else
                        Anali = "Cuenta inexistente"
                    End If
                End If


                NuevoAsiento = False
                If IncluirCanal Then
                    Canal = Chr(9) & DB.KField(14, 0)
                End If

                If IncluirRef Then Ref = Chr(9) & DB.KField(22, 0)
                If IncluirDiario Then ND = Chr(9) & DB.KField(8, 0)
                Dim Desc As String = HttpUtility.HtmlEncode(DB.KField(4, 0).Trim).Replace(" ", "&nbsp;")

                If ES Then
                    Dim CodAsi As String = Left(DB.KField(2, 0) & Strings.Space(10), 10)
                    Dim ff As String
                    ff = DirDatos & Empresa & "\" & CFECHA(DB.KField(1, 0)) & DB.KField(3, 0) & CodAsi & ".pdf"
                    If Not File.Exists(ff) Then
                        ff = DirDatos & Empresa & "\" & CFECHA(DB.KField(1, 0)) & DB.KField(3, 0) & CodAsi.Trim & ".pdf"
                    End If
                    If File.Exists(ff) Then
                        Dim PDF As String = "pdf" & DB.BookMark
                        Desc = "<a href=""javascript:ShowPDF('" & CFECHA(DB.KField(1, 0)) & DB.KField(3, 0) & DB.KField(2, 0) & ".pdf" & "', '" & Encode(DB.KField(4, 0)).Trim & "','" & PDF & "')"" id='" & PDF & "'>" & Desc & "</a>"
                    End If

                    If DB.KField(16, 0).Length > 0 Then
                        Desc = "<span style='white-space:nowrap';>" & Desc & GetNotas(DB) & "</span>"
                    End If
                End If
                Dim EFecha As String = DB.KField(7, 0)

                If EFecha = "0" Then EFecha = ""
                Dim Tipo As String = DB.KField(5, 0)
                Select Case Tipo
                    Case "1"
                        MTabla.Append(EFecha & Chr(9) & DB.KField(2, 0) & Chr(9) & DesCta & Anali & DB.KField(1, 0) & Chr(9) & DB.KField(3, 0) & Chr(9) & Desc & Ref & Canal & ND & Chr(9) & DB.KField(6, 0) & Chr(9))
                        DebeAs += DB.KField(6, 0)
                        TDebe += DB.KField(6, 0)
                    Case "2"
                        MTabla.Append(EFecha & Chr(9) & DB.KField(2, 0) & Chr(9) & DesCta & Anali & DB.KField(1, 0) & Chr(9) & DB.KField(3, 0) & Chr(9) & Desc & Ref & Canal & ND & Chr(9) & Chr(9) & DB.KField(6, 0))
                        HaberAs += DB.KField(6, 0)
                        THaber += DB.KField(6, 0)
                    Case Else
                End Select

                MTabla.Append(Chr(9) & DB.KField(3, 0) & DB.KField(1, 0))
                MTabla.Append(vbCrLf)
            End If
        Next

        If Regs.Count = 0 Then Regs.Add(0)

        Select Case Index
            Case 0
                Referencias(0) = Regs(0)
                Referencias(1) = Regs(Regs.Count - 1)
            Case 1
                DB.BookMark = Regs(0)
                Referencias(0) = DB.KField(1, 0) & vbTab & DB.KField(3, 0)
                DB.BookMark = Regs(Regs.Count - 1)
                Referencias(1) = DB.KField(1, 0) & vbTab & DB.KField(3, 0)
        End Select

        Finally
        DB.CloseDB()
        DBPlanC.CloseDB()
        DBAnali.CloseDB()
        If ModuloElectricas Then
            DBElectric.CloseDB()
        End If
        End Try
        File.WriteAllText(DatosDir("") & "F" & Right(Usuario, 4) & "xx.nsf", Marcas.ToString)

        If IncluirRef Then Ref = Chr(9)
        If IncluirCanal Then Canal = Chr(9)
        If IncluirDiario Then ND = Chr(9)
        If TituloDiario = "Diario" Then
            If SaltoAsiento And Not NuevoAsiento Then
                MTabla.Append(B1 & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "Total Asiento" & Ref & Canal & ND & Chr(9) & DebeAs & Chr(9) & HaberAs & Chr(13))
            End If
            MTabla.Append(B1 & Chr(9) & Chr(9) & Chr(9) & Chr(9) & "Total Diario" & Ref & Canal & ND & Chr(9) & TDebe & Chr(9) & THaber & Chr(13))
        End If

        If IncluirRef Then Ref = ",0"
        If IncluirCanal Then Canal = ",0"
        If IncluirDiario Then ND = ",0"
        If ConClase Then B1 = "0,"
        Dim T As String
        T = B1 & "0,20," & B1 & "0,63,0" & Ref & Canal & ND & ",3,3"

        Return T & "|" & asiento & "|" & MTabla.ToString.Replace("|", "/") & "|" & Index & "|" & Referencias(0) & "|" & Referencias(1) & "|" & TDebe & "|" & THaber

    End Function

    Public Function GetTituloCta(ByVal Cuenta As String, ByVal Titulo As String) As String
        Return "<div class = 'tooltip'> " & Cuenta & "<span class='tooltiptext'>" & Titulo.Replace("<", "").Replace(">", "").Replace("&", "") & "</span></div>"
    End Function

    Public Function GetAnali(ByVal Extra As NSFileControl4.NSFile, ByVal Anali As NSFileControl4.NSFile, Optional ByVal Tit As String = "<b>A</b>") As String
        If GetTotal("ModuloElectricas", "") = "1" Then Tit = "<b>E</b>"
        Dim T As String = ""
        If Mobile Then
            T = "<a href=""javascript: ExtractoAnali('" & Extra.KField(18, 0) & "','')""'>" & Tit & "</a>"
        Else
            Dim aux As GetDatosContextual = LeerAnaliticaPorEnlace(Anali, Extra.KField(6, 0), Extra.BookMark, Extra.KField(18, 0), DatosDir(""), EmpName, ConfigDir())
            Dim Color As String = "green"
            If aux.SinDatos Then
                Color = "red"
            ElseIf Not aux.Cuadrado Then
                Color = "orange"
            End If

            T = "<div class = 'tooltip'  style='color:" & Color & "'> " & Tit & "<span class='tooltiptext'>" & aux.Datos & "</span></div>"

        End If
        Return T
    End Function


    Public Function GetIva(ByVal Extra As NSFileControl4.NSFile, Optional ByVal Tit As String = "<b>I</b>") As String
        Dim t As String = ""
        If Mobile Then
            t = "<a href=""javascript:GetIVA('" & Extra.KField(1, 0) & "','" & Extra.KField(3, 0) & "')""'>" & Tit & "</a>"
        Else
            Dim aux As String = LeerIVAEnlace(Extra.BookMark.ToString, Extra.KField(1, 0) & "|" & Extra.KField(3, 0), DatosDir(""), EmpName, ConfigDir())
            Dim Color As String = IIf(aux.Contains("SIN DATOS"), "red", "green")
            t = "<div class = 'tooltip' style='color:" & Color & "'>" & Tit & "<span class='tooltiptext'>" & aux & "</span></div>"
        End If
        Return t
    End Function
    Public Function GetRet(ByVal Extra As NSFileControl4.NSFile, Optional ByVal Tit As String = "<b>R</b>") As String
        Dim T As String = ""
        If Mobile Then
            T = Tit
        Else
            Dim aux As GetDatosContextual = LeerRETEnlace(Extra.KField(6, 0), Extra.BookMark, Extra.KField(1, 0) & "|" & Extra.KField(3, 0), DatosDir(""), EmpName, ConfigDir())
            Dim Color As String = "green"
            If aux.SinDatos Then
                Color = "red"
            ElseIf Not aux.Cuadrado Then
                Color = "orange"
            End If
            T = "<div class = 'tooltip' style='color:" & Color & "'>" & Tit & "<span class='tooltiptext'>" & aux.Datos & "</span></div>"
        End If
        Return T
    End Function
    Public Function GetEfect(ByVal Extra As NSFileControl4.NSFile, Optional ByVal Tit As String = "<b>C</b>") As String

        Dim T As String
        If Mobile Then
            T = "<a href=""javascript:GetEfect('" & Extra.KField(1, 0) & "','" & Extra.KField(3, 0) & "')""'>" & Tit & "</a>"
        Else
            Dim aux As GetDatosContextual = LeerCARTERAEnlace(Extra.KField(6, 0), Extra.BookMark.ToString, Extra.KField(1, 0) & "|" & Extra.KField(3, 0), DatosDir(""), EmpName, ConfigDir())
            Dim Color As String = "green"
            If aux.SinDatos Then
                Color = "red"
            ElseIf Not aux.Cuadrado Then
                Color = "orange"
            End If
            T = "<div class = 'tooltip' style='color:" & Color & "'>" & Tit & "<span class='tooltiptext'>" & aux.Datos & "</span></div>"
        End If
        Return T
    End Function
    Public Function GetNotas(ByVal Extra As NSFileControl4.NSFile) As String
        Dim t As String = ""
        Dim aux As String = HttpUtility.HtmlEncode(Extra.KField(16, 0).Trim).Replace(Chr(13) & Chr(10), "<BR>")
        aux = aux.Replace(Chr(10), "<BR>")
        aux = aux.Replace(vbTab, " ")
        If Mobile Then
            t &= "&nbsp;&nbsp;" & "<a href=""javascript:ShowNotas('" & Extra.BookMark & "')""><b>*</b></a>"

        Else
            t &= "<div class = 'tooltip'><b>&nbsp;*</b><span class='tooltiptext'>" & aux & "</span></div>"
        End If
        Return t
    End Function




End Class
