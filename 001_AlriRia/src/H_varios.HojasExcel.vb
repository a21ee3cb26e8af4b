Option Strict Off
Option Explicit On
Imports NSFileControl4
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Text.Json.Serialization

Partial Friend Class H_varios

    Private Function CalculoCanal(ByVal nsfx As NSFile, ByVal Valores As String()) As Double
        Dim Total = 0.0#
        Dim Cta As String = Valores(0)
        Dim Canal As String = Replace(Valores(6), Chr(34), "", , , vbBinaryCompare)
        Dim Informacion As Double = Val(Valores(2))
        Dim MesInicio As String = Valores(3)
        Dim MesFin As String = Valores(4)
        Dim Grabar As Boolean = False
        Dim Mes As String = "01"
        Dim Apertura As Boolean = False
        Dim TotalD As Double
        Dim TotalH As Double
        With nsfx
            nsfx.Filter("cuenta = " & Cta & "* and Canal =" & Canal)
            .MoveFirst()
            If MesInicio = "0" Then Apertura = True
            While Not nsfx.Eof
                Grabar = False
                Mes = .KField(1)
                Mes = Mes.Substring(3, 2)
                If (CInt(Mes) >= CInt(MesInicio) And (CInt(Mes) <= CInt(MesFin))) Then
                    If (Not Apertura And .KField(8) = "A") Then
                        Grabar = False
                    Else
                        Grabar = True
                    End If
                Else
                    Grabar = False
                End If
                If Grabar = True Then
                    Select Case Val(Valores(2))
                        Case 1
                            TotalD = TotalD + .KField(6)
                        Case 2
                            TotalH = TotalH + .KField(6)
                    End Select
                    Total = Total + .KField(6)
                End If
                .MoveNext()
            End While
        End With
        Select Case Informacion
            Case 1
                Total = TotalD
            Case 2
                Total = TotalH
                Total = -Total
            Case 3
                If Total < 0 Then Total = 0
            Case 4
                If Total > 0 Then
                    Total = 0
                Else
                    Total = -Total
                End If
        End Select
        Return Total
    End Function
    Private Function CalculoCentroCosto(ByVal nsfx As NSFile, ByVal Valores As String()) As Double
        Dim Total = 0.0#
        Dim Cta As String = Valores(0)
        Dim Ana As String = Replace(Valores(7), Chr(34), "", , , vbBinaryCompare)
        Dim Informacion As Double = Val(Valores(2))
        Dim MesInicio As String = Valores(3)
        Dim MesFin As String = Valores(4)
        Dim Grabar As Boolean = False
        Dim Mes As String
        Dim Apertura As Boolean = False
        Dim TotalD As Double
        Dim TotalH As Double
        With nsfx
            nsfx.Filter("Cuenta Contable = " & Cta & "* and Cuenta Analítica =" & Ana)
            .MoveFirst()
            If MesInicio = "0" Then
                Apertura = True
            End If
            While Not nsfx.Eof
                Grabar = False
                Mes = .KField(1)
                Mes = Mes.Substring(3, 2)
                If (CInt(Mes) >= CInt(MesInicio) And (CInt(Mes) <= CInt(MesFin))) Then
                    If (Not Apertura And .KField(8) = "A") Then
                        Grabar = False
                    Else
                        Grabar = True
                    End If
                Else
                    Grabar = False
                End If
                If Grabar = True Then
                    Select Case Val(Valores(2))
                        Case 1
                            TotalD = TotalD + .KField(13)
                        Case 2
                            TotalH = TotalH + .KField(13)
                    End Select
                    Total = Total + .KField(13)
                End If
                .MoveNext()
            End While
        End With
        Select Case Informacion
            Case 1
                Total = TotalD
            Case 2
                Total = TotalH
                Total = -Total
            Case 3
                If Total < 0 Then Total = 0
            Case 4
                If Total > 0 Then
                    Total = 0
                Else
                    Total = -Total
                End If
        End Select
        Return Total
    End Function

    Public Function FixNombreEmpresa(ByVal NombreEmpresa As String) As String
        If InStr(NombreEmpresa, "\") > 0 Then
            NombreEmpresa = Mid(NombreEmpresa, InStrRev(NombreEmpresa, "\") + 1)
        End If
        If NombreEmpresa.ToUpper.EndsWith(".NST") Then
            NombreEmpresa = Left(NombreEmpresa, Len(NombreEmpresa) - 4)
        End If
        Return NombreEmpresa
    End Function

    Function ClosingParens(ByVal StrVal As String, Optional ByVal Offset As Integer = 1) As Integer
        Dim Ind As Integer
        Dim Depth As Integer = 0
        Dim Found As Boolean
        If Offset < 1 Then Offset = 1
        For Ind = Offset To StrVal.Length
            If Mid(StrVal, Ind, 1) = "(" Then Depth += 1 : Found = True
            If Mid(StrVal, Ind, 1) = ")" Then Depth -= 1
            If Depth = 0 And Found Then
                Return Ind
            End If
        Next
        'return zero if there's no closing paren
        Return 0
    End Function
    Function GetExcelEmpresas() As String()
        Dim Lst(15) As String
        Lst(1) = Empresa
        Lst(2) = GetTotal2("Empresa Anterior")
        For i As Integer = 3 To 9
            Lst(i) = GetTotal2("EmpresaExcel" & i)
        Next
        If Lst(2) = "" Then Lst(2) = GetTotal2("EmpresaExcel2")
        Return Lst
    End Function
    Public Function DescargarHojaExcel(m As Menu, UpLoadDirExcel As String) As String
        Dim Valor As String = m.GetValue(1)
        Dim Fich As New FileInfo(UpLoadDirExcel & Valor)
        If Not RutaEnCarpeta(UpLoadDirExcel, UpLoadDirExcel & Valor) Then
            Return "ERROR No hay hojas de cálculo"
        End If
        If UCase(Fich.Extension) <> ".XLS" Or Valor = "" Then
            If IO.File.Exists(UpLoadDirExcel & Valor) Then Kill(UpLoadDirExcel & Valor)
            Return "ERROR No hay hojas de cálculo"
        End If
        Return UpLoadDirExcel & Valor
    End Function

    Private Sub Borra_Excel_VBA()
    End Sub
    Private Function RutaEnCarpeta(ByVal Carpeta As String, ByVal Ruta As String) As Boolean
        Dim Base As String = Path.GetDirectoryName(Path.GetFullPath(Carpeta & "x"))
        If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then Base &= Path.DirectorySeparatorChar.ToString()
        Return Path.GetFullPath(Ruta).StartsWith(Base, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function BorraHojaExcel(m As Menu, UpLoadDirExcel As String) As String
        Dim Valor As String = m.GetValue(1)
        If m.GetValue(2) <> "1" Then Return "ERROR Debe marcar la casilla 'Eliminar Documento'"
        Dim Fich As New FileInfo(UpLoadDirExcel & Valor)
        If Not RutaEnCarpeta(UpLoadDirExcel, UpLoadDirExcel & Valor) Then Return "ERROR El archivo no existe"
        If IO.File.Exists(UpLoadDirExcel & Valor) Then
            Try
                Kill(UpLoadDirExcel & Valor)
                Return "OK"
            Catch ex As Exception
                Return "ERROR " & Valor & "   no se pudo eliminar !"
            End Try
        Else
            Return "ERROR El archivo no existe"
        End If
    End Function
    Public Function AñadirAFavoritos(m As Menu, ArchivoFavoritos As String) As String
        Dim Retorno As String = ""
        Select Case CInt(m.Funct)
            Case 385
                Dim Valor As String = m.GetValue(1)
                If Valor = "" Then
                    Return "ERROR: Debe elegir una hoja de cálculo"
                End If
                If Valor = "" Then
                    Retorno = "ERROR: Debe elegir una hoja de cálculo"
                Else
                    Dim Favorito As New Favorito
                    Favorito.ARCHIVO = Valor
                    Favorito.TOOLTIP = Valor
                    Favorito.COMANDO = "EXCEL"
                    Favorito.IP = ""
                    Favorito.IMAGE = "EXCEL"
                    Favorito.NUMERO = 0
                    Favorito.VARIOS = ""
                    Return PutFavorito(Favorito, ArchivoFavoritos)
                End If
            Case Else
                Return ""
        End Select
        Return Retorno
    End Function
    Function Occurs(Valor_a_buscar As String, Cadena As String) As Integer
        Dim n As Integer = 0
        Dim jx As Integer() = Nothing
        Dim jc As Integer = 0
        Do
            n = Cadena.IndexOf(Valor_a_buscar, n)
            If n >= 0 Then
                jc += 1
                ReDim Preserve jx(jc)
                jx(jc) = n
                n += 1
            Else
                Exit Do
            End If
        Loop
        Return jc
    End Function
    Public Function FixLLaves(ByVal Formula As String) As String
        If Formula.IndexOf("{") = -1 Then Return Formula
        If (Formula.ToUpper.StartsWith("CN(") Or Formula.ToUpper.StartsWith("=CN(")) And ClosingParens(Formula) = Formula.Length And Formula.EndsWith(")") Then
            Dim Inicio As Integer = Formula.IndexOf("(") + 1
            Return CNLLaves(Formula.Substring(Inicio, Formula.Length - 1 - Inicio))
        End If
        Dim Params() As String = {}
        Dim FixedParams() As String = {}
        Dim PCount As Integer = -1
        Dim Offset As Integer = 0
        Dim CNOffset As Integer = 0
        Dim POffset As Integer = 0
        Dim oPOffset As Integer = 0
        Dim coPOffset As Integer = 0
        Dim ocoPOffset As Integer = 0

        If Formula.IndexOf("(") > -1 Then
            Do
                Offset = Formula.IndexOf("(", CNOffset)
                POffset = Offset
                oPOffset = Offset + 1
                coPOffset = oPOffset + 1
                CNOffset = Formula.ToUpper.IndexOf("CN(", CNOffset)
                If Offset > CNOffset Then
                    Offset = CNOffset
                    oPOffset = Offset
                    coPOffset = Offset
                End If
                If Offset = -1 Then Exit Do
                CNOffset = ClosingParens(Formula, POffset)
                If CNOffset = 0 Then Throw New SyntaxErrorException
                PCount += 1
                ReDim Preserve Params(PCount)
                ReDim Preserve FixedParams(PCount)
                Params(PCount) = Formula.Substring(oPOffset, CNOffset - coPOffset)
                FixedParams(PCount) = FixLLaves(Params(PCount))
            Loop
            For i As Integer = 0 To UBound(Params)
                Formula = Formula.Replace(Params(i), FixedParams(i))
            Next
        End If
        Return Formula
    End Function
    Public Function CNLLaves(ByVal Formula As String) As String
        Dim Str As String = ""
        Dim Ex As String() = {}
        Dim ind As Integer
        Dim Str2 As String = ""
        If InStr(Formula, "{") = 0 Then Return "()"
        Str = ""
        Dim str5 As String = Mid(Formula, InStr(Formula, "{") + 1, InStr(Formula, "}") - InStr(Formula, "{") - 1)
        Str2 = Mid(Formula, InStr(Formula, "{"), InStr(Formula, "}") - InStr(Formula, "{") + 1)
        Ex = str5.Split(","c, ";"c)
        For ind = 0 To Ex.Length - 1
            Ex(ind) = Formula.Replace(Str2, Ex(ind))
            Str += "cn(" & Ex(ind) & ")"
            If ind < Ex.Length - 1 Then
                Str += "+"
            End If
        Next
        Return "(" & Str & ")"
    End Function
    Function UltimoMes(ByVal Apertura As Integer) As Integer
        If Apertura = 1 Then
            Return 12
        Else
            Return Apertura - 1
        End If
    End Function
    Public Sub GetDHS(nsf As NSFile, DesdeMes As Integer, HastaMes As Integer, ByRef Saldos As Double(), Apertura As String)
        For i As Integer = 0 To 3
            Saldos(i) = 0.0#
        Next
        If DesdeMes = HastaMes Or Apertura = "01" Then
            For i As Integer = DesdeMes To HastaMes
                Saldos(0) += nsf.KField(12, i)
                Saldos(1) += nsf.KField(13, i)
            Next
        Else
            If DesdeMes = 0 Then
                Saldos(0) += nsf.KField(12)
                Saldos(1) += nsf.KField(13)
                DesdeMes = Apertura
            End If
            If HastaMes > DesdeMes Then
                For i As Integer = DesdeMes To HastaMes
                    Saldos(0) += nsf.KField(12, i)
                    Saldos(1) += nsf.KField(13, i)
                Next
            Else  'Hasta mes < Desde Mes (Pasaremos al siguiente ejercicio)
                For i As Integer = DesdeMes To 12
                    Saldos(0) += nsf.KField(12, i)
                    Saldos(1) += nsf.KField(13, i)
                Next
                For i As Integer = 1 To HastaMes
                    Saldos(0) += nsf.KField(12, i)
                    Saldos(1) += nsf.KField(13, i)
                Next
            End If
        End If
        If Saldos(0) + Saldos(1) > 0 Then
            Saldos(2) = Saldos(0) + Saldos(1)
        Else
            Saldos(3) = Saldos(0) + Saldos(1)
        End If
        For i As Integer = 0 To 3
            Saldos(i) = Main1.RoundD(Saldos(i), 2)
        Next
    End Sub
    Function GetDHSPresu(nsf As NSFile, DesdeMes As Integer, HastaMes As Integer,
                         Apertura As String) As Double
        Dim s As Double = 0.0#
        Dim i As Integer
        If DesdeMes > HastaMes And Apertura <> "01" Then
            For i = DesdeMes - 1 To 11
                s += nsf.KField(3, i)
            Next i
            For i = 0 To HastaMes - 1
                s += nsf.KField(3, i)
            Next i
        Else
            For i = DesdeMes - 1 To HastaMes - 1
                s += nsf.KField(3, i)
            Next i
        End If
        Return s
    End Function
    Public Function CrearDirectorioModelo(NuevaCarpeta As String, ModeloDir As String) As String
        If Left(NuevaCarpeta, 15) = "Directorio_Raiz" Then NuevaCarpeta = NuevaCarpeta.Replace("Directorio_Raiz\", "")
        If Left(NuevaCarpeta, 16) = "sApuntes_Modelo\" Then NuevaCarpeta = NuevaCarpeta.Replace("sApuntes_Modelo\", "")
        NuevaCarpeta = ModeloDir & NuevaCarpeta

        Try
            If System.IO.Directory.Exists(NuevaCarpeta) Then
                Return " Carpeta " & NuevaCarpeta & " ya existe"
            End If
            If IO.File.Exists(Left(NuevaCarpeta, InStrRev(NuevaCarpeta, "\") - 1) & ".nsm") Then
                Dim pp As String = Mid(NuevaCarpeta, InStrRev(NuevaCarpeta, "\"))
                Dim Antes As String = Left(NuevaCarpeta, InStrRev(NuevaCarpeta, "\") - 1)
                NuevaCarpeta = Left(Antes, InStrRev(Antes, "\") - 1) & pp
            End If
            System.IO.Directory.CreateDirectory(NuevaCarpeta)
            Return "OK"
        Catch e As Exception
            Return " No fue posible crear la carpeta "
        End Try
    End Function
    Function Lik(ByVal Str As String) As String
        Dim Long_x As Integer
        Dim i As Integer
        Long_x = Len(Trim(Str))
        If Long_x < 10 Then
            For i = Str.Length + 1 To 10
                Str = Str & Chr(63)
            Next i
        End If
        Lik = Str
    End Function

    Function GetTotal2(ByVal Var As String, Optional ByVal AltEmpresa As String = "") As String
        If AltEmpresa = "" Then AltEmpresa = Empresa
        If AltEmpresa = "" Then Stop
        If DatosDir = "" Then Stop
        Return Main1.GetTotal(Var, DatosDir, AltEmpresa)
    End Function

    Function GetFavorito(ByVal Numero As String, ByVal ArchivoFavoritos As String) As Favorito
        Dim L As List(Of Favorito) = GetFavoritos(ArchivoFavoritos)
        If IsNothing(L) Then Return Nothing
        For Each fav As Favorito In L
            If Numero = fav.NUMERO.ToString() Then
                Return fav
            End If
        Next
        Return Nothing
    End Function
    Function GetAllFavoritos(ByVal ArchivoFavoritos As String) As String
        Dim s As New StringBuilder
        Dim L As List(Of Favorito) = GetFavoritos(ArchivoFavoritos)
        If IsNothing(L) Then Return ""
        For Each F In L
            s.Append(F.NUMERO & vbTab)
            s.Append(F.COMANDO & vbTab)
            s.Append(F.ARCHIVO & vbTab)
            s.Append(F.VARIOS & vbTab)
            s.Append(F.IP & vbTab)
            s.Append(F.IMAGE & vbTab)
            s.Append(F.TOOLTIP & vbCrLf)
        Next
        Return s.ToString
    End Function
    Function GetFavoritos(ByVal ArchivoFavoritos As String) As List(Of Favorito)
        Dim myobj As List(Of Favorito) = Nothing
        If Not File.Exists(ArchivoFavoritos) Then Return myobj
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(List(Of Favorito)), New XmlRootAttribute("Favoritos"))
        Using tr As FileStream = File.OpenRead(ArchivoFavoritos)
            myobj = serializer.Deserialize(tr)
        End Using
        Return myobj
    End Function
    Public Function PutFavoritos(m As Menu, ArchivoFavoritos As String) As String
        For i As Integer = 0 To m.Count
            Dim IsVisible As String = m.GetValue(i)
            If IsVisible = "1" Then PutFavorito(GetFavoritoStandard(m.GetDescripcion(i)), ArchivoFavoritos)
        Next
        Return ""
    End Function

    Function GetFavoritoStandard(ByVal Nombre As String) As String
        Select Case Nombre.ToUpper
            Case "PRESUPUESTOS"
                Return Replace("MENU,,372,CNMenu,BOLA,Presupuestos", ",", vbTab)
            Case "ULTIMOS APUNTES"
                Return Replace("MENU,,77,CNMenu,ulti_apuntes,Ultimos apuntes", ",", vbTab)
            Case "BUSCAR DESCRIPCIÓN"
                Return Replace("MENU,,264,CNMenu,prismaticos,Buscar descriptión", ",", vbTab)
            Case "BUSCAR IMPORTE"
                Return Replace("MENU,,265,CNMenu,buscareuro,Buscar importe", ",", vbTab)
            Case "AYUDA"
                Return Replace("JSCRIPT,,0,Ayuda,interrogacion,Ayuda", ",", vbTab)
            Case "GRABAR IMAGENES"
                Return Replace("MENU,,IMGGRABAR,CNMenu,camera,Grabar imagenes", ",", vbTab)
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Gets the favorito that matches the button name.
    ''' </summary>
    ''' <param name="Nombre">The name of the button pushed</param>
    ''' <param name="ArchivoFavoritos">The filename with path for the Favoritos.XML file</param>
    Function GetFavoritoPersonal(ByVal Nombre As String, ByVal ArchivoFavoritos As String) As String
        Dim L As List(Of Favorito) = GetFavoritos(ArchivoFavoritos)
        Dim S As New StringBuilder
        If IsNothing(L) Then Return ""
        For Each F In L
            If F.TOOLTIP = Nombre Then
                S.Append(F.COMANDO & vbTab)
                S.Append(F.ARCHIVO & vbTab)
                S.Append(F.VARIOS & vbTab)
                S.Append(F.IP & vbTab)
                S.Append(F.IMAGE & vbTab)
                S.Append(F.TOOLTIP)
                Exit For
            End If
        Next
        Return S.ToString
    End Function

    Function PutFavorito(NewFavorito As Favorito, ArchivoFavoritos As String) As String
        Dim L As List(Of Favorito)
        L = New List(Of Favorito)
        If File.Exists(ArchivoFavoritos) Then
            L = GetFavoritos(ArchivoFavoritos)
        End If
        Dim Maximo As Integer = 0
        Dim LL As New List(Of Favorito)
        For Each F In L
            If Maximo < F.NUMERO Then Maximo = F.NUMERO
            If F.TOOLTIP = NewFavorito.TOOLTIP Then LL.Add(F)
        Next
        If LL.Count > 0 Then
            For Each F In LL
                L.Remove(F)
            Next
            Maximo = 0
            For Each F In L
                Maximo = Maximo + 1
                F.NUMERO = Maximo
            Next
        End If
        Maximo = Maximo + 1
        NewFavorito.NUMERO = Maximo
        L.Add(NewFavorito)

        If IO.File.Exists(ArchivoFavoritos) Then File.Delete(ArchivoFavoritos)
        Dim s As New XmlSerializer(GetType(List(Of Favorito)), New XmlRootAttribute("Favoritos"))
        Using t As FileStream = File.Open(ArchivoFavoritos, FileMode.OpenOrCreate, FileAccess.Write)
            s.Serialize(t, L)
        End Using

        Return "REDIRECT:conta.aspx"
    End Function


End Class
