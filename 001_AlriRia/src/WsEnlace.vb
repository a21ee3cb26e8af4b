Option Strict Off
Imports System.Text
Imports System.Web.HttpServerUtility
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Diagnostics.Process
Imports System.Security.Cryptography
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports NSFileControl4
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services

''' <summary>
''' Each instance is bound to one company through its constructor. The public methods take a single
''' delimited parameter string and return text, either delimited rows, "OK", or an error message.
''' </summary>
Public Class WsEnlace

    Public User As String = ""
    Public AppPath As String = ""
    Public Menu As Menu
    Public ID As String = ""
    Public UserName As String = ""
    Private Empresa As String = ""
    Private ConfigDir As String = ""
    Private DatosGlobales As String = ""
    Private TempDir As String = ""
    Private VBADir As String = ""
    Private RatiosDir As String = ""
    Private DatosDir As String = ""
    ''' <summary>
    ''' Besides its default value, the two-character "00" sets how many bytes the constructor reads
    ''' into this field, because FileGet into a String reads as many characters as the string
    ''' already holds.
    ''' </summary>
    Private comun As String = "00"
    Private Emp As String = ""
    ''' <summary>
    ''' Digit count used to pad and increment auxiliary account numbers in ConsultaCuenta; it is
    ''' derived from the four year characters read from the company file.
    ''' </summary>
    Private MaxAux As Integer
    Private Planc As String = ""
    Private Diario As String = ""
    Private IvaIgic As String = ""
    Private Analitica As String = ""
    Private Retenciones As String = ""
    Private Cartera As String = ""
    Private Plan As New NSFileControl4.NSFile()
    Private DesdeMes As String
    Private HastaMes As String
    ''' <summary>
    ''' One buffer shared by most query methods, so each of them clears it before building its
    ''' result; two calls running on the same instance at once would mix their output.
    ''' </summary>
    Private SB As New System.Text.StringBuilder

    ''' <summary>
    ''' With an empty company name, only DatosDir, ConfigDir and TempDir are set, and every table
    ''' path stays empty. TempDir is built from the uppercased config path, so "c:\app\config\"
    ''' becomes "C:\APP\Temp\".
    ''' </summary>
    Public Sub New(ConfigDir1 As String, Datosglobales1 As String, DatosDir1 As String, Empresa1 As String)
        DatosDir = Datosglobales1
        ConfigDir = ConfigDir1
        TempDir = ConfigDir.ToUpper.Replace("CONFIG", "Temp")
        If Empresa1 <> "" Then
            DatosDir = DatosDir1
            Empresa = Empresa1
            ' A company name containing a backslash is taken as a full file path; otherwise the
            ' name is resolved as DatosDir & name & ".nst".
            If Empresa1.Contains("\") Then
                Emp = Empresa
            Else

                Emp = DatosDir & Empresa & ".nst"
            End If
            Dim AnoEmp As String = Space(4)
            If Not File.Exists(Emp) Then

                ' Error 50500 is raised before the file is opened, so a missing company aborts
                ' construction.
                Err.Raise(50500,, "La empresa no existe: " & Empresa)
            End If
            Dim FN = FreeFile()
            FileOpen(FN, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared, -1)
            ' Reads two characters at byte 1 (the preset length of comun) and four at byte 31 (the
            ' Space(4) buffer). The two-character code is then appended to every table file name
            ' below.
            FileGet(FN, comun, 1)
            FileGet(FN, AnoEmp, 31)
            FileClose(FN)
            MaxAux = Main1.GetMaxAux(AnoEmp)
            DatosGlobales = Datosglobales1 & "DATGL00.NSD"
            Planc = DatosDir & "PLANC" + comun + ".NSD"
            Diario = DatosDir & "EXTRA" + comun + ".NSD"
            IvaIgic = DatosDir & "IVA01" + comun + ".NSD"
            Analitica = DatosDir & "ANALI" + comun + ".NSD"
            Retenciones = DatosDir & "RET01" + comun + ".NSD"
            Cartera = DatosDir & "EFECT" + comun + ".NSD"
        End If
    End Sub
    ''' <summary>
    ''' The option name is matched case-insensitively. Any exception thrown by a handler, including
    ''' ones from methods without their own Catch such as Consultar, comes back as "ERROR" followed
    ''' by the message, with no space between them.
    ''' </summary>
    Public Function MenuIntermedio(ByVal Opciones As String, ByVal Parametros As String) As String
        Try
            Dim opc As String = Opciones.ToUpper
            Select Case opc


                Case "EXISTEREFERENCIA" : Return ExisteReferencia(Parametros)
                Case "BORRARASIENTO" : Return BorrarAsiento(Parametros)
                Case "CONSULTACUENTA" : Return ConsultaCuenta(Parametros)
                Case "CONSULTADATOSCUENTA" : Return ConsultaDatosCuenta(Parametros)
                Case "CONSULTAEXTRACTO" : Return ConsultaExtracto(Parametros)
                Case "CONSULTAACUMULADOS" : Return ConsultaAcumulados(Parametros)

                Case "CONSULTAR" : Return Consultar(Parametros)
                Case "NUEVO" : Return Nuevo(Parametros)
                Case "EDITAR" : Return Editar(Parametros)
                Case "BORRAR" : Return Borrar(Parametros)

                Case "LEERTIPOSIVA"
                Case "CONSULTARUSUARIOSYTIPOS" : Return LeerUsuariosyTiposdeusuario(Parametros)
                Case "CONSULTACUENTATITULO" : Return ConsultaCuentaTitulo(Parametros)
                Case "PUTTOTALWS" : Return PutTotalWS(Parametros)
                Case Else
                    ' Unknown options return this text instead of an error, so callers must test
                    ' for it separately.
                    Return "No Existe"
            End Select
        Catch ex As Exception
            Return "ERROR" & ex.Message

        End Try
        ' Reached only when a matched case has no Return of its own, which yields an empty string.
        Return ""
    End Function

    Public Function PutTotalWS(ByVal Parametros As String) As String

        Try
            ' Expects at least two "~"-separated values. With fewer, the index error is caught and
            ' returned as "ERROR " plus the message.
            Dim campos() As String = Split(Parametros, "~")
            Main1.PUT_TOTAL(campos(0), campos(1), Empresa)
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message

        End Try
    End Function
    ''' <summary>
    ''' Campos(0) is a directory prefix for Prime00.nsd and Campos(1) the SERIECN value. The record
    ''' found supplies, in field 25, a key filter that then selects the user records to count.
    ''' </summary>
    Public Function LeerUsuariosyTiposdeusuario(ByVal Parametros As String) As String

        Dim Campos() As String = Split(Parametros, "~")
        Dim File2 As New NSFileControl4.NSFile
        Dim UsuariosPrime As String = ""
        Dim Total(5) As Integer

        Try
            With File2
                .OpenFile(Campos(0) & "Prime00.nsd", Campos(0))
                .MoveFirst()
                .Filter("SERIECN =" & Campos(1), 0, 2000000000)
                .MoveFirst()
                If .RecordCount <> 0 Then
                    UsuariosPrime = .KField(25)
                    .Filter("Key =" & UsuariosPrime, 0, 2000000000)
                    .MoveFirst()
                End If

                Do While .Eof = False
                    ' Field 4 is used directly as an index into Total, so only values 0 to 5 are
                    ' counted; any other value throws and the method returns "ERROR ".
                    Total(.KField(4)) += 1
                    .MoveNext()
                Loop
            End With
            SB.Clear()
            For i = 0 To 5
                ' Produces six lines, one per type 0 to 5, such as "Tipo 2:" followed by a tab and
                ' the count, so types with no records still appear with 0.
                SB.Append("Tipo " & i & ": " & Chr(9) & Total(i).ToString)
                SB.Append(vbLf)
            Next
            Return SB.ToString

        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            File2.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Parameters are split on Chr(127) into table name, filter expression and optional sort
    ''' expression. There is no Catch here, so failures surface through MenuIntermedio's handler.
    ''' </summary>
    Public Function Consultar(ByVal Parametros As String) As String
        Dim Campos() As String = Parametros.Split(Chr(127))
        Dim File As New NSFileControl4.NSFile()

        SB.Clear()
        Try
        File.OpenFile(RutaTabla(Campos(0)), System.Reflection.Assembly.GetExecutingAssembly())

        File.Filter(Campos(1), 0, 2000000000)
        ' A string compared with "" using ">" is true for any non-empty sort expression.
        If Campos(2) > "" Then File.Sort(Campos(2))
        File.MoveFirst()
        Do While File.Eof = False
            For i = 1 To File.FieldCount
                ' Fields are 1-based and each is followed by a tab, so every row ends with a
                ' trailing tab before its CRLF.
                Me.SB.Append(File.Fields(i).Trim & Chr(9))
            Next
            SB.Append(Chr(13) & Chr(10))
            File.MoveNext()
        Loop
        Finally
            File.CloseDB()
        End Try
        File = Nothing
        ' NUL characters from fixed-width fields are replaced by spaces so the text can travel as
        ' a plain string.
        Return SB.ToString.Replace(Chr(0), " ")

    End Function

    ''' <summary>
    ''' Campos(1) carries tab-separated values assigned positionally: the first value goes to field
    ''' 1, the second to field 2, and so on.
    ''' </summary>
    Public Function Nuevo(ByVal Parametros As String) As String
        Dim File As New NSFileControl4.NSFile

        Try
            Dim Campos() As String = Parametros.Split(Chr(127))
            Dim Campos2() As String = Campos(1).Split(vbTab)

            With File
                .OpenFile(RutaTabla(Campos(0)), System.Reflection.Assembly.GetExecutingAssembly())
                .AddNew()
                For i As Integer = 0 To Campos2.GetUpperBound(0)
                    .Fields(i + 1) = Campos2(i)
                Next
                .Update()
            End With
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            File.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' The Chr(127)-separated parts are table, filter, the two arguments selecting the field to
    ''' set, and the new value. Only the first matching record is changed, even when the filter
    ''' matches several.
    ''' </summary>
    Public Function Editar(ByVal Parametros As String) As String
        Dim File As New NSFileControl4.NSFile

        Try
            Dim Campos() As String = Parametros.Split(Chr(127))
            With File
                .OpenFile(RutaTabla(Campos(0)), System.Reflection.Assembly.GetExecutingAssembly())
                .Filter(Campos(1), 0, 2000000000)
                ' Returning from inside the Try still runs the Finally, so the table is closed on
                ' this path too.
                If .RecordCount = 0 Then Return "ERROR NO ENCONTRADO"
                .MoveFirst()
                .Edit()
                .KField(Campos(2), Campos(3)) = Campos(4)
                .Update()
            End With
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            File.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' The filter must match exactly one record. Zero or several matches return an error before
    ''' anything is deleted.
    ''' </summary>
    Public Function Borrar(ByVal Parametros As String) As String
        Dim File5 As New NSFileControl4.NSFile()

        Try
            Dim camposf() As String = Parametros.Split(Chr(127))

            File5.OpenFile(RutaTabla(camposf(0)), System.Reflection.Assembly.GetExecutingAssembly())
            File5.Filter(camposf(1), 0, 2000000000)
            If File5.RecordCount = 0 Then Return "ERROR NO ENCONTRADO"
            If File5.RecordCount > 1 Then Return "ERROR EL FILTRO SOLO DEBE SELECIONAR UN REGISTRO"
            File5.Delete(-1)
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            File5.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Builds DatosDir &amp; table &amp; company code &amp; ".nsd" and rejects any name whose
    ''' resolved path falls outside the data directory. For example, a table of "..\Otros" resolves
    ''' above DatosDir and throws ArgumentException, which callers return as "ERROR ".
    ''' </summary>
    Private Function RutaTabla(ByVal Tabla As String) As String
        Dim Ruta As String = DatosDir & Tabla & comun & ".nsd"
        ' Appending "x" before GetDirectoryName makes the result DatosDir itself, whether or not
        ' DatosDir ends with a separator.
        Dim Base As String = Path.GetDirectoryName(Path.GetFullPath(DatosDir & "x"))
        ' The trailing separator stops a sibling folder whose name starts with the same text from
        ' passing the prefix test.
        If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then Base &= Path.DirectorySeparatorChar
        If Not Path.GetFullPath(Ruta).StartsWith(Base, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Tabla no válida: " & Tabla)
        End If
        Return Ruta
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''' INICIO FUNCIONES CONTABILIDAD'''''''''''

    Public Function ExisteReferencia(ByVal Parametros As String) As String
        ' Collects the distinct values of field 3 in diary records with the given reference, each
        ' followed by "#". An empty string means the reference is unused.
        Dim File4 As New NSFileControl4.NSFile()

        SB.Clear()

        Try
            File4.OpenFile(Diario, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File4.Filter("referencia =" & Parametros, 0, 2000000000)
            File4.MoveFirst()
            If File4.RecordCount <> 0 Then

                Do While File4.Eof = False
                    ' Prefixing both sides with "#" makes the test match whole entries only, so
                    ' "12" is not found inside "112#". Records 5, 5 and 12 give "5#12#".
                    If InStr("#" & SB.ToString(), "#" & File4.KField(3) & "#") = 0 Then
                        SB.Append(File4.KField(3) & "#")
                    End If
                    File4.MoveNext()
                Loop
            End If

            Return SB.ToString()


        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' The parameter is "entry#date", and both parts are required. Matching records are removed
    ''' from the diary, VAT, analytic, portfolio and withholding files in that order. Deletions are
    ''' not undone if a later step throws; the caller then gets "ERROR" plus the message.
    ''' </summary>
    Public Function BorrarAsiento(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim File3 As New NSFileControl4.NSFile()
        Dim File5 As New NSFileControl4.NSFile()
        Dim File6 As New NSFileControl4.NSFile()
        Dim File2 As New NSFileControl4.NSFile()
        Dim Campos() As String
        Campos = Split(Parametros, "#")
        Dim Asiento As String = Campos(0)
        Dim Fecha As String = Campos(1)
        Dim Filtro As String = ""


        If Trim(Asiento) = "" Then Return "Error"
        If Trim(Fecha) = "" Then Return "Error"

        SB.Clear()

        Try


            File4.OpenFile(Diario, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File3.OpenFile(IvaIgic, System.Reflection.Assembly.GetExecutingAssembly())
            File3.MoveFirst()
            File2.OpenFile(Analitica, System.Reflection.Assembly.GetExecutingAssembly())
            File2.MoveFirst()
            File5.OpenFile(Retenciones, System.Reflection.Assembly.GetExecutingAssembly())
            File5.MoveFirst()
            File6.OpenFile(Cartera, System.Reflection.Assembly.GetExecutingAssembly())
            File6.MoveFirst()


            Filtro = "asiento =" & Campos(0)
            If Trim(Fecha) <> "" Then Filtro = Filtro & " and fecha =" & Campos(1)
            File4.Filter(Filtro, 0, 2000000000)
            File4.MoveFirst()
            If File4.RecordCount <> 0 Then
                File4.Delete(-1)
            End If
            ' The VAT filter is cleared first and then matched on entry number alone, without the
            ' date used for the other files.
            File3.Filter("", 0, 2000000000)
            File3.MoveFirst()

            File3.Filter("ASIENTO (DOC) CONTABLE=" & Asiento, 0, 2000000000)
            File3.MoveFirst()
            If File3.RecordCount <> 0 Then
                File3.Delete(-1)
            End If

            Filtro = "asiento =" & Campos(0)
            If Trim(Fecha) <> "" Then Filtro = Filtro & " and fecha =" & Campos(1)
            File2.Filter(Filtro, 0, 2000000000)
            File2.MoveFirst()
            If File2.RecordCount <> 0 Then
                File2.Delete(-1)
            End If

            Filtro = "ASIENTO CONTABLE =" & Campos(0) & " AND FECHA CONTABLE = " & Campos(1)
            File6.Filter(Filtro, 0, 2000000000)
            File6.MoveFirst()
            If File6.RecordCount <> 0 Then File6.Delete(-1)

            Filtro = "ASIENTO (DOC) CONTABLE =" & Campos(0) & " AND FECHA CONTABLE =" & Campos(1)
            File5.Filter(Filtro, 0, 2000000000)
            File5.MoveFirst()
            If File5.RecordCount <> 0 Then
                File5.Delete(-1)
            End If


            Return "OK"


        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
            File3.CloseDB()
            File5.CloseDB()
            File6.CloseDB()
            File2.CloseDB()
        End Try

    End Function

    ''' <summary>
    ''' Parameters are "accountPrefix#NIF". If the NIF's first account starts with the prefix, that
    ''' account is returned. Otherwise the next free level-0 number under the prefix is returned,
    ''' and an unknown NIF returns an empty string.
    ''' </summary>
    Public Function ConsultaCuenta(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim Cuenta As String = ""
        Dim Campos() As String


        Campos = Split(Parametros, "#")

        SB.Clear()


        Try
            File4.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File4.Filter("NIF =" & Campos(1), 0, 2000000000)
            File4.MoveFirst()
            If File4.RecordCount <> 0 Then
                If Mid(File4.KField(1), 1, Len(Campos(0))) = Campos(0) Then
                    'En el nif existe la cuenta recibida
                    Cuenta = File4.KField(1)
                Else
                    File4.Filter("cuenta =" & Campos(0) & "* and nivel =0", 0, 2000000000)
                    File4.MoveLast()
                    ' The last matching account is right-padded with zeros to MaxAux digits and
                    ' incremented. With MaxAux 8 and a last account of "43000012", the result is
                    ' "43000013", padded to eight characters.
                    Cuenta = CStr(CLng(Left(Trim(File4.KField(1)) & "0000000000", MaxAux)) + 1).PadRight(MaxAux)
                End If
            End If

            Return Cuenta
        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Needs both "#"-separated parts, even when one is blank. A prefix becomes a "Cuenta =
    ''' prefix*" wildcard, a title becomes a contains test, and both are joined with "and" when
    ''' present.
    ''' </summary>
    Public Function ConsultaCuentaTitulo(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim campos() As String = Split(Parametros, "#")
        Dim Filtro As String = ""
        SB.Clear()
        Try
            If campos(0).Trim <> "" Then
                Filtro = "Cuenta = " & campos(0) & "*"
                If campos(1).Trim <> "" Then Filtro = Filtro & " and titulo like *" & campos(1) & "*"
            Else
                If campos(1).Trim <> "" Then
                    Filtro = "Titulo like *" & campos(1) & "*"
                Else
                    Return "No hay cuentas"
                End If
            End If

            File4.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File4.Filter(Filtro, 0, 2000000000)
            File4.MoveFirst()
            If File4.RecordCount <> 0 Then

                Do While File4.Eof = False
                    ' Only records whose field 3 is "0" are listed. Each is emitted as three
                    ' "#"-separated values ending in a carriage return.
                    If File4.KField(3) = "0" Then
                        SB.Append(File4.KField(1)) 'Cuenta
                        SB.Append("#")
                        SB.Append(File4.KField(2)) 'Titulo
                        SB.Append("#")
                        SB.Append(File4.KField(14)) 'Nif
                        SB.Append(Chr(13))
                    End If
                    File4.MoveNext()
                Loop

            End If

            Return SB.ToString()


        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Every account with the given NIF is joined with "~", for example "43000001~43000002", and
    ''' this list is repeated at the start of each global-data row for that NIF. When the global
    ''' data has no row, the result is empty even if accounts exist.
    ''' </summary>
    Public Function ConsultaDatosCuenta(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim File5 As New NSFileControl4.NSFile()
        Dim Cuenta As String = ""
        Dim i As Integer

        SB.Clear()


        Try
            File4.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File5.OpenFile(DatosGlobales, System.Reflection.Assembly.GetExecutingAssembly())
            File5.MoveFirst()

            File4.Filter("NIF =" & Parametros, 0, 2000000000)
            File4.MoveFirst()
            If File4.RecordCount <> 0 Then

                Do While File4.Eof = False
                    i += 1
                    If i > 1 Then
                        Cuenta &= "~" & File4.KField(1)
                    Else
                        Cuenta = File4.KField(1)
                    End If
                    File4.MoveNext()
                Loop
            Else

                Cuenta = ""
            End If
            File5.Filter("NIF =" & Parametros, 0, 2000000000)
            File5.MoveFirst()
            If File5.RecordCount <> 0 Then
                SB.Append("Cuenta")
                SB.Append("#")
                ' The header and rows assume the global-data file has at least 30 fields; fields
                ' past 30 are not output.
                For i = 1 To 29
                    SB.Append(File5.FieldName(i))
                    SB.Append("#")
                Next
                SB.Append(File5.FieldName(30))
                SB.Append(Chr(13))
                Do While File5.Eof = False
                    SB.Append(Cuenta)
                    SB.Append("#")
                    For i = 1 To 29


                        SB.Append(Trim(File5.Fields(i)))

                        SB.Append("#")
                    Next
                    SB.Append(Trim(File5.Fields(30)))
                    SB.Append(Chr(13))
                    File5.MoveNext()
                Loop
            End If
            Return SB.ToString()


        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
            File5.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Parameters are "account#from#to", and blank dates default to the company's fiscal start and
    ''' end. Rows from earlier companies' diaries come first, so the running balance carries across
    ''' years.
    ''' </summary>
    Public Function ConsultaExtracto(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim Campos() As String
        Dim Cuenta As String
        Dim DesdeF As String
        Dim HastaF As String


        Dim Debe As Double = 0
        Dim Haber As Double = 0
        Dim SaldoAcumulado As Double = 0

        Campos = Split(Parametros, "#")
        Cuenta = Campos(0)
        DesdeF = Campos(1)
        HastaF = Campos(2)

        Dim ComunesArray(4) As String
        Dim i As Integer
        Dim AuxCom As String = Main1.GetTotal("EMPRESA ANTERIOR", DatosDir, Empresa)
        Dim DiariosArray(4) As String

        ' These defaults and the previous-company lookups run before the Try, so their failures
        ' are reported by MenuIntermedio rather than here.
        If Trim(DesdeF) = "" Then DesdeF = Main1.GetFInicio(DatosDir, Emp)
        If Trim(HastaF) = "" Then HastaF = Main1.FechaFin(DatosDir, Emp)

        If Trim(Cuenta) = "" Then Return "ERROR"
        ' Walks the "EMPRESA ANTERIOR" chain back from the current company, filling slots from 3
        ' downward. If the current company's predecessor is A and A's is B, slot 3 holds A and
        ' slot 2 holds B, so the ascending loop below prints B, then A, then the current diary.
        For i = 3 To 0 Step -1
            If Trim(AuxCom) <> "" Then
                DiariosArray(i) = Main1.GetComun(AuxCom, DatosDir)
                ComunesArray(i) = AuxCom
                AuxCom = Main1.GetTotal("EMPRESA ANTERIOR", DatosDir, AuxCom)
            End If
        Next
        ' Slot 4 marks the current company's diary. Unfilled slots are Nothing, which Trim turns
        ' into "", so they are skipped.
        ComunesArray(4) = Diario

        SB.Clear()

        Try
            SB.Append("Cuenta")
            SB.Append("#")
            SB.Append("Fecha")
            SB.Append("#")
            SB.Append("Asiento")
            SB.Append("#")
            SB.Append("Descripcion")
            SB.Append("#")
            SB.Append("Ref")
            SB.Append("#")
            SB.Append("Diario")
            SB.Append("#")
            SB.Append("Canal")
            SB.Append("#")
            SB.Append("Debe")
            SB.Append("#")
            SB.Append("Haber")
            SB.Append("#")
            SB.Append("Saldo")
            SB.Append(Chr(13))

            For i = 0 To 4
                If Trim(ComunesArray(i)) <> "" Then
                    If i <> 4 Then
                        File4.OpenFile(DatosDir & "Extra" & DiariosArray(i) & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
                    Else
                        File4.CloseDB()
                        File4.OpenFile(Diario, System.Reflection.Assembly.GetExecutingAssembly())
                    End If
                    ' Each year's file is filtered by account and date range and sorted by date
                    ' and entry, so rows within a file are chronological.
                    File4.Filter("CUENTA =" & Cuenta & " AND FECHA >= " & DesdeF & " AND FECHA <=" & HastaF, 0, 2000000000)
                    File4.Sort("FECHA+ASIENTO")
                    File4.MoveFirst()

                    Do While File4.Eof = False
                        SB.Append(File4.KField(2))
                        SB.Append("#")

                        SB.Append(File4.KField(1))
                        SB.Append("#")

                        SB.Append(File4.KField(3))
                        SB.Append("#")

                        SB.Append(File4.KField(4).Trim)
                        SB.Append("#")

                        SB.Append(File4.KField(22).Trim)
                        SB.Append("#")

                        SB.Append(File4.KField(8))
                        SB.Append("#")

                        SB.Append(File4.KField(14))
                        SB.Append("#")

                        'Calculo Saldo Acumulado
                        If File4.KField(5) = "1" Then
                            Debe = CDbl(File4.KField(6))
                            Haber = 0
                        Else

                            Haber = CDbl(File4.KField(6))
                            Debe = 0
                        End If
                        SaldoAcumulado = SaldoAcumulado + (Debe + Haber)
                        SB.Append(Main1.NSFormat(Debe, "###,###,##0.00"))
                        SB.Append("#")
                        SB.Append(Main1.NSFormat(Haber, "###,###,##0.00"))
                        SB.Append("#")
                        SB.Append(Main1.NSFormat(SaldoAcumulado, "###,###,##0.00"))
                        SB.Append(Chr(13))
                        File4.MoveNext()
                    Loop
                End If
            Next


            Return SB.ToString


        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' The parameter is the account number. Monthly debit and credit totals are read from the
    ''' chart-of-accounts record, starting at period 0 and following the fiscal-year start month,
    ''' followed by periods 13 and 14.
    ''' </summary>
    Public Function ConsultaAcumulados(ByVal Parametros As String) As String
        Dim File4 As New NSFileControl4.NSFile()
        Dim Asientos As New Collection
        Dim Debe As Double = 0
        Dim Haber As Double = 0
        Dim Saldo As Double = 0
        Dim TotalDebe As Double = 0
        Dim TotalHaber As Double = 0
        Dim TotalAcum As Double = 0
        ' This call is outside the Try, so a failure here is reported by MenuIntermedio.
        Dim FinEjercicio As String = Main1.GetTotal("APERTURA", DatosDir, Emp)
        Dim i As Integer
        Dim Mes As String = ""

        SB.Clear()


        Try
            File4.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly())
            File4.MoveFirst()
            File4.Filter("Cuenta = " & Parametros, 0, 2000000000)
            File4.MoveFirst()

            If FinEjercicio = "01" Then  'Mensual
                For i = 0 To 14

                    Asientos.Add(i)
                Next i
            Else
                ' For a start month of "04", the order is 0, 4 to 12, 1 to 3, 13, 14, which is
                ' always fifteen periods, the same count as the "01" branch.
                Asientos.Add(0)

                For i = FinEjercicio To 12
                    Asientos.Add(i)

                Next i

                For i = 1 To CInt(FinEjercicio) - 1
                    Asientos.Add(i)

                Next i
                Asientos.Add(13)
                Asientos.Add(14)

            End If
            SB.Append("Mes" & "#" & "Debe" & "#" & "Haber" & "#" & "Saldo" & "#" & "Acumulado")
            SB.Append(Chr(13))
            For Each i In Asientos
                ' The collection item is passed as the second index of fields 12 and 13, so each
                ' line reads that period's debit and credit. Saldo is the period sum, and
                ' TotalAcum carries it forward.
                Debe = CDbl(File4.KField(12, i))
                Haber = CDbl(File4.KField(13, i))
                Saldo = Debe + Haber
                TotalAcum = TotalAcum + (Debe + Haber)
                TotalDebe = TotalDebe + Debe
                TotalHaber = TotalHaber + Haber
                Mes = Main1.MES(i)
                SB.Append(Mes & "#" & Main1.NSFormat(Debe, "###,###,##0.00") & "#" & Main1.NSFormat(Haber, "###,###,##0.00") & "#" & Main1.NSFormat(Saldo, "###,###,##0.00") & "#" & Main1.NSFormat(TotalAcum, "###,###,##0.00"))
                SB.Append(Chr(13))

            Next
            ' The total line puts 0 in the balance column and repeats the final accumulated
            ' figure.
            SB.Append("Total" & "#" & Main1.NSFormat(TotalDebe, "###,###,##0.00") & "#" & Main1.NSFormat(TotalHaber, "###,###,##0.00") & "#" & Main1.NSFormat(0, "###,###,##0.00") & "#" & Main1.NSFormat(TotalAcum, "###,###,##0.00"))
            Return SB.ToString()
        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            File4.CloseDB()
        End Try
    End Function
    '''''''''''''''''''''''''''''''''''' FIN FUNCIONES CONTABILIDAD''''''''''''''''''''''''''''''''''''''''''''''''''
    '///////////////////////////////////////////////////////////////////////////////////////////////////////////
    'FIN CODIGO COMUN SERVIDOR
End Class
