Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports NSFileControl4
Imports Newtonsoft.Json
Imports System.Text.Json
Partial Friend Class ObviNor
    Private Function LeerPlan4(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim linea() As String = Split(RDR.Value, "|")
        Dim Cuenta As String = ""
        Dim Empresa As String = GetEmpresa(RDR)
        Dim EmpresaLeer As String = ""
        Dim PlanC As String = "PLANC"
        Dim j As Integer
        Dim Salida As New Text.StringBuilder

        Dim File As New NSFile("", "")
        Try
            Cuenta = linea(0)
            If linea(1).Trim <> "" Then
                Empresa = linea(1).Trim
                EmpresaLeer = Empresa
            End If
            If UBound(linea) > 2 Then
                If linea(3).Trim <> "" Then
                    Empresa = linea(3).Trim
                    EmpresaLeer = Empresa
                End If
            End If
            If UBound(linea) > 1 Then
                If linea(2).Trim <> "" Then
                    PlanC = linea(2).Trim
                End If
            End If
            If PlanC.Length <> 5 Then
                Return ""
            End If

            OpenTable(File, Empresa, PlanC)
            If File.SeekKey(Cuenta) Then
                Dim DebeX, HaberX, SubTotalX As Double
                Dim Total As Double
                Dim c As New Collection
                Dim Periodo As String
                ' Ordenar meses
                If MesApertura = "01" Then
                    For j = 0 To 14
                        c.Add(j)
                    Next
                Else
                    c.Add(0)
                    For j = MesApertura To 12
                        c.Add(j)
                    Next
                    For j = 1 To MesApertura - 1
                        c.Add(j)
                    Next
                    c.Add(13)
                    c.Add(14)
                End If

                Periodo = ""

                Dim Acumulado As String = GetTotal("AÑO", Empresa)
                Dim CCtaSbal As String = File.KField(2).Trim
                Dim CNCtaExi As String = File.KField(14).Trim
                Dim CNTipo As String = File.KField(6).Trim
                Dim CNCodFlujo As String = File.KField(10).Trim
                Dim Orden As String = File.KField(26).Trim
                Dim CNNaturaleza As String = File.KField(27).Trim
                Dim CNFecAper As String = File.KField(28).Trim
                Dim CNFecCierre As String = File.KField(29).Trim
                Dim CNSigno As String = File.KField(30).Trim
                Dim CNSinSaldo As String = File.KField(31).Trim
                Dim EsConci As String = File.KField(4).Trim

                If File.KField(2) = Chr(0) Then CCtaSbal = ""
                If InStr(File.KField(14), Chr(0)) <> 0 Then CNCtaExi = ""
                If InStr(File.KField(6), Chr(0)) <> 0 Then CNTipo = "0"
                If InStr(File.KField(10), Chr(0)) <> 0 Then CNCodFlujo = "0"
                If InStr(File.KField(26), Chr(0)) <> 0 Then Orden = "0"
                If InStr(File.KField(27), Chr(0)) <> 0 Then CNNaturaleza = ""
                If InStr(File.KField(28), Chr(0)) <> 0 Then CNFecAper = "0"
                If InStr(File.KField(29), Chr(0)) <> 0 Then CNFecCierre = "0"
                If InStr(File.KField(30), Chr(0)) <> 0 Then CNSigno = "0"
                If InStr(File.KField(31), Chr(0)) <> 0 Then CNSinSaldo = "0"

                If InStr(File.KField(4), Chr(0)) <> 0 Then EsConci = ""
                If File.KField(4).ToUpper = "ERROR" Then EsConci = ""
                Dim XS As String = CNCtaExi + "|" + CNTipo + "|" _
                        + CNCodFlujo + "|" + Orden + "|" + CNNaturaleza + "|" + _
                        CNFecAper + "|" + CNFecCierre + "|" + CNSigno + "|" + CNSinSaldo + "|" + _
                        EsConci + "|"
                Salida.Append(File.KField(1) + "|" + File.KField(2).Trim + "|" + File.KField(3) + "|" + _
                        Acumulado + "|" + XS)
                For Each I As Integer In c
                    DebeX = File.KField(12, I)
                    HaberX = File.KField(13, I)
                    SubTotalX = DebeX + HaberX
                    Total += DebeX + HaberX
                    Periodo = MES(I)
                    If MesApertura <> "01" Then
                        Select Case I
                            Case 1 To 12
                                Periodo = MES(I) + " (" + RightYear(I) + ")"
                        End Select
                    End If
                    If File.KField(3) = "0" Then
                        Salida.Append(Cuenta + "¬" + CStr(I) + "¬" + EmpresaLeer + "¬" + PlanC + "¬" + CCtaSbal)
                        Salida.Append(vbTab)
                    End If
                    Salida.Append(Periodo + vbTab + NSFormat(DebeX, "###,###,##0.00") + vbTab + _
                            NSFormat(HaberX, "###,###,##0.00") + vbTab + NSFormat(SubTotalX, "###,###,##0.00") + vbTab)
                    If SubTotalX <> 0 Then
                        Salida.Append(NSFormat(Total, "###,###,##0.00"))
                    Else
                        Salida.Append(NSFormat(0, "###,###,##0.00"))
                    End If
                    Salida.Append(vbCrLf)
                Next
            End If
            Return Salida.ToString()
        Catch ex As Exception
            AuditFile("Error " + ex.Message)
            Return "ERROR La Cuenta " + Cuenta + " No existe " + ex.Message
        Finally
            File.CloseDB()
        End Try

    End Function
    Private Function LeerPlan1(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim linea() As String = Split(RDR.Value, "|")
        Dim Cuenta As String = ""
        Dim Empresa As String = GetEmpresa(RDR)
        Dim PlanC As String = "PLANC"
        Dim j As Integer
        Dim Periodo As String = ""
        Dim Td As String = GetTotal("AÑO", Empresa)


        Cuenta = linea(0)
        If linea(1).Trim <> "" Then
            Empresa = linea(1).Trim
        End If
        If UBound(linea) > 2 Then
            If linea(3).Trim <> "" Then
                Empresa = linea(3).Trim
            End If
        End If
        If UBound(linea) > 1 Then
            If linea(2).Trim <> "" Then
                PlanC = linea(2).Trim
            End If
        End If
        If PlanC.Length <> 5 Then
            Return ""
        End If
        Dim Salida As New StringBuilder()
        Dim File As New NSFile("", "")
        OpenTable(File, Empresa, PlanC)
        If File.SeekKey(Cuenta) Then

            Dim CCtaSbal As String = File.KField(2).Trim
            Dim DebeX, HaberX, SubTotalX As Double
            Dim Total As Double
            Dim I As Integer

            Dim c As New Collection

            ' Ordenar meses
            If MesApertura = "01" Then
                For j = 0 To 14
                    c.Add(j)
                Next
            Else
                c.Add(0)
                For j = MesApertura To 12
                    c.Add(j)
                Next
                For j = 1 To MesApertura - 1
                    c.Add(j)
                Next
                c.Add(13)
                c.Add(14)
            End If
            For Each i In c
                Salida.Append(File.KField(1) + "¬" + CStr(i) + "¬" + _
                Empresa + "¬" + PlanC + "¬" + File.KField(2).Trim + "¬" + _
                File.KField(3) + "¬")
                DebeX = File.KField(12, i)
                HaberX = File.KField(13, i)
                SubTotalX = DebeX + HaberX

                Total += DebeX + HaberX
                Periodo = MES(i)
                If MesApertura <> "01" Then
                    Select Case i
                        Case 1 To 12
                            Periodo = Periodo + " (" + RightYear(i) + ")"
                    End Select
                End If
                Salida.Append(vbTab + Periodo + vbTab + NSFormat(DebeX, "###,###,##0.00") + vbTab + _
                        NSFormat(HaberX, "###,###,##0.00") + vbTab + NSFormat(SubTotalX, "###,###,##0.00") + vbTab)
                If SubTotalX <> 0 Then
                    Salida.Append(NSFormat(Total, "###,###,##0.00"))
                Else
                    Salida.Append(NSFormat(0, "###,###,##0.00"))
                End If
                Salida.Append(vbCrLf)
            Next
            File.CloseDB()
            Return Salida.ToString()
        Else
            File.CloseDB()
            Return "ERROR La Cuenta " + Cuenta + " No existe"
        End If
    End Function
    Private Function LeerPlan2(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim linea() As String = Split(RDR.Value, "|")
        Dim Cuenta As String = RDR.Value
        Dim Empresa As String = GetEmpresa(RDR)
        Dim EmpresaLeer As String = ""
        Dim PlanC As String = "PLANC"

        Cuenta = linea(0)
        If linea(1).Trim <> "" Then
            Empresa = linea(1).Trim
            EmpresaLeer = ",""" + Empresa + """"
        End If
        If UBound(linea) > 2 Then
            If linea(3).Trim <> "" Then
                Empresa = linea(3).Trim
                EmpresaLeer = ",""" + Empresa + """"
            End If
        End If
        If UBound(linea) > 1 Then
            If linea(2).Trim <> "" Then
                PlanC = linea(2).Trim
            End If
        End If
        If PlanC.Length <> 5 Then
            Return ""
        End If
        Dim tt() As String = Split("Periodo,Debe,Haber,Saldo,Acumulado", ",")
        Dim Salida As New StringBuilder()
        Salida.Append("<TABLE style=""BORDER-COLLAPSE: collapse"" ALIGN=CENTER BORDERCOLOR=Blue BGCOLOR=""White"" BORDER=1  cellPadding=""3"">")
        Salida.Append("<TR>")
        Dim j As Integer
        For j = 0 To UBound(tt)
            Salida.Append("<TH>" + tt(j) + "</TH>")
        Next
        Salida.Append("</TR>")


        Dim File As New NSFile("", "")
        OpenTable(File, Empresa, PlanC)
        If File.SeekKey(Cuenta) Then
            Dim DebeX, HaberX, SubTotalX As Double
            Dim Total As Double
            Dim Periodo As String
            ' Ordenar meses

            Dim c As New Collection
            If MesApertura = "01" Then
                For j = 0 To 14
                    c.Add(j)
                Next
            Else
                c.Add(0)
                For j = MesApertura To 12
                    c.Add(j)
                Next
                For j = 1 To MesApertura - 1
                    c.Add(j)
                Next
                c.Add(13)
                c.Add(14)
            End If


            Periodo = ""
            For Each j In c
                DebeX = File.KField(12, j)
                HaberX = File.KField(13, j)
                SubTotalX = DebeX + HaberX

                Total += DebeX + HaberX
                Periodo = MES(j)
                If MesApertura <> "01" Then
                    Select Case j
                        Case 1 To 12
                            Periodo = Periodo + " (" + RightYear(j) + ")"
                    End Select
                End If

                If File.KField(3) = "0" Then
                    Salida.Append("<TR><TD ALIGN=LEFT><A HREF='javascript:LeerExtracto(""" + """ ," + CStr(j) + ",""" + Cuenta + """, """ + Cuenta + " " + File.KField(2).Trim + """" + EmpresaLeer + ")'>" + Periodo + "</A></TD><TD ALIGN=RIGHT>" + NSFormat(DebeX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>" + _
                            NSFormat(HaberX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>" + NSFormat(SubTotalX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>")

                Else
                    Salida.Append("<TR><TD ALIGN=LEFT>" + Periodo + "</TD><TD ALIGN=RIGHT>" + NSFormat(DebeX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>" + _
                            NSFormat(HaberX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>" + NSFormat(SubTotalX, "###,###,##0.00") + "</TD><TD ALIGN=RIGHT>")


                End If
                If SubTotalX <> 0 Then
                    Salida.Append(NSFormat(Total, "###,###,##0.00") + vbTab)
                Else
                    Salida.Append(NSFormat(0, "###,###,##0.00") + vbTab)
                End If
                Salida.Append("</TD></TR>")
            Next
            Salida.Append("</TABLE>")
            Salida.Append("<title>" + File.KField(1) + " " + File.KField(2) + "</title>")

            File.CloseDB()
            Return Salida.ToString()
        Else
            File.CloseDB()
            Return ""
        End If
    End Function
    Private Function LeerPlan3(ByVal m As Menu) As String
        Dim Salida As New StringBuilder()
        Dim strExcluye As String = "Cuenta => " + m.GetValue(0)
        strExcluye = strExcluye + " AND CUENTA <= " + m.GetValue(1)
        If m.GetValue(2) <> "6" Then
            strExcluye = strExcluye + " AND NIVEL=" + m.GetValue(2)
        End If
        Dim F As New NSFile("", "")
        OpenTable(F, m.Empresa, "Planc")
        With F
            .Filter(strExcluye)
            .MoveFirst()
            While Not .Eof
                Salida.Append(.KField(1).Trim() + vbTab + .KField(2).Trim() + vbCrLf)
                .MoveNext(True)
            End While
            .CloseDB()
        End With
        Return Salida.ToString()
    End Function
    Private Function ComprobarImagenes2(ByVal m As Menu) As String
        If Not FileIO.FileSystem.DirectoryExists(DatosDir("") + m.Empresa) Then
            Return ""
        End If

        Dim renombrar As Boolean = False
        If m.GetValue(0) = "1" Then
            renombrar = True
        End If
        Dim NuevoNombre As String = ""
        Dim di As DirectoryInfo = New DirectoryInfo(DatosDir("") + m.Empresa)
        Dim aryFi As FileInfo() = di.GetFiles("*.pdf")
        Try
            For Each fi As FileInfo In aryFi
                If fi.Name.Length() < 26 Then
                    If renombrar Then
                        NuevoNombre = fi.Name.Substring(0, fi.Name.LastIndexOf(".")).PadRight(22) + ".pdf"
                        File.Move(fi.FullName, Path.Combine(Path.GetDirectoryName(fi.FullName), NuevoNombre))
                        Continue For
                    End If
                    Return "BAD"
                End If
            Next
        Catch ex As Exception
            Return "ERROR" + ex.Message
        End Try
        Return "OK"
    End Function
    Private Function LeerCentrosCosto(ByVal m As Menu) As String
        Return LeerCentrosCosto(m.GetValue(0), m.GetValue(1), m.GetValue(2), m.Empresa)
    End Function
    Private Function LeerCentrosCosto(ByVal DCuenta As String, ByVal HCuenta As String, ByVal Nivel As String, ByVal Empresa As String) As String
        Dim Salida As New StringBuilder()
        Dim strExcluye As String = "Cuenta => " + DCuenta
        strExcluye = strExcluye + " AND CUENTA <= " + HCuenta
        If Nivel <> "6" Then
            strExcluye = strExcluye + " AND NIVEL=" + Nivel
        End If
        Dim F As New NSFile("", "")
        OpenTable(F, Empresa, "Costo")
        With F
            .Filter(strExcluye)
            .MoveFirst()
            While Not .EOF
                Salida.Append(.KField(1) + vbTab + .KField(2) + vbCrLf)
                .MoveNext(True)
            End While
            .CloseDB()
        End With
        Return Salida.ToString()

    End Function
    Public Function BuscarCosto(ByVal rdr As XmlTextReader) As String
        Dim Salida As New StringBuilder
        Dim t As String
        rdr.Read()
        Dim Q As String = rdr.Value.Trim
        If Q.Trim.Length = 0 Then Return ""

        MaxAnali = CInt(Right("00" & GetTotal("NivelesCosto"), 2))

        If Q.Contains(".") Then
            t = "0000000000".Substring(0, Math.Max(0, MaxAnali + 1 - Q.Length))
            Q = Q.Replace(".", t)
        End If
        Dim Empresa As String = GetEmpresa(rdr)
        Dim FilePlanc As New NSFile("", "")
        OpenTable(FilePlanc, Empresa, "Costo")
        Dim filter As String = ""

        If Asc(Q) >= 48 And Asc(Q) <= 57 Then
            If Q.Contains("*") Or Q.Contains("?") Then
                filter = "CUENTA LIKE " + Q
            Else
                If Q.Length < MaxAnali Then
                    filter = "CUENTA LIKE " + Q + "*"
                Else
                    filter = "CUENTA = " + Q
                End If
            End If

        Else
            If Q.Contains("*") Or Q.Contains("?") Then
                filter = "TITULO LIKE " + Q
            Else
                filter = "TITULO LIKE " + Q + "*"
            End If
        End If
        With FilePlanc
            .Filter(filter)
            .MoveFirst()
            If .RecordCount = 0 Then
                Salida.Append("0" + vbTab)
            ElseIf .RecordCount = 1 Then
                Salida.Append("1" + vbTab + .KField(1).Trim() + "," + .KField(2).Trim)
            Else
                Salida.Append("2")
                While Not .Eof
                    Salida.Append(vbTab + .KField(1).Trim() + "," + .KField(2).Trim)
                    .MoveNext(True)
                End While
            End If
            .CloseDB()
        End With
        Return Salida.ToString
    End Function
    Public Function CostoVerificaCta(ByVal rdr As XmlTextReader) As String
        rdr.Read()
        Dim cuenta As String = rdr.Value.Trim
        Dim Anali As String = ""
        Dim X As String = ""
        Dim a As String = ""

        MaxAnali = CInt(Right("00" & GetTotal("NivelesCosto"), 2))
        Dim Empresa As String = GetEmpresa(rdr)
        Dim File As New NSFile("", "")
        OpenTable(File, Empresa, "Costo")
        With File
            If cuenta.EndsWith("*") Then
                a = cuenta.Replace("*", "").Trim & "??????????".Substring(0, MaxAnali - cuenta.Replace("*", "").Trim.Length)
                .Filter("CUENTA LIKE " + a)
                If .RecordCount = 0 Then
                    .CloseDB()
                    Return (cuenta.Replace("*", "").Trim + "0000000000").Substring(0, MaxAnali)
                End If
                .MoveLast()
                Anali = CStr(CLng(.KField(1)) + 1).PadLeft(.KField(1).Trim.Length, "0"c)
                .CloseDB()
                If Anali Like a Then
                    Return Anali
                Else
                    Return "ERROR No se pueden crear más cuenta con el criterio elegido"
                End If

            End If
            If cuenta.Contains(".") Then
                X = "0000000000".Substring(0, MaxAnali + 1 - cuenta.Length)
                cuenta = cuenta.Replace(".", X)
            End If

            If cuenta.Length <> MaxAnali Then
                .CloseDB()
                Return "ERROR Lóngitud de cuenta = " + CStr(MaxAnali) + " dígitos"
            End If
            Dim Existe As Boolean = False
            X = "Cuenta =" + cuenta
            With File
                .SeekKey(cuenta)
                If .BookMark > 0 Then Existe = True
                .CloseDB()
            End With
            If Existe Then
                Return "ERROR Cuenta ya existe"
            Else
                Return cuenta
            End If
        End With

    End Function
    Public Function GetCentroCosto(ByVal RDR As XmlTextReader) As String
        RDR.Read()
        Dim Cuenta As String = RDR.Value
        Dim Empresa As String = GetEmpresa(RDR)
        Dim NombreCC As String = ""
        Dim DebeX As Double = 0
        Dim Total As Double = 0
        Dim Total2 As String = ""
        Dim Salida As New StringBuilder
        Dim Sx As String = "Cuenta =" + Cuenta
        Dim File As New NSFile("", "")
        If Main1.GET_TOTAL("ModuloElectricas", DatosDir("") + Empresa) = "1" Then
            OpenTable(File, Empresa, "MELEC")
        Else
            OpenTable(File, Empresa, "Costo")
        End If
        With File
            .Filter(Sx)
            .MoveFirst()
            If .BookMark > 0 Then
                NombreCC = .KField(2).Trim
                For i As Integer = 1 To 12
                    DebeX = Main1.RoundD(CDbl(.KField(12, i)) + CDbl(.KField(13, i)), 2)
                    Total += DebeX
                    If DebeX = 0 Then Total2 = "0" Else Total2 = CStr(Total)
                    Salida.Append(MES(i) + vbTab + .KField(12, i) + vbTab + .KField(13, i) + vbTab + CStr(DebeX) + vbTab + Total2 + vbCrLf)
                Next
            Else
                NombreCC = "NO EXISTE"
                For i As Integer = 1 To 12
                    Salida.Append(MES(i) + vbTab + "0" + vbTab + "0" + vbTab + "0" + vbTab + "0" + vbCrLf)
                Next
            End If
            .CloseDB()
        End With

        Return NombreCC + "|" + Salida.ToString()
    End Function
    Public Function Existeenbalances(Lacuenta As String) As Boolean

        If Len(Lacuenta) < 6 Then Return True
        Dim SS As String = Lacuenta.Substring(0, 3)

        If SS.Substring(0, 2) = "57" Then
            SS = "57"
        End If
        Try
            Dim x As String = MainMenu.SharedSubs.LoadResource("PYMES07.TXT", False)
            If Not x.Contains(SS) Then Return False
            If Not MainMenu.SharedSubs.LoadResource("ABREVIAD07.TXT", False).Contains(SS) Then Return False
            If Not MainMenu.SharedSubs.LoadResource("NORMAL07.TXT", False).Contains(SS) Then Return False
        Catch ex As Exception
        End Try
        Return True
    End Function

End Class
