Imports System.Web.Services
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports NSFileControl4
Imports Infragistics.Excel
Imports System.Drawing.Color
Imports System.IO.Compression

Partial Class ObviNor

    Private Function LoadFacturas(Rdr As XmlTextReader) As String
        Dim Contenido As StringBuilder
        Dim Tabla1 As NSFile
        Dim Cliente As String
        Dim Documento As String
        Dim Tipo As String
        Dim Asiento As Integer
        Dim Var As String
        Dim Todos As String()
        Dim Campo As String()
        Dim Doc As StringBuilder
        Dim TablaA As NSFile

        Contenido = New StringBuilder
        Rdr.Read()
        Cliente = Rdr.Value
        Var = ""
        Asiento = 0
        Doc = New StringBuilder
        Tabla1 = New NSFile("", "", False)
        TablaA = New NSFile("", "", False)

        Var = GET_TOTAL("Empresa Anterior", EmpName)
        Dim Ev$ = ""
        If InStr(Var, "\") = 0 Then var = DatosDir("") & var & ".nst"
        Dim lRuta1$, lFichero1$, lExtension1$
        Dim Var2 As String = ""

        LgVarios.m_Separate(Var, Ev, Var2, lExtension1)
        If Not IO.Path.IsPathRooted(var) Then var = Ev & var
        Try

            OpenTable(Tabla1, EmpName, "IVA01")
            With Tabla1
                .Filter("CLIENTE/PROVEEDOR =" & Cliente)
                .MoveFirst()

                Do While Not .Eof
                    Tipo = .KField(10, 0)
                    Select Case Tipo
                        Case "S", "R", "T", "C", "F", "G", "L", "K"
                            Documento = .KField(5, 0).Trim.Replace("=", " ") & "|" & .KField(11, 0).Trim & vbTab
                            If InStr(Contenido.ToString, Documento) = 0 Then Contenido.Append(Documento)
                    End Select
                    .MoveNext(True)
                Loop
            End With

            OpenTable(TablaA, Var, "IVA01")
            With TablaA
                .Filter("CLIENTE/PROVEEDOR =" & Cliente)
                .MoveFirst()

                Do While Not .Eof
                    Var2 = .KField(10, 0)
                    Select Case Var2
                        Case "S", "R", "T", "C", "F", "G", "L", "K"
                            Documento = .KField(5, 0).Trim.Replace("=", " ") & "|" & .KField(11, 0).Trim & vbTab
                            If InStr(Contenido.ToString, Documento) = 0 Then Contenido.Append(Documento)
                    End Select
                    .MoveNext(True)
                Loop
            End With

            Todos = Split(Contenido.ToString, vbTab)
            Dim Saldo As Double
            Dim Importe As Double
            For Asiento = 0 To UBound(Todos)
                If Todos(Asiento).Trim <> "" Then
                    Campo = Split(Todos(Asiento), "|")
                    Tabla1.Filter("CLIENTE/PROVEEDOR = " & Cliente & " And FACTURA No. = " & Campo(0) & " And FECHA FACTURA = " & Campo(1))
                    Tabla1.MoveFirst()
                    Tabla1.Sort("FECHA CONTABLE")
                    Tabla1.MoveLast()
                    Saldo = 0
                    Importe = 0
                    Do While Not Tabla1.Bof
                        Importe = Tabla1.KField(31, 0)
                        If Importe = 0 Then Importe = CDbl(Tabla1.KField(15, 0)) - CDbl(Tabla1.KField(29, 0))
                        If Importe = 0 Then Importe = CDbl(Tabla1.KField(15, 0))
                        Tipo = Tabla1.KField(10, 0)
                        Select Case Tipo
                            Case "S", "R", "T", "C", "F", "G", "L", "K"
                                Saldo += Importe
                            Case "V", "W", "X", "Y", "Z"
                                Saldo -= Importe
                        End Select
                        Tabla1.MovePrevious()
                    Loop
                    TablaA.Filter("CLIENTE/PROVEEDOR = " & Cliente & " And FACTURA No. = " & Campo(0) & " And FECHA FACTURA = " & Campo(1))
                    TablaA.MoveFirst()
                    TablaA.Sort("FECHA CONTABLE")
                    TablaA.MoveLast()
                    Do While Not TablaA.Bof
                        Importe = TablaA.KField(31, 0)
                        If Importe = 0 Then Importe = CDbl(TablaA.KField(15, 0)) - CDbl(TablaA.KField(29, 0))
                        If Importe = 0 Then Importe = CDbl(TablaA.KField(15, 0))
                        Var2 = TablaA.KField(10, 0)
                        Select Case Var2
                            Case "S", "R", "T", "C", "F", "G", "L", "K"
                                Saldo += Importe
                            Case "V", "W", "X", "Y", "Z"
                                Saldo -= Importe
                        End Select
                        TablaA.MovePrevious()
                    Loop
                    If RoundD(Saldo, 2) <> 0 Then Doc.Append(Todos(Asiento).Trim.Replace("|", "~") & " = " & NSFormat(CDbl(Saldo), "###,###,##0.00") & vbTab)
                End If
            Next
            Tabla1.CloseDB()
            TablaA.CloseDB()
            Return Doc.ToString

        Catch ex As Exception
            Throw
        Finally
            Tabla1.CloseDB()
            TablaA.CloseDB()
        End Try
    End Function
    Public Function GetArchivoFavoritos(Funct As String) As String
        GetArchivoFavoritos = ConfigDir()
        Select Case True
            Case Funct.EndsWith("M")
                GetArchivoFavoritos &= "FavoritosM.xml"
            Case Funct.EndsWith("E")
                GetArchivoFavoritos &= "FavoritosE.xml"
            Case Else
                GetArchivoFavoritos &= "FavoritosU.xml"
        End Select
    End Function
    Public Function GetFechas(ByVal Vars() As String) As String
        Dim Tabla As NSFile
        Dim Fecha As String
        GetFechas = ""
        Tabla = New NSFile
        OpenTable(Tabla, Vars(0), "EXTRA")
        With Tabla
            .Filter("ASIENTO=" & Vars(1))
            .Sort("Fecha")
            .MoveFirst()
            Fecha = ""
            Do While Not .Eof
                If Fecha <> .KField(1, 0) Then
                    GetFechas &= .KField(1, 0) & vbTab
                    Fecha = .KField(1, 0)
                End If
                .MoveNext(True)
            Loop
            .CloseDB()
        End With
    End Function
    Public Function GetAsientos(ByVal Vars() As String) As String
        Dim Tabla As NSFile
        GetAsientos = ""
        Tabla = New NSFile
        OpenTable(Tabla, Vars(0), "GUID1")
        With Tabla
            .Filter("GUID=" & Vars(1))
            .MoveFirst()
            Do While Not .Eof
                GetAsientos &= .KField(1, 0) & vbTab
                .MoveNext(True)
            Loop
            .CloseDB()
        End With
    End Function
    Public Function GetNumerosLibres() As String
        Dim Nums(99) As Boolean
        Dim Fic As Integer

        ' NUMEROS LIBRES PARA EL MODO UNICO
        Dim Ficheros As String()
        Ficheros = Directory.GetFiles(DatosDir(""), "*.nst", SearchOption.TopDirectoryOnly)
        For Each imp In Ficheros
            Fic = FreeFile()
            FileOpen(Fic, imp, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            Dim M As String = "  "
            FileGet(Fic, M)
            FileClose(Fic)
            Nums(Val(M)) = True
        Next

        GetNumerosLibres = ""
        For I = 1 To 99

            If Not Nums(I) Then
                If GetNumerosLibres.Length > 0 Then GetNumerosLibres &= ","
                GetNumerosLibres &= Format(I, "00")
            End If
        Next

    End Function
    Public Function GetGUID(ByVal Vars() As String) As String
        Dim Tabla As NSFile

        Tabla = New NSFile
        OpenTable(Tabla, Vars(0), "GUID1")
        With Tabla
            .Index = 1
            .SeekKey(Vars(1))
            If .BookMark > 0 Then
                GetGUID = .KField(2, 0)
            Else
                GetGUID = ""
            End If
            .CloseDB()
        End With
    End Function
    Public Function SetGuid(ByVal Vars() As String) As String
        Try
            Dim Tabla As NSFile

            Tabla = New NSFile
            OpenTable(Tabla, Vars(0), "GUID1")
            With Tabla
                .Index = 1
                .SeekKey(Vars(1))
                If Vars(2) = "" Then
                    If .BookMark > 0 Then .Delete(.BookMark)
                Else
                    If .BookMark > 0 Then
                        .Edit()
                    Else
                        .AddNew()
                        .KField(1, 0) = Vars(1)
                    End If
                    .KField(2, 0) = Vars(2)
                    .Update()
                End If
                .CloseDB()
            End With
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function
    Public Function Parse(ByVal TemStr As String, Optional ByVal sep As String = ",", Optional NOTRIM As Boolean = False) As String()
        If TemStr.Contains("\,") Then
            TemStr = TemStr.Replace("\,", "ªªªªª")
            Dim Te() As String = TemStr.Split(sep)
            For II As Integer = 0 To Te.GetUpperBound(0)
                Te(II) = Te(II).Replace("ªªªªª", ",")
            Next
            Return Te
        Else
            Return TemStr.Split(sep)
        End If
    End Function
    Public Class Cuentas
        Public Property Cuenta As String = ""
        Public Property Titulo As String = ""
        Public Property Nif As String = ""
        Public Property Compruebabalances As String = ""
    End Class

    Public Class Saldos
        Public Cuenta As String
        Public Titulo As String
        Public Debe As Double
        Public Haber As Double
        Public Saldo As Double
        Public SaldoDeudor As Double
        Public SaldoAcreedor As Double
    End Class
End Class
