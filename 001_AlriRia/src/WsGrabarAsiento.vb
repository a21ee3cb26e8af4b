Imports AlriRia.MainMenu.SharedSubs
Imports NSFileControl4
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Constants
Imports System.IO
Imports System.Text

Public Class WSGrabarAsiento
#Region "Declaracion de variables"
    ''' <summary>
    ''' Written into the audit header of every posted or deleted entry. It also goes into EXTRA
    ''' field 15, as its last two characters, and into EXTRA field 26 in full.
    ''' </summary>
    Dim Usuario As String
    ''' <summary>
    ''' Length of an auxiliary (posting-level) account, taken in the constructor from the AUX total.
    ''' It cuts the default result account to size in DiarioAperturaSimulado and pads new accounts
    ''' created by BuscarCuentaDeNIF.
    ''' </summary>
    Dim Maxaux As Integer
    ''' <summary>
    ''' Fallback folder for a movement's scan file. When the stored path doesn't exist, GA and GA3
    ''' append the bare file name to this folder and try again.
    ''' </summary>
    Dim UploadDir As String = ""
    ''' <summary>
    ''' Digit string set by the six-argument UpdatePlan from the NIVEL or NivelesCosto total. Each
    ''' nonzero digit is the length of one parent-account prefix that also receives the amount.
    ''' </summary>
    Dim Niveles As String = ""
    ''' <summary>
    ''' Passed to GlobalConfig when the ENLACE setting is read; that setting switches on posting to,
    ''' and deleting from, linked companies.
    ''' </summary>
    Public User As String = ""
    Public AppPath As String = ""
    Public Menu As Menu  'Clase Menu
    Public UserName As String = "" ' Viene del Menu
    ''' <summary>
    ''' Assembly handed to every NSFile.OpenFile call made in this class.
    ''' </summary>
    Dim TableDir As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

    ''' <summary>
    ''' Company code, or a full .nst path when it contains a backslash. GA, GA3 and KillAsiento
    ''' temporarily point it at each linked company and restore it afterwards. AddTotal writes to
    ''' whichever company it names at that moment.
    ''' </summary>
    Dim Empresa As String = ""
    Dim ConfigDir As String = ""
    Dim TempDir As String = ""
    Dim DatosDir As String = ""

    ''' <summary>
    ''' Two-character company number read from the first bytes of the .nst file. It is spliced into
    ''' every table file name and into the Audit file name; number 07, for example, gives
    ''' PLANC07.NSD.
    ''' </summary>
    Dim comun As String = Space(2)
    ''' <summary>
    ''' Full path of the company .nst file. It is the target for the DOCUMENTO, CONTADORANALITICA
    ''' and ApuntesCero totals read and advanced while posting.
    ''' </summary>
    Dim Emp As String = ""
    ''' <summary>
    ''' Full paths of the company's PLANC, EXTRA and DATOS tables. GA opens its own handles from
    ''' these three, which is why the linked-company loops swap them together with Empresa and
    ''' comun.
    ''' </summary>
    Dim Planc As String = ""
    Dim Extra1 As String = ""
    Dim Datos1 As String = ""
    ''' <summary>
    ''' Paths of the remaining tables; they are filled only when the constructor is asked to open
    ''' the shared handles.
    ''' </summary>
    Dim Iva01_1 As String = ""
    Dim Efect1 As String = ""
    Dim Anali1 As String = ""
    Dim Costo1 As String = ""
    Dim Ret01_1 As String = ""

    Dim Plan As New NSFile("", "", False)
    Dim Extra As New NSFile("", "", False)
    Dim NsfExtra As New NSFile("", "", False)
    ''' <summary>
    ''' Shared handles opened by the constructor when AbreTablas is True and released by Cerrar. GA3
    ''' posts through them. GA, KillAsiento and the opening routine open local handles of their own
    ''' instead.
    ''' </summary>
    Dim NsfDatos As New NSFile("", "", False)
    Dim NsfPlan As New NSFile("", "", False)
    Dim NsfIva As New NSFile("", "", False)
    Dim NsfCartera As New NSFile("", "", False)
    Dim NsfAnali As New NSFile("", "", False)
    Dim NsfCosto As New NSFile("", "", False)
    Dim NsfRet01 As New NSFile("", "", False)

#End Region
    Private Opcion() As String

#Region "Apertura y cierre de tablas"

    ''' <summary>
    ''' Builds the company paths and reads the company number. With AbreTablas True, the eight
    ''' shared table handles stay open until Cerrar is called. GA3, and so GrabaContaSec3, posts
    ''' only through those shared handles and opens nothing itself, so it depends on this flag
    ''' having been set.
    ''' </summary>
    Public Sub New(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal Empresa1 As String, Optional ByVal AbreTablas As Boolean = False)
        ConfigDir = ConfigDir1
        ' Derives the temp folder by upper-casing the config path and swapping CONFIG for Temp;
        ' for example c:\app\config\ becomes C:\APP\Temp\.
        TempDir = ConfigDir.ToUpper.Replace("CONFIG", "Temp")
        DatosDir = DatosDir1
        Empresa = Empresa1
        ' A backslash marks a full path; otherwise the file is looked for in DatosDir. For
        ' example, DatosDir D:\DATOS\ and company EMP01 give D:\DATOS\EMP01.nst.
        If Empresa1.Contains("\") Then Emp = Empresa Else Emp = DatosDir & Empresa & ".nst"
        ' Raises error 50500 before any file is opened, so a missing company leaves nothing to
        ' close.
        If Not IO.File.Exists(Emp) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        ' Opens the .nst file shared in binary mode only long enough to read the company number
        ' from its start into the two-character comun.
        Dim Pos As Integer = FreeFile()
        FileOpen(Pos, Emp, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(Pos, comun, 1, False)
        FileClose(Pos)
        ' Maxaux must be set here, before BuscarCuentaDeNIF or DiarioAperturaSimulado use it to
        ' size account numbers.
        Maxaux = GetMaxAux(GetTotal("AUX", DatosDir, Empresa))
        ' These three paths are always built, since GA opens its own handles from them even when
        ' the shared tables stay closed.
        Planc = DatosDir & "PLANC" & comun & ".NSD"
        Extra1 = DatosDir & "EXTRA" & comun & ".NSD"
        Datos1 = DatosDir & "DATOS" & comun & ".NSD"
        If AbreTablas Then
            Iva01_1 = DatosDir & "IVA01" & comun & ".NSD"
            Efect1 = DatosDir & "EFECT" & comun & ".NSD"
            Anali1 = DatosDir & "ANALI" & comun & ".NSD"

            ' When the ModuloElectricas total is 1, the analytic handle points at MELEC instead of
            ' ANALI. This matches the table choice GA and KillAsiento make for the same setting.
            If GetTotal("ModuloElectricas", DatosDir, Empresa) = "1" Then
                Anali1 = DatosDir & "MELEC" & comun & ".NSD"
            End If
            Costo1 = DatosDir & "COSTO" & comun & ".NSD"
            Ret01_1 = DatosDir & "RET01" & comun & ".NSD"
            ' Each handle opened here stays open across calls until Cerrar closes it.
            NsfPlan.OpenFile(Planc, TableDir)
            NsfDatos.OpenFile(Datos1, TableDir)
            NsfExtra.OpenFile(Extra1, TableDir)
            NsfIva.OpenFile(Iva01_1, TableDir)
            NsfCartera.OpenFile(Efect1, TableDir)
            NsfAnali.OpenFile(Anali1, TableDir)
            NsfCosto.OpenFile(Costo1, TableDir)
            NsfRet01.OpenFile(Ret01_1, TableDir)
        End If
    End Sub

    ''' <summary>
    ''' Closes all eight shared handles and always returns OK. Call it once posting through GA3 is
    ''' finished.
    ''' </summary>
    Public Function Cerrar() As String
        NsfPlan.CloseDB()
        NsfDatos.CloseDB()
        NsfExtra.CloseDB()
        NsfIva.CloseDB()
        NsfCartera.CloseDB()
        NsfAnali.CloseDB()
        NsfCosto.CloseDB()
        NsfRet01.CloseDB()
        Return "OK"
    End Function

#End Region

#Region "Proceso de aperturas"

    ''' <summary>
    ''' Rebuilds the opening entry (journal A) of the current year from the balances of the company
    ''' named by the Empresa Anterior total. It refuses if later A entries exist, deletes the old
    ''' opening and zeroes the plan accumulators. It then collects channels, builds one set of
    ''' opening lines per channel and posts all of them through a single GA call as entry 000000 on
    ''' the date GetFInicio returns.
    ''' </summary>
    Function DiarioAperturaSimulado(ByVal m As Menu) As String
        Dim f10 As Double
        ' Only option 1 of the menu is accepted; any other value returns a message before any
        ' table is touched.
        If m.GetValue(1) <> "1" Then
            Return "MSG Solo se permite apertura simulada por el plan contable Español"
        End If
        ' Company whose closing balances are carried over; its PLANC supplies the balances and its
        ' EXTRA supplies the channel list.
        Dim EmpresaAnt As String = GetTotal("Empresa Anterior", DatosDir, Empresa)
        Dim Normal As Boolean = True
        Dim Cerados(9) As Boolean


        ' Indexed by the first digit of the account. True means each account of that group opens
        ' on its own line; False means its balance is folded into the result-account total f10.
        ' Groups 6 and 7 are the folded ones.
        Cerados(0) = True : Cerados(1) = True : Cerados(2) = True : Cerados(3) = True : Cerados(4) = True : Cerados(5) = True
        Cerados(6) = False : Cerados(7) = False
        Cerados(8) = True : Cerados(9) = True

        Dim NsfExtra As New NSFileControl4.NSFile("", "", False)
        Dim NsfPlan As New NSFileControl4.NSFile("", "", False)
        Dim NsfTemp As New NSFileControl4.NSFile("", "", False)
        Dim Ind As Integer
        Dim Lev As Integer
        Dim Total As Double
        Dim CAlfa As String = ""
        Dim CBalAlfa As Boolean = GetTotal("CANALALFA", DatosDir, Empresa)
        Dim CuentaRG As String
        Dim Ind3 As Integer
        Dim CanalAnt As String = ""
        ' A CANAL total above zero, together with option 2 set to 1, makes the opening run once
        ' per channel found in the previous year.
        Dim CanalUltimo As Integer = Val(GetTotal("CANAL", DatosDir, Empresa))
        Dim Sb As New System.Text.StringBuilder
        ' Opening date: every generated line is posted with it, and the guard below compares
        ' existing movements against it.
        Dim FechaAst As String = GetFInicio(DatosDir, Empresa)   'Fecha de apertura
        OpenTable(NsfExtra, Empresa, "EXTRA")
        ' Any A-journal movement dated after the opening date blocks the rebuild. The reply is
        ' ERRORA followed directly, with no space, by that movement's date, a space and its entry
        ' number.
        NsfExtra.Filter("DIARIO=A AND Fecha > " & FechaAst)
        If NsfExtra.RecordCount > 0 Then
            Dim Fecha As String = NsfExtra.KField(1)
            Dim Asiento As String = NsfExtra.KField(3)
            NsfExtra.CloseDB()
            Return "ERRORA" & Fecha & " " & Asiento
        End If
        ' Removes every existing A-journal movement so the rebuilt opening doesn't add to an old
        ' one. The plan totals are zeroed next rather than reversed line by line.
        NsfExtra.Filter("DIARIO=A")
        NsfExtra.Delete(-1)
        NsfExtra.CloseDB()
        'Borrar contenido del plan 
        OpenTable(NsfPlan, Empresa, "PLANC")
        ' Writes 0 into fields 12 and 13 of every PLANC record; these are the debit and credit
        ' accumulators that UpdatePlan adds into. This lets the new opening be accumulated from a
        ' clean plan.
        With NsfPlan
            .MoveFirst()
            Do While Not .Eof
                .Edit()
                .KField(12) = "0"
                .KField(13) = "0"
                .Update()
                .MoveNext(True)
            Loop
        End With
        ' Copies into the previous company every PLANC account, with its DATOS record, that exists
        ' here but not there. The source is the current company and the destination the previous
        ' one.
        UpdatePlan(Empresa, EmpresaAnt)
        'Recoger canales
        Dim Canales2() As String
        ' Channel mode: every movement of the previous year must carry a channel. The first blank
        ' one stops the process, and the message names its date and entry number.
        If CanalUltimo > 0 And m.GetValue(2) = "1" Then
            Dim Extra As New NSFile("", "", False)
            Dim Canal2 As String
            OpenTable(Extra, EmpresaAnt, "EXTRA")
            Extra.MoveFirst()
            Do While Not Extra.Eof
                Canal2 = Extra.KField(14)
                If Trim(Canal2) = "" Then
                    Dim Fecha1 As String = Extra.KField(1)
                    Dim Asiento1 As String = Extra.KField(3)
                    NsfPlan.CloseDB()
                    Extra.CloseDB()
                    Return "MSG Hay canales en blanco en el año anterior (Fecha=" & Fecha1 & ",Asiento=" & Asiento1 & ")" & "<BR>Debe asignar un canal a cada apunte o desmarcar controlar canales en la configuración"
                End If
                ' A channel is appended with a trailing tab only when its text isn't already found
                ' in the list. Because the list ends with a tab, the split below yields a trailing
                ' empty element.
                If InStr(Sb.ToString, Canal2) = 0 Then Sb.Append(Canal2 & Chr(9))
                Extra.MoveNext(True)
            Loop
            Extra.CloseDB()
            Canales2 = Split(Sb.ToString, Chr(9))
        Else
            ' Without channel mode there is a single pass with an empty channel, so every opening
            ' line gets a blank channel, which GA stores as 000.
            ReDim Canales2(0) : Canales2(0) = ""
        End If

        'Hacer apertura por cada canal
        Dim Mov As New Collection
        Dim MovIva As New Collection
        Dim MovCartera As New Collection
        Dim MovAnali As New Collection
        Dim MovReten As New Collection
        Dim Err As String

        ' Example: channels 001 and 002 give the array {001, 002, empty}. Indexes 0 and 1 build
        ' openings, and index 2 stops at the Exit For below.
        For Ind3 = 0 To UBound(Canales2)
            ' Recalculo2 runs for every index, including the trailing empty one, before the exit
            ' test is reached.
            Recalculo2(EmpresaAnt, Canales2(Ind3), CanalAnt, DatosDir)
            If Ind3 > 0 And Trim(Canales2(Ind3)) = "" Then Exit For
            OpenTable(NsfTemp, EmpresaAnt, "PLANC")
            OpenTable(NsfExtra, Empresa, "EXTRA")
            If Normal = True Then
                Cerados(6) = False : Cerados(7) = False  ' Peridas y ganancias sin cerrar
                ' Looks for an existing auxiliary account under 129. Failing that, it creates one
                ' titled PERDIDAS Y GANANCIAS from 1290000000 cut to Maxaux digits; Maxaux 8, for
                ' example, gives 12900000.
                NsfPlan.Filter("Cuenta like 129* AND Nivel = 0")
                If NsfPlan.RecordCount = 0 Then
                    CAlfa = Left("1290000000", Maxaux)
                    NsfPlan.AddNew()
                    NsfPlan.KField(1) = CAlfa
                    NsfPlan.KField(2) = "PERDIDAS Y GANANCIAS"
                    NsfPlan.KField(3) = "0"
                    NsfPlan.Update()
                Else
                    CAlfa = NsfPlan.KField(1)
                End If
            End If
            ' Walks the previous year's auxiliary accounts group by group, first digit 0 through
            ' 9, so Cerados can be applied per group.
            For Lev = 0 To 9
                NsfTemp.Filter("Cuenta like " & Lev & "* AND Nivel = 0")
                NsfTemp.MoveFirst()
                Do While Not NsfTemp.Eof
                    CuentaRG = NsfTemp.Fields(1)
                    ' An account missing from the current plan is created with the previous year's
                    ' title and level 0 before any opening line refers to it.
                    NsfPlan.SeekKey(CuentaRG)
                    If NsfPlan.BookMark = 0 Then  'No existe la cuenta
                        AlriRia.Plan.CrearCuenta(NsfPlan, CuentaRG, NsfTemp.Fields(2), "0")
                    End If
                    ' The net balance is slots 0 to 12 of fields 12 and 13 added together. That
                    ' covers the opening slot plus the twelve months, and leaves out slots 13 and
                    ' 14, where UpdatePlan puts journals B and C. The two fields are simply added,
                    ' relying on GA having negated credit amounts before posting them.
                    Total = 0
                    For Ind = 0 To 12
                        Total = Total + NsfTemp.KField(12, Ind)
                        Total = Total + NsfTemp.KField(13, Ind)
                    Next
                    ' Rounded to cents so that floating-point residue such as 0.0000001 doesn't
                    ' produce an opening line.
                    Total = RoundD(Total, 2)
                    ' Example: a group 6 account with 500 and a group 7 account with -800 add up
                    ' to f10 = -300. After the level loop this becomes a single credit of 300 on
                    ' the result account.
                    If Cerados(Lev) = False Then
                        f10 = f10 + Total   ' Perdidas y ganancias no cerado dejarlo como siempre.
                    Else
                        ' The result account's own balance also goes into f10 instead of getting a
                        ' separate line, so the account appears only once in the opening.
                        If Trim(CuentaRG) = Trim(CAlfa) Then
                            f10 = f10 + Total   ' Es la cuenta de P y G 
                        Else
                            ' A zero balance produces no line. A positive balance opens as a debit
                            ' (type 1); a negative one opens as a credit (type 2) with the sign
                            ' dropped, so -250.5 becomes a type 2 line of 250.5.
                            If Total <> 0 Then
                                Dim Apte As New ApunteClass
                                Apte.Cuenta = CuentaRG
                                Apte.Descripcion = "APERTURA"
                                Apte.Diario = "A"
                                Apte.Canal = Canales2(Ind3)
                                Apte.Referencia = "APERTURA"
                                If Total > 0 Then
                                    Apte.Tipo = "1"
                                    Apte.Importe = CStr(Total)
                                Else
                                    Apte.Tipo = "2"
                                    Apte.Importe = CStr(-Total)
                                End If
                                Mov.Add(Apte)
                            End If
                        End If
                    End If
                    NsfTemp.MoveNext(True)
                Loop
            Next
            ' One result-account line per channel; f10 is cleared afterwards so the next channel
            ' starts from zero.
            If f10 <> 0 Then
                Dim Apte As New ApunteClass
                Apte.Cuenta = CAlfa
                Apte.Descripcion = "APERTURA"
                Apte.Diario = "A"
                Apte.Canal = Canales2(Ind3)
                Apte.Referencia = "APERTURA"
                If f10 > 0 Then
                    Apte.Tipo = "1"
                    Apte.Importe = CStr(f10)
                Else
                    Apte.Tipo = "2"
                    Apte.Importe = CStr(-f10)
                End If
                Mov.Add(Apte)
                f10 = 0
            End If
            ' The previous year's PLANC and this year's EXTRA are reopened for each channel pass
            ' and closed at its end, while this company's PLANC stays open throughout.
            NsfTemp.CloseDB()
            NsfExtra.CloseDB()
        Next
        NsfPlan.CloseDB()
        NsfExtra.CloseDB()
        ' Lines from all channels go through one GA call as entry 000000. The movements carry no
        ' entry number of their own, so GA keeps 000000 for all of them and returns that same
        ' string on success.
        Err = GA(FechaAst, "000000", Mov, MovIva, MovCartera, MovAnali, MovReten)
        ' Any other reply is an error text from GA or the linked-company step and is returned
        ' unchanged.
        If Err = "000000" Then  'Todo bien
            Dim Quote As String = Chr(34)
            Dim Param() As String = {"", FechaAst, "000000"}
            ' Success reply: an HTML snippet prefixed MSG, with a link that calls LeerAsiento with
            ' the opening date and 000000 and a second link that requests the entry's PDF.
            Dim Txt As String = "MSG" & "<table>" & "<tr>" & "<td>" & "<img src='images/informacion.png' />" & "</td>" & "<td style='font-size:x-large;color:blue'>" & "Asiento grabado" & "</br>" _
                & "<a href = " & "'javascript:LeerAsiento(" & Quote & Param(1) & Quote & "," & Quote & Param(2) & Quote & ")'" & "> Consultar asiento: " & Param(1) & " - " & Param(2) & "</a>" _
                & "</br>" & "<a href=" & Quote & "javascript:NS.MenuAjax2('26', 'GetData.aspx',['fecha', asto(1), 'asiento', asto(2)])" & Quote & ">Visualizar PDF del asiento</a>" & "</td>" & "</tr>" & "</table>"

            Return Txt
        Else
            Return Err
        End If

    End Function

    ''' <summary>
    ''' Parses a conta.sec text (comma- or tab-separated), groups its rows into entries and posts
    ''' each entry through GA3 as soon as the next one starts. It returns each GA3 result followed
    ''' by date and reference, tab-separated, or an ERROR text. Because GA3 uses the shared handles,
    ''' the class must have been built with AbreTablas True.
    ''' </summary>
    Public Function GrabaContaSec3(ByVal Txt As String, ByVal RenumerarAsto As Boolean, Optional ByVal CambiarFecha As Boolean = False, Optional ByVal FechaNueva As String = "", Optional ByVal ImagePath As String = "") As String
        Dim FechaAst As String
        Dim EmpresaActual As String = Empresa
        Dim Sb As New System.Text.StringBuilder

        ' Text with LF-only line ends is converted to CR so that the line check below accepts it.
        If InStr(Txt, vbCr) = 0 And InStr(Txt, vbLf) > 0 Then
            Txt = Replace(Txt, vbLf, vbCr)
        End If
        Dim Separador As String = ","
        ' A comma within the first 20 characters means comma-separated; otherwise tabs are
        ' assumed.
        If InStr(Mid(Txt, 1, 20), ",") = 0 Then
            Separador = vbTab
        Else
            Separador = ","
        End If

        'Si son respuestas de la carga del excel.
        Dim PosVT As Integer = InStr(Txt, vbTab)
        ' A tab within the first 11 characters overrides the comma rule. For example,
        ' @EXTRA<tab>01/03/24,... has its tab at position 7 and is split on tabs.
        If PosVT < 12 And PosVT <> 0 Then
            Separador = vbTab
        End If

        ' A single-line text, or one without the chosen separator, is refused before anything is
        ' written.
        If InStr(Txt, vbCr) = 0 Then Return "ERROR: Formato de conta.sec incorrecto."
        If InStr(Txt, Separador) = 0 Then Return "ERROR:Formato de conta.sec incorrecto."

        ' Lines(row, column) is a rectangular array, so every row shares the same upper column
        ' bound. The column-count tests below depend on this.
        Dim Lines As String(,) = Tab2Array(Txt, Separador)

        ' @DATOS rows are applied to DATOS and PLANC before any entry is posted, so the new titles
        ' are in place when GA3 reads them.
        If Txt.Contains("@DATOS") Then DoDatos(Lines, Empresa)

        Dim LinePos, LinAsto As Integer
        Dim Nivel As String
        Dim NsfPlan As New NSFileControl4.NSFile("", "", False)     'Tabla comun PLANC
        ' Opened only when @PLANC rows exist; the CloseDB in Finally runs either way.
        If Txt.Contains("@PLANC") Then NsfPlan.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)
        Dim Movimientos As New Collection
        Dim MovIva As New Collection
        Dim MovCartera As New Collection
        Dim MovAnali As New Collection
        Dim MovReten As New Collection
        Dim Apunte As ApunteClass
        Dim IVA As IvaClass
        Dim Cartera As CarteraClass
        Dim Analitica As AnaliticaClass
        Dim Reten As RetencionesClass
        Dim msg As New StringBuilder
        Dim Grds As String = ""

        Try
            Dim FechaNueva1 As String = ""
            If CambiarFecha Then
                ' A 10-character date is shortened to a two-digit year: 15/03/2024 gives 15/03/
                ' plus 24, that is 15/03/24. When CambiarFecha is off, FechaNueva1 starts empty
                ' and is filled from the rows.
                If FechaNueva.Length = 10 Then FechaNueva1 = FechaNueva.Substring(0, 6) & FechaNueva.Substring(8, 2) Else FechaNueva1 = FechaNueva
            End If
            ' (Auto) makes GA3 draw the next number from the DOCUMENTO counter unless a row
            ' supplies a number.
            Dim Asto As String = "(Auto)"
            Dim Asto2 As String = ""
            Dim Importe1 As String
            Dim Cta As String = ""
            Dim GRD As Integer = 0
            Dim NuevoSaldo As Double = 0
            Dim DebeSaldo As Double = 0
            ' Without renumbering, the entry number comes from column 2 of the first plain account
            ' row.
            If Not RenumerarAsto Then
                For LinePos = 0 To UBound(Lines, 1)
                    If Left(Lines(LinePos, 0), 1) <> "@" Then
                        Asto = Lines(LinePos, 2)
                        Exit For
                    End If
                Next
            End If
            For LinePos = 0 To UBound(Lines, 1)
                If Left(Lines(LinePos, 0), 1) = "@" Then
                    ' @ANALITICA must be tested before @ANALI, because @ANALITICA also starts with
                    ' @ANALI and would otherwise take the wrong branch.
                    If Lines(LinePos, 0).StartsWith("@ANALITICA") Then
                        Analitica = New AnaliticaClass
                        ' Cta holds the account of the most recent plain account row, so an
                        ' @ANALITICA row splits the line just above it.
                        Analitica.CuentaContable = Cta
                        ' The Ceco, Coco and Cini layout is read only when ModuloElectricas is 1
                        ' and there are at least six columns. Otherwise columns 1 to 3 are the
                        ' analytic account, amount and description.
                        If GetTotal("ModuloElectricas", DatosDir, Empresa) = "1" AndAlso Lines.GetUpperBound(1) >= 5 Then
                            Analitica.Ceco = Lines(LinePos, 1)
                            Analitica.Coco = Lines(LinePos, 2)
                            Analitica.Cini = Lines(LinePos, 3)
                            Analitica.Descripción = Lines(LinePos, 4)
                            Analitica.Importe = Lines(LinePos, 5)
                        Else
                            Analitica.CuentaAnalitica = Lines(LinePos, 1)
                            Analitica.Importe = Lines(LinePos, 2)
                            Analitica.Descripción = Lines(LinePos, 3)
                        End If

                        ' GRD numbers the @ANALITICA rows of an entry from 0, and is reset when a
                        ' new entry begins. GA3 pairs each one with the analytic-flagged movement
                        ' that carries the same GRD.
                        Analitica.GRD = GRD
                        GRD = GRD + 1
                        MovAnali.Add(Analitica)
                    ElseIf Lines(LinePos, 0).StartsWith("@PLANC") Then
                        ' Account codes of one or two characters are ignored. GetNivel returns X
                        ' when the code's length fits no level, and such rows are collected into
                        ' msg instead of being written.
                        If Len(Lines(LinePos, 1)) > 2 Then
                            With NsfPlan
                                Nivel = GetNivel(NsfPlan, Lines(LinePos, 1), DatosDir, Empresa)
                                If Nivel = "X" Then
                                    For Ind As Integer = 0 To 3
                                        msg.Append(Lines(LinePos, Ind) & Chr(9))
                                    Next
                                    msg.Append("Error en longitud de la cuenta")
                                    msg.Append(vbCrLf)
                                Else
                                    ' An existing account is edited and a new one added; either
                                    ' way its title from column 2 and the computed level are
                                    ' stored.
                                    .SeekKey(Lines(LinePos, 1))
                                    If .BookMark > 0 Then
                                        .Edit()
                                    Else
                                        .AddNew()
                                        .KField(1, 0) = Lines(LinePos, 1)
                                    End If
                                    .KField(2) = Lines(LinePos, 2)
                                    .KField(3) = Nivel
                                    .Update()
                                End If
                            End With
                        End If
                    ElseIf Lines(LinePos, 0).StartsWith("@IVA01") Then
                        IVA = New IvaClass
                        With IVA
                            .CuentaClienteProveedor = Lines(LinePos, 1)
                            .Titulo = Lines(LinePos, 2)
                            .NIF = Lines(LinePos, 3)
                            .Factura = Lines(LinePos, 4)
                            .Base = Lines(LinePos, 5)
                            .TipoIva = Lines(LinePos, 6)
                            ' A one-digit VAT code is left-padded, so 7 becomes 07, before
                            ' GetTipoIva looks it up.
                            If .TipoIva.Length = 1 Then .TipoIva = "0" & .TipoIva
                            .Prorata = Lines(LinePos, 7)
                            .Asto = Lines(LinePos, 8)
                            .CuentaIVA = Lines(LinePos, 9)
                            .SRTC = Lines(LinePos, 10)
                            .FechaFactura = Lines(LinePos, 11)
                            .NumeroOrden = Lines(LinePos, 12)
                            .Total = Lines(LinePos, 15)
                            ' More than 19 columns brings the reference, and more than 34 brings
                            ' the payment and SII fields. Shorter layouts get blanks, with the
                            ' extended-invoice field falling back to the invoice number in column
                            ' 4.
                            If UBound(Lines, 2) > 19 Then .Referencia = Lines(LinePos, 20)
                            Grds = .Referencia
                            If UBound(Lines, 2) > 34 Then
                                .SerieFacturas = Lines(LinePos, 22)
                                .CLAVEOPERACION = Lines(LinePos, 23)
                                .FechaCobro = Lines(LinePos, 24)
                                .MedioCobro = Lines(LinePos, 25)
                                .DescripcionMedioCobro = Lines(LinePos, 26)
                                .PorcRetencion = Lines(LinePos, 27)
                                .RegimenEspecial = Lines(LinePos, 28)
                                .Liquido = Lines(LinePos, 29)
                                .SII_DescripcionDocumento = Lines(LinePos, 32)
                                .SII_FacturaExtendida = Lines(LinePos, 34)
                                .SII_FacturaRectificativa_DUA = Lines(LinePos, 35)
                            Else
                                .SerieFacturas = ""
                                .CLAVEOPERACION = ""
                                .FechaCobro = ""
                                .MedioCobro = ""
                                .DescripcionMedioCobro = ""
                                .PorcRetencion = ""
                                .RegimenEspecial = ""
                                .Liquido = ""
                                .SII_DescripcionDocumento = ""
                                .SII_FacturaExtendida = Lines(LinePos, 4)
                                .SII_FacturaRectificativa_DUA = ""
                            End If
                        End With

                        MovIva.Add(IVA)
                    ElseIf Lines(LinePos, 0).StartsWith("@DATOS") Then
                    ElseIf Lines(LinePos, 0).StartsWith("@EXTRA") Then
                        ' The first @EXTRA row fixes the date when none was given by the caller or
                        ' by an earlier row.
                        If FechaNueva1 = "" Then FechaNueva1 = Lines(LinePos, 1)
                        ' In the EXTRA layout the entry number is column 6. With renumbering, the
                        ' same entry-break rules as for plain rows are applied to that column.
                        If Not RenumerarAsto Then
                            Asto = Lines(LinePos, 6)
                        Else
                            Dim NuevaCuenta As Boolean = False
                            If Asto2 = "" Then Asto2 = Lines(LinePos, 6)
                            If Lines(LinePos, 6).Trim = "" And NuevoSaldo <> 0 And RoundD(DebeSaldo, 2) = 0 Then
                                NuevaCuenta = True
                            ElseIf Asto2 <> Lines(LinePos, 6) Then
                                NuevaCuenta = True
                            ElseIf NuevoSaldo <> 0 And DebeSaldo = 0 Then
                                NuevaCuenta = True
                            End If
                            If NuevaCuenta Then
                                Sb.Append(GA3(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Trim(Grds) & Chr(9))
                                Asto2 = Lines(LinePos, 6)
                                NSMenus.Clear(Movimientos)
                                NSMenus.Clear(MovIva)
                                NSMenus.Clear(MovCartera)
                                NSMenus.Clear(MovAnali)
                                NSMenus.Clear(MovReten)
                                GRD = 0
                                NuevoSaldo = 0
                                Grds = ""
                            End If
                        End If
                        Dim Apunte1 As New ApunteClass
                        With Apunte1
                            .Asto = Asto
                            .Canal = Lines(LinePos, 15)
                            .Cuenta = Lines(LinePos, 2)
                            .Descripcion = Lines(LinePos, 7)
                            .Diario = Lines(LinePos, 5)
                            .Notas = Lines(LinePos, 16)
                            .Punteo = Lines(LinePos, 4)
                            .Referencia = Lines(LinePos, 20)
                            Grds = .Referencia
                            .Registro = 0
                            .Scan = ""
                            .Tipo = Lines(LinePos, 8)
                            ' For type 2 the first character of the amount is dropped; -120.00,
                            ' for example, is stored as 120.00.
                            If Lines(LinePos, 8) = "2" Then
                                .Importe = Lines(LinePos, 9).Substring(1)
                            Else
                                .Importe = Lines(LinePos, 9)
                            End If
                            .Zona = ""
                            .Hash = ""
                        End With
                        Movimientos.Add(Apunte1)
                    ElseIf Lines(LinePos, 0).StartsWith("@ANALI") Then
                        ' An @ANALI row names its analytic account in column 18 and its posting
                        ' account in column 2. It gets no GRD here, so GA3 treats its GRD as 0.
                        Analitica = New AnaliticaClass
                        Analitica.CuentaAnalitica = Lines(LinePos, 18)
                        Analitica.CuentaContable = Lines(LinePos, 2)
                        Analitica.Descripción = Lines(LinePos, 7)
                        Analitica.Importe = If(Lines(LinePos, 8) = "2", Lines(LinePos, 9).Substring(1), Lines(LinePos, 9))
                        MovAnali.Add(Analitica)
                    ElseIf Lines(LinePos, 0).StartsWith("@EFECT") Then
                        ' Column order: 1 due date, 2 account, 3 title, 4 portfolio, 5 notes, 6
                        ' amount, 7 mark.
                        Cartera = New CarteraClass
                        Cartera.Cartera = Lines(LinePos, 4)
                        Cartera.Cuenta = Lines(LinePos, 2)
                        Cartera.FechaVencimiento = Lines(LinePos, 1)
                        Cartera.Importe = Lines(LinePos, 6)
                        Cartera.Marca = Lines(LinePos, 7)
                        Cartera.Notas = Lines(LinePos, 5)
                        Cartera.Titulo = Lines(LinePos, 3)
                        MovCartera.Add(Cartera)
                    ElseIf Lines(LinePos, 0).StartsWith("@RET") Then
                        ' Every column, column 0 included, is added to Campos in order, so
                        ' Campos(n) is column n and GA3 copies from index 1 on. The entry number
                        ' and date are whatever is current when the row is read.
                        Reten = New RetencionesClass

                        For Pos As Integer = 0 To Lines.GetUpperBound(1)
                            Reten.Campos.Add(Lines(LinePos, Pos))
                        Next
                        Reten.ASIENTO_CONTABLE = Asto
                        Reten.FECHA_CONTABLE = FechaNueva1
                        MovReten.Add(Reten)
                    End If

                Else   'Cuenta
                    ' An entry ends when column 2 changes, or when column 2 is blank after rows
                    ' whose running difference has returned to zero. For example, D 100 then H
                    ' -100 bring DebeSaldo to 0, so a following row with a blank column 2 starts a
                    ' new entry.
                    Dim NuevaCuenta As Boolean = False
                    If Asto2 = "" Then Asto2 = Lines(LinePos, 2)
                    If Lines(LinePos, 2).Trim = "" And NuevoSaldo <> 0 And RoundD(DebeSaldo, 2) = 0 Then
                        NuevaCuenta = True
                    ElseIf Asto2 <> Lines(LinePos, 2) Then
                        NuevaCuenta = True
                    ElseIf NuevoSaldo <> 0 And DebeSaldo = 0 Then
                        NuevaCuenta = True
                    End If
                    If NuevaCuenta Then
                        ' The finished entry is posted before this row's columns are read, so it
                        ' carries the date of its own last row. Its result, date and reference are
                        ' appended, and the collections and per-entry counters are cleared.
                        Sb.Append(GA3(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Trim(Grds) & Chr(9))
                        Asto2 = Lines(LinePos, 2)
                        NSMenus.Clear(Movimientos)
                        NSMenus.Clear(MovIva)
                        NSMenus.Clear(MovCartera)
                        NSMenus.Clear(MovAnali)
                        NSMenus.Clear(MovReten)
                        GRD = 0
                        NuevoSaldo = 0
                        Grds = ""
                        ' Without renumbering, the new entry keeps the number given in the file.
                        If Not RenumerarAsto Then Asto = Lines(LinePos, 2)
                    End If

                    ' Defaults for rows that leave these columns out: journal 1 and channel 000.
                    Apunte = New ApunteClass
                    Apunte.Diario = "1"
                    Apunte.Canal = "000"


                    Grds = ""
                    ' Column layout: 0 account, 1 date, 2 entry number (used only for grouping), 3
                    ' description, 4 D/1 or H/2, 5 amount, 6 journal, 7 channel, 8 reference, 9
                    ' notes, 10 zone, 11 scan file, 12 hash.
                    For LinAsto = 0 To UBound(Lines, 2)
                        Select Case LinAsto
                            Case 0
                                Apunte.Cuenta = Lines(LinePos, LinAsto)
                                Cta = Lines(LinePos, LinAsto)
                            Case 1
                                ' With CambiarFecha the caller's date overrides the date of every
                                ' row.
                                If Not CambiarFecha Then
                                    FechaNueva1 = Lines(LinePos, LinAsto)
                                End If
                            Case 3
                                Apunte.Descripcion = Lines(LinePos, LinAsto)
                            Case 4

                                ' Debit amounts are taken as written and raise both running sums.
                                ' Credit amounts have their sign flipped: -100 becomes 100 and
                                ' lowers DebeSaldo by 100, while 100 becomes -100 and raises it by
                                ' 100.
                                Select Case Lines(LinePos, LinAsto)
                                    Case "D", "1"  'Debe
                                        Apunte.Tipo = "1" 'Debe
                                        Apunte.Importe = Trim(Lines(LinePos, LinAsto + 1))
                                        NuevoSaldo = NuevoSaldo + cCDbl(Apunte.Importe)
                                        DebeSaldo = DebeSaldo + cCDbl(Apunte.Importe)
                                    Case "H", "2" 'Haber
                                        Apunte.Tipo = "2" 'Haber
                                        Importe1 = Trim(Lines(LinePos, LinAsto + 1))
                                        If Left(Importe1, 1) = "-" Then Importe1 = Mid(Importe1, 2) Else Importe1 = "-" & Importe1
                                        Apunte.Importe = Importe1
                                        DebeSaldo = DebeSaldo - cCDbl(Importe1)
                                End Select
                            Case 6
                                Apunte.Diario = Lines(LinePos, LinAsto)
                            Case 7
                                Apunte.Canal = Lines(LinePos, LinAsto)
                                ' Short channels are left-padded to three digits, so 5 becomes
                                ' 005.
                                If Apunte.Canal.Length < 3 Then Apunte.Canal = Right("000" & Apunte.Canal, 3)
                            Case 8
                                Apunte.Referencia = Lines(LinePos, LinAsto)
                                Grds = Apunte.Referencia
                            Case 9
                                Apunte.Notas = Lines(LinePos, LinAsto)
                            Case 10
                                Apunte.Zona = Lines(LinePos, LinAsto)
                            Case 11
                                ' A blank scan column leaves Scan unset, so GA3 copies no file for
                                ' this line.
                                If Lines(LinePos, LinAsto) = "" Then Continue For
                                ' Only the file name is kept and joined to ImagePath;
                                ' C:\x\fac1.pdf, for example, becomes ImagePath\fac1.pdf.
                                Apunte.Scan = ImagePath & "\" & Path.GetFileName(Lines(LinePos, LinAsto))
                            Case 12
                                Apunte.Hash = Lines(LinePos, LinAsto)
                        End Select
                    Next
                    Movimientos.Add(Apunte)
                End If
            Next
            ' If any @PLANC row failed, the last entry is not posted and the errors are returned.
            ' Entries already posted at earlier breaks stay written.
            If msg.Length > 0 Then
                Return "ERROR: " & msg.ToString
            Else
                ' Last entry: its result, date and reference are appended, with the reference
                ' untrimmed and no trailing tab.
                Sb.Append(GA3(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Grds)
                Return Sb.ToString()
            End If
        Catch ex As Exception
            ' Exceptions come back as ERROR text, together with any account errors gathered so
            ' far. These include the date errors GA3 raises before its own Try.
            Return "ERROR: " & ex.Message & vbCrLf & msg.ToString

        Finally
            NsfPlan.CloseDB()
        End Try

    End Function

    Public Function GrabaContaSec(ByVal Txt As String, ByVal RenumerarAsto As Boolean, Optional ByVal CambiarFecha As Boolean = False, Optional ByVal FechaNueva As String = "", Optional ByVal ImagePath As String = "") As String
        Dim FechaAst As String
        Dim EmpresaActual As String = Empresa
        Dim Sb As New System.Text.StringBuilder

        ' LF-only text is turned into CR line ends, as the line check below expects CR.
        If InStr(Txt, vbCr) = 0 And InStr(Txt, vbLf) > 0 Then
            Txt = Replace(Txt, vbLf, vbCr)
        End If
        Dim Separador As String = ","
        ' Comma or tab is chosen from the first 20 characters, and a tab in the first 11
        ' characters wins.
        If InStr(Mid(Txt, 1, 20), ",") = 0 Then
            Separador = vbTab
        Else
            Separador = ","
        End If

        'Si son respuestas de la carga del excel.
        Dim PosVT As Integer = InStr(Txt, vbTab)
        If PosVT < 12 And PosVT <> 0 Then
            Separador = vbTab
        End If

        ' A text without line breaks or without the separator returns an error before any table is
        ' opened.
        If InStr(Txt, vbCr) = 0 Then Return "ERROR: Formato de conta.sec incorrecto."
        If InStr(Txt, Separador) = 0 Then Return "ERROR:Formato de conta.sec incorrecto."

        Dim Lines As String(,) = Tab2Array(Txt, Separador)

        ' DATOS and PLANC changes from @DATOS rows are written first, so GA sees them.
        If Txt.Contains("@DATOS") Then DoDatos(Lines, Empresa)

        Dim LinePos, LinAsto As Integer
        Dim Nivel As String
        Dim NsfPlan As New NSFileControl4.NSFile("", "", False)     'Tabla comun PLANC
        If Txt.Contains("@PLANC") Then NsfPlan.OpenFile(Planc, System.Reflection.Assembly.GetExecutingAssembly)
        ' Second handle built on the PLANC path. It is passed to BuscarCuentaDeNIF in the role of
        ' the DATOS table and closed in Finally.
        Dim NsfPlanEmp As New NSFileControl4.NSFile(Planc, System.Reflection.Assembly.GetExecutingAssembly, False)
        Dim Movimientos As New Collection
        Dim MovIva As New Collection
        Dim MovCartera As New Collection
        Dim MovAnali As New Collection
        Dim MovReten As New Collection
        Dim Apunte As ApunteClass
        Dim IVA As IvaClass
        Dim Cartera As CarteraClass
        Dim Analitica As AnaliticaClass
        Dim Reten As RetencionesClass
        Dim msg As New StringBuilder
        Dim Grds As String = ""
        Try
            Dim FechaNueva1 As String = ""
            If CambiarFecha Then
                ' A 10-character date such as 01/12/2024 is reduced to 01/12/24.
                If FechaNueva.Length = 10 Then FechaNueva1 = FechaNueva.Substring(0, 6) & FechaNueva.Substring(8, 2) Else FechaNueva1 = FechaNueva
            End If
            ' (Auto) lets GA draw the number from DOCUMENTO, or from the zone sequence when the
            ' line names a zone.
            Dim Asto As String = "(Auto)"
            Dim Asto2 As String = ""
            Dim Importe1 As String
            Dim Cta As String = ""
            Dim GRD As Integer = 0
            Dim NuevoSaldo As Double = 0
            Dim DebeSaldo As Double = 0
            ' Unless renumbering, the first plain row's column 2 seeds the entry number.
            If Not RenumerarAsto Then
                For LinePos = 0 To UBound(Lines, 1)
                    If Left(Lines(LinePos, 0), 1) <> "@" Then
                        Asto = Lines(LinePos, 2)
                        Exit For
                    End If
                Next
            End If
            For LinePos = 0 To UBound(Lines, 1)
                If Left(Lines(LinePos, 0), 1) = "@" Then
                    ' Tested before @ANALI, since that prefix would also match these rows.
                    If Lines(LinePos, 0).StartsWith("@ANALITICA") Then
                        Analitica = New AnaliticaClass
                        Analitica.CuentaContable = Cta
                        ' Six-column Ceco/Coco/Cini form only when ModuloElectricas is 1;
                        ' otherwise the analytic account, amount and description are in columns 1
                        ' to 3.
                        If GetTotal("ModuloElectricas", DatosDir, Empresa) = "1" AndAlso Lines.GetUpperBound(1) >= 5 Then
                            Analitica.Ceco = Lines(LinePos, 1)
                            Analitica.Coco = Lines(LinePos, 2)
                            Analitica.Cini = Lines(LinePos, 3)
                            Analitica.Descripción = Lines(LinePos, 4)
                            Analitica.Importe = Lines(LinePos, 5)
                        Else
                            Analitica.CuentaAnalitica = Lines(LinePos, 1)
                            Analitica.Importe = Lines(LinePos, 2)
                            Analitica.Descripción = Lines(LinePos, 3)
                        End If

                        ' Per-entry sequence that GA matches against the GRD of analytic-flagged
                        ' movements.
                        Analitica.GRD = GRD
                        GRD = GRD + 1
                        MovAnali.Add(Analitica)
                    ElseIf Lines(LinePos, 0).StartsWith("@PLANC") Then
                        If Len(Lines(LinePos, 1)) > 2 Then
                            With NsfPlan
                                ' A *NIF-prefix code is replaced in the array itself, so the level
                                ' check and the stored key both use the resolved account.
                                If Lines(LinePos, 1).StartsWith("*") Then Lines(LinePos, 1) = BuscarCuentaDeNIF(Lines(LinePos, 1), NsfPlan, NsfPlanEmp)
                                Nivel = GetNivel(NsfPlan, Lines(LinePos, 1), DatosDir, Empresa)
                                ' X from GetNivel means the code's length fits no level; the row
                                ' and the error text are collected, and the final entry is then
                                ' not posted.
                                If Nivel = "X" Then
                                    For Ind As Integer = 0 To 3
                                        msg.Append(Lines(LinePos, Ind) & Chr(9))
                                    Next
                                    msg.Append("Error en longitud de la cuenta")
                                    msg.Append(vbCrLf)
                                Else
                                    .SeekKey(Lines(LinePos, 1))
                                    If .BookMark > 0 Then
                                        .Edit()
                                    Else
                                        .AddNew()
                                        .KField(1, 0) = Lines(LinePos, 1)
                                    End If
                                    .KField(2) = Lines(LinePos, 2)
                                    .KField(3) = Nivel
                                    .Update()
                                End If
                            End With
                        End If
                    ElseIf Lines(LinePos, 0).StartsWith("@IVA01") Then
                        IVA = New IvaClass
                        With IVA
                            .CuentaClienteProveedor = Lines(LinePos, 1)
                            .Titulo = Lines(LinePos, 2)
                            .NIF = Lines(LinePos, 3)
                            .Factura = Lines(LinePos, 4)
                            .Base = Lines(LinePos, 5)
                            .TipoIva = Lines(LinePos, 6)
                            ' Single-digit VAT codes such as 4 become 04.
                            If .TipoIva.Length = 1 Then .TipoIva = "0" & .TipoIva
                            .Prorata = Lines(LinePos, 7)
                            .Asto = Lines(LinePos, 8)
                            .CuentaIVA = Lines(LinePos, 9)
                            .SRTC = Lines(LinePos, 10)
                            .FechaFactura = Lines(LinePos, 11)
                            .NumeroOrden = Lines(LinePos, 12)
                            .Total = Lines(LinePos, 15)
                            ' The reference needs more than 19 columns, and the payment and SII
                            ' fields need more than 34.
                            If UBound(Lines, 2) > 19 Then .Referencia = Lines(LinePos, 20)
                            Grds = .Referencia
                            If UBound(Lines, 2) > 34 Then
                                .SerieFacturas = Lines(LinePos, 22)
                                .CLAVEOPERACION = Lines(LinePos, 23)
                                .FechaCobro = Lines(LinePos, 24)
                                .MedioCobro = Lines(LinePos, 25)
                                .DescripcionMedioCobro = Lines(LinePos, 26)
                                .PorcRetencion = Lines(LinePos, 27)
                                .RegimenEspecial = Lines(LinePos, 28)
                                .Liquido = Lines(LinePos, 29)
                                .SII_DescripcionDocumento = Lines(LinePos, 32)
                                .SII_FacturaExtendida = Lines(LinePos, 34)
                                .SII_FacturaRectificativa_DUA = Lines(LinePos, 35)
                            Else
                                .SerieFacturas = ""
                                .CLAVEOPERACION = ""
                                .FechaCobro = ""
                                .MedioCobro = ""
                                .DescripcionMedioCobro = ""
                                .PorcRetencion = ""
                                .RegimenEspecial = ""
                                .Liquido = ""
                                .SII_DescripcionDocumento = ""
                                .SII_FacturaExtendida = Lines(LinePos, 4)
                                .SII_FacturaRectificativa_DUA = ""
                            End If
                        End With

                        MovIva.Add(IVA)
                    ElseIf Lines(LinePos, 0).StartsWith("@DATOS") Then
                    ElseIf Lines(LinePos, 0).StartsWith("@EXTRA") Then
                        ' The date is taken from the first @EXTRA row unless one is already set.
                        If FechaNueva1 = "" Then FechaNueva1 = Lines(LinePos, 1)

                        ' Column 6 carries the entry number in this layout. With renumbering, a
                        ' change in it, or a balanced run, closes the current entry.
                        If Not RenumerarAsto Then
                            Asto = Lines(LinePos, 6)
                        Else
                            Dim NuevaCuenta As Boolean = False
                            If Asto2 = "" Then Asto2 = Lines(LinePos, 6)
                            If Lines(LinePos, 6).Trim = "" And NuevoSaldo <> 0 And RoundD(DebeSaldo, 2) = 0 Then
                                NuevaCuenta = True
                            ElseIf Asto2 <> Lines(LinePos, 6) Then
                                NuevaCuenta = True
                            ElseIf NuevoSaldo <> 0 And DebeSaldo = 0 Then
                                NuevaCuenta = True
                            End If
                            If NuevaCuenta Then
                                ' The finished entry goes to GA before this row is added, and its
                                ' result, date and trimmed reference are appended with a tab.
                                Sb.Append(GA(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Trim(Grds) & Chr(9))
                                Asto2 = Lines(LinePos, 6)
                                NSMenus.Clear(Movimientos)
                                NSMenus.Clear(MovIva)
                                NSMenus.Clear(MovCartera)
                                NSMenus.Clear(MovAnali)
                                NSMenus.Clear(MovReten)
                                GRD = 0
                                NuevoSaldo = 0
                                Grds = ""
                            End If
                        End If
                        Dim Apunte1 As New ApunteClass
                        With Apunte1
                            .Asto = Asto
                            .Canal = Lines(LinePos, 15)
                            .Cuenta = Lines(LinePos, 2)
                            .Descripcion = Lines(LinePos, 7)
                            .Diario = Lines(LinePos, 5)
                            .Notas = Lines(LinePos, 16)
                            .Punteo = Lines(LinePos, 4)
                            .Referencia = Lines(LinePos, 20)
                            Grds = .Referencia
                            .Registro = 0
                            .Scan = ""
                            .Tipo = Lines(LinePos, 8)
                            ' Type 2 amounts lose their first character, so -75 becomes 75.
                            If Lines(LinePos, 8) = "2" Then
                                .Importe = Lines(LinePos, 9).Substring(1)
                            Else
                                .Importe = Lines(LinePos, 9)
                            End If
                            .Zona = ""
                            .Hash = ""
                        End With
                        Movimientos.Add(Apunte1)
                    ElseIf Lines(LinePos, 0).StartsWith("@ANALI") Then
                        ' The analytic account is in column 18, and the amount follows the same
                        ' type 2 rule as @EXTRA rows.
                        Analitica = New AnaliticaClass
                        Analitica.CuentaAnalitica = Lines(LinePos, 18)
                        Analitica.CuentaContable = Lines(LinePos, 2)
                        Analitica.Descripción = Lines(LinePos, 7)
                        Analitica.Importe = If(Lines(LinePos, 8) = "2", Lines(LinePos, 9).Substring(1), Lines(LinePos, 9))
                        MovAnali.Add(Analitica)
                    ElseIf Lines(LinePos, 0).StartsWith("@EFECT") Then
                        Cartera = New CarteraClass
                        Cartera.Cartera = Lines(LinePos, 4)
                        Cartera.Cuenta = Lines(LinePos, 2)
                        Cartera.FechaVencimiento = Lines(LinePos, 1)
                        Cartera.Importe = Lines(LinePos, 6)
                        Cartera.Marca = Lines(LinePos, 7)
                        Cartera.Notas = Lines(LinePos, 5)
                        Cartera.Titulo = Lines(LinePos, 3)
                        MovCartera.Add(Cartera)
                    ElseIf Lines(LinePos, 0).StartsWith("@RET") Then
                        ' Campos receives every column, so Campos(n) matches column n of the row.
                        Reten = New RetencionesClass

                        For Pos As Integer = 0 To Lines.GetUpperBound(1)
                            Reten.Campos.Add(Lines(LinePos, Pos))
                        Next
                        Reten.ASIENTO_CONTABLE = Asto
                        Reten.FECHA_CONTABLE = FechaNueva1
                        MovReten.Add(Reten)
                    End If

                Else   'Cuenta
                    ' Entry break: column 2 changes, or a run with a nonzero debit total returns
                    ' to a zero difference. With D 50, D 50, H -100 the difference is 0 after the
                    ' third row.
                    Dim NuevaCuenta As Boolean = False
                    If Asto2 = "" Then Asto2 = Lines(LinePos, 2)
                    If Lines(LinePos, 2).Trim = "" And NuevoSaldo <> 0 And RoundD(DebeSaldo, 2) = 0 Then
                        NuevaCuenta = True
                    ElseIf Asto2 <> Lines(LinePos, 2) Then
                        NuevaCuenta = True
                    ElseIf NuevoSaldo <> 0 And DebeSaldo = 0 Then
                        NuevaCuenta = True
                    End If
                    If NuevaCuenta Then
                        ' Posting happens before this row is read, so the closed entry keeps its
                        ' own last date.
                        Sb.Append(GA(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Trim(Grds) & Chr(9))
                        Asto2 = Lines(LinePos, 2)
                        NSMenus.Clear(Movimientos)
                        NSMenus.Clear(MovIva)
                        NSMenus.Clear(MovCartera)
                        NSMenus.Clear(MovAnali)
                        NSMenus.Clear(MovReten)
                        GRD = 0
                        NuevoSaldo = 0
                        Grds = ""
                        If Not RenumerarAsto Then Asto = Lines(LinePos, 2)
                    End If

                    ' Journal 1 and channel 000 apply unless columns 6 and 7 give other values.
                    Apunte = New ApunteClass
                    Apunte.Diario = "1"
                    Apunte.Canal = "000"


                    Grds = ""
                    ' Same column layout as in GrabaContaSec3: 0 account, 1 date, 3 description, 4
                    ' and 5 side and amount, 6 to 12 journal, channel, reference, notes, zone,
                    ' scan and hash.
                    For LinAsto = 0 To UBound(Lines, 2)
                        Select Case LinAsto
                            Case 0
                                Apunte.Cuenta = Lines(LinePos, LinAsto)
                                Cta = Lines(LinePos, LinAsto)
                            Case 1
                                If Not CambiarFecha Then
                                    FechaNueva1 = Lines(LinePos, LinAsto)
                                End If
                            Case 3
                                Apunte.Descripcion = Lines(LinePos, LinAsto)
                            Case 4

                                ' A debit amount is used as written; a credit amount has its sign
                                ' flipped, and DebeSaldo moves by the flipped value.
                                Select Case Lines(LinePos, LinAsto)
                                    Case "D", "1"  'Debe
                                        Apunte.Tipo = "1" 'Debe
                                        Apunte.Importe = Trim(Lines(LinePos, LinAsto + 1))
                                        NuevoSaldo = NuevoSaldo + cCDbl(Apunte.Importe)
                                        DebeSaldo = DebeSaldo + cCDbl(Apunte.Importe)
                                    Case "H", "2" 'Haber
                                        Apunte.Tipo = "2" 'Haber
                                        Importe1 = Trim(Lines(LinePos, LinAsto + 1))
                                        If Left(Importe1, 1) = "-" Then Importe1 = Mid(Importe1, 2) Else Importe1 = "-" & Importe1
                                        Apunte.Importe = Importe1
                                        DebeSaldo = DebeSaldo - cCDbl(Importe1)
                                End Select
                            Case 6
                                Apunte.Diario = Lines(LinePos, LinAsto)
                            Case 7
                                Apunte.Canal = Lines(LinePos, LinAsto)
                                ' Channel 12 becomes 012.
                                If Apunte.Canal.Length < 3 Then Apunte.Canal = Right("000" & Apunte.Canal, 3)
                            Case 8
                                Apunte.Referencia = Lines(LinePos, LinAsto)
                                Grds = Apunte.Referencia
                            Case 9
                                Apunte.Notas = Lines(LinePos, LinAsto)
                            Case 10
                                Apunte.Zona = Lines(LinePos, LinAsto)
                            Case 11
                                If Lines(LinePos, LinAsto) = "" Then Continue For
                                ' The scan path is rebuilt under ImagePath from the bare file
                                ' name.
                                Apunte.Scan = ImagePath & "\" & Path.GetFileName(Lines(LinePos, LinAsto))
                            Case 12
                                Apunte.Hash = Lines(LinePos, LinAsto)
                        End Select
                    Next
                    Movimientos.Add(Apunte)
                End If
            Next
            ' Collected @PLANC errors stop the final posting and are returned.
            If msg.Length > 0 Then
                Return "ERROR: " & msg.ToString
            Else
                ' Posts the last entry and returns every result, date and reference joined by
                ' tabs.
                Sb.Append(GA(FechaNueva1, Asto, Movimientos, MovIva, MovCartera, MovAnali, MovReten) & " " & FechaNueva1 & " " & Grds)
                Return Sb.ToString()
            End If
        Catch ex As Exception
            ' Exceptions, including date errors raised by GA, come back as ERROR text.
            Return "ERROR: " & ex.Message & vbCrLf & msg.ToString

        Finally
            NsfPlan.CloseDB()
            NsfPlanEmp.CloseDB()
        End Try

    End Function


    Public Sub DoDatos(ByVal Lines As String(,), ByVal Empresa As String)
        Dim Cta As String
        Dim NsfPlan As New NSFileControl4.NSFile("", "", False)     'Tabla comun PLANC
        OpenTable(NsfPlan, Empresa, "PLANC")
        Dim NsfDatos As New NSFileControl4.NSFile("", "", False)
        OpenTable(NsfDatos, Empresa, "DATOS")
        ' Index 1 is selected on both tables before any SeekKey by account.
        NsfDatos.Index = 1
        NsfPlan.Index = 1
        For LinePos As Integer = 0 To Lines.GetUpperBound(0)
            ' Matched exactly here, whereas the main parsing loops use StartsWith.
            If Lines(LinePos, 0) = "@DATOS" Then
                If Lines(LinePos, 1).StartsWith("*") Then
                    Cta = BuscarCuentaDeNIF(Lines(LinePos, 1), NsfPlan, NsfDatos)
                Else
                    Cta = Lines(LinePos, 1)
                End If
                NsfDatos.SeekKey(Cta)
                If NsfDatos.BookMark > 0 Then
                    NsfDatos.Edit()
                    ' Columns map to fields by position, and columns beyond the table's field
                    ' count are dropped; 12 columns into a 10-field table, for example, stop after
                    ' field 10.
                    For Pos As Integer = 2 To Lines.GetUpperBound(1)
                        If Pos > NsfDatos.FieldCount Then Exit For
                        NsfDatos.Fields(Pos) = Lines(LinePos, Pos)
                    Next
                    NsfDatos.Update()
                End If
                ' The PLANC title is column 2, the same value just written into DATOS field 2.
                NsfPlan.SeekKey(Cta)
                If NsfPlan.BookMark > 0 Then
                    NsfPlan.Edit()
                    NsfPlan.KField(2) = Lines(LinePos, 2)
                    NsfPlan.Update()
                End If
            End If
        Next
        NsfPlan.CloseDB()
        NsfDatos.CloseDB()
    End Sub

    ''' <summary>
    ''' Writes one entry through the shared handles. It normalises the date, checks accounts, and
    ''' writes each movement to EXTRA while updating PLANC. It then writes the VAT, portfolio,
    ''' analytic and retention rows, updates the CARGOSA and ABONOSA totals, writes the audit file
    ''' and repeats the entry in linked companies through GA. Returns the entry number, or an ERROR
    ''' text.
    ''' </summary>
    Function GA3(ByVal Fecha As String, ByVal Asiento As String, ByVal Aptes As Collection, ByVal AptesIva As Collection, ByVal AptesCartera As Collection, ByVal AptesAnali As Collection, ByVal AptesReten As Collection) As String
        Dim f52 As Double
        Dim f53 As Double

        ' An empty date becomes today in dd/MM/yy.
        If Fecha.Length = 0 Then Fecha = Format(Now, "dd/MM/yy")
        ' A dd/MM date gets a year from RightYear for its month; 15/03, for example, becomes
        ' 15/03/ plus the year returned for month 03.
        If Fecha.Length = 5 Then Fecha = Fecha & "/" & RightYear(DatosDir, Empresa, Fecha.Substring(3, 2))

        ' Any other length must parse as a date and is reformatted, so 15/03/2024 becomes
        ' 15/03/24.
        If Fecha.Length <> 8 Then
            If IsDate(Fecha) Then
                Fecha = Format(CDate(Fecha), "dd/MM/yy")
            Else
                ' Raised before the Try below, so it reaches the caller; GrabaContaSec3 turns it
                ' into ERROR text.
                Err.Raise(50555, , "ERROR: Fecha erronea (" & Fecha & ")")
            End If
        End If

        ' The date must belong to the accounting year the company is open for, as judged by
        ' IsRightYear.
        If Not IsRightYear(DatosDir, Empresa, Fecha) Then Err.Raise(50555, , "ERROR: Fecha de asiento no corresponde con el año actual de la contabilidad")

        Dim Pos As Integer
        Dim MovAsiento As Integer
        Dim Mes As Integer
        Dim Importe As Double
        ' Stored as text in EXTRA field 9 of every movement written here.
        Dim Cambio As Double = 0.006010121043837823
        Dim Numero As Integer = 0
        Dim ExtraPend As New Collection
        ' When ApuntesCero is 1, auxiliary movements with a zero amount are written; otherwise
        ' they are skipped.
        Dim Apuntes0 As String = Main1.GET_TOTAL("ApuntesCero", Emp)
        Dim ControlAnali As Boolean = (GetTotal("ModuloElectricas", DatosDir, Empresa) = "1")
        Dim GrabaCuenta As Boolean = True
        Dim SB1 As New System.Text.StringBuilder
        SB1.Append(vbCrLf)
        SB1.Append("Grabar asiento: " & Asiento & " Fecha: " & Fecha & " Usuario: " & Usuario & " Fecha grabado " & Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf)
        SB1.Append(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>" & vbCrLf)
        ' Debit and credit sums of the movements actually written. Credits are added after their
        ' sign is flipped, and both sums feed the CARGOSA and ABONOSA totals at the end.
        Dim Acumuladas(1) As Double

        Try
            MovAsiento = 0
            'Comprobar que las cuentas de entrada sean auxiliares
            For Each Apte As ApunteClass In Aptes
                ' First pass: resolves *NIF accounts and rejects the whole entry, before anything
                ' is written, if a non-auxiliary account carries a nonzero amount.
                If Apte.Cuenta.StartsWith("*") Then Apte.Cuenta = BuscarCuentaDeNIF(Apte.Cuenta, NsfPlan, NsfDatos)
                If Not IsAux(Apte.Cuenta, DatosDir, Empresa) Then
                    If cCDbl(Apte.Importe) <> 0 Then Return "ERROR Cuenta " & Apte.Cuenta & " no encaja con la longitud de cuentas auxiliares"
                End If
            Next

            ' VAT and portfolio accounts given as *NIF-prefix are resolved with the same lookup,
            ' which may create the account.
            For Each ApteIva As IvaClass In AptesIva
                If ApteIva.CuentaClienteProveedor.StartsWith("*") Then ApteIva.CuentaClienteProveedor = BuscarCuentaDeNIF(ApteIva.CuentaClienteProveedor, NsfPlan, NsfDatos)
            Next
            For Each ApteEfect As CarteraClass In AptesCartera
                If ApteEfect.Cuenta.StartsWith("*") Then ApteEfect.Cuenta = BuscarCuentaDeNIF(ApteEfect.Cuenta, NsfPlan, NsfDatos)
            Next

            'Sumador por si el apunte cero de IVA esta en diferente asiento y sumar los apuntes.

            For Each Apte As ApunteClass In Aptes
                ' Entry number per movement. A movement's own nonzero number that differs wins.
                ' Otherwise a zone draws the next zone number, a plain (Auto) draws the next
                ' DOCUMENTO number, and a given number is padded, so 57 becomes 000057. Once
                ' drawn, the number is no longer (Auto), so the rest of the entry shares it.
                If Val(Apte.Asto) > 0 And Val(Apte.Asto) <> Val(Asiento) Then
                    Asiento = Format(Val(Apte.Asto), "000000")
                ElseIf Apte.Zona > "" Then
                    If UCase(Asiento) = "(AUTO)" Then Asiento = GetNextAstZoneSec(NsfExtra, Apte.Zona)
                Else
                    If UCase(Asiento) = "(AUTO)" Then
                        Asiento = SumarTotal("DOCUMENTO", Emp)
                    Else
                        Asiento = Format(Val(Asiento), "000000")
                    End If
                End If

                'ApuntesCero
                'Por regla general, no se graban apuntes con importe 0
                'salvo que el parametro general ApuntesCero = 1.
                If Not (Not IsAux(Apte.Cuenta, DatosDir, Empresa) And cCDbl(Apte.Importe) = 0) Then
                    If Apuntes0 <> "1" And cCDbl(Apte.Importe) = 0 Then GrabaCuenta = False Else GrabaCuenta = True
                    If GrabaCuenta Then
                        NsfExtra.AddNew()
                        NsfExtra.KField(1) = Fecha
                        ' The month is characters 4 and 5 of dd/MM/yy, so 15/03/24 gives 3; it
                        ' picks the plan slot for journals other than A, B and C.
                        Mes = Mid(Fecha, 4, 2)
                        NsfExtra.KField(2) = Apte.Cuenta 'Dato desde el cliente
                        NsfExtra.KField(3) = Asiento
                        NsfExtra.KField(4) = Apte.Descripcion
                        NsfExtra.KField(5) = Apte.Tipo
                        Importe = cCDbl(Apte.Importe)
                        ' Credits are negated before conversion, so field 13 and the amount passed
                        ' to CalcularMoneda carry the credit as a negative value.
                        If Apte.Tipo = "2" Then
                            Importe = -Importe
                            Acumuladas(1) += Importe
                        Else
                            Acumuladas(0) += Importe
                        End If
                        CalcularMoneda(Importe, f52, f53) 'Moneda General y Moneda Particular.
                        NsfExtra.KField(6) = f52
                        NsfExtra.KField(7) = Apte.Punteo
                        Dim DiarioChar As String = Apte.Diario ' Texto como A, B, C
                        ' The journal must be 1 to 9, A to C or a to c, and is stored upper-cased;
                        ' anything else is stored as 1. These are string comparisons, so a longer
                        ' value such as 10 also passes the first test.
                        If (DiarioChar >= "1" AndAlso DiarioChar <= "9") _
                        OrElse (DiarioChar >= "A" AndAlso DiarioChar <= "C") _
                        OrElse (DiarioChar >= "a" AndAlso DiarioChar <= "c") Then
                            NsfExtra.KField(8) = UCase(Apte.Diario)
                        Else
                            NsfExtra.KField(8) = "1"
                        End If
                        NsfExtra.KField(9) = CStr(Cambio)
                        NsfExtra.KField(10) = CStr(f53) 'Moneda Partcular
                        NsfExtra.KField(11) = "0"
                        NsfExtra.KField(12) = "1"
                        NsfExtra.KField(13) = CStr(Importe)
                        ' A blank channel is stored as 000.
                        If Trim(Apte.Canal) = "" Then
                            NsfExtra.KField(14) = "000"
                        Else
                            NsfExtra.KField(14) = Apte.Canal
                        End If
                        NsfExtra.KField(15) = Right(Usuario, 2)
                        NsfExtra.KField(26) = Usuario
                        NsfExtra.KField(16) = Apte.Notas
                        NsfExtra.KField(20) = Format(Now, "dd/MM/yy")
                        NsfExtra.KField(22) = Apte.Referencia

                        ' Hash and Origen may be Nothing; they are stored as empty strings then.
                        If IsNothing(Apte.Hash) Then
                            NsfExtra.KField(98) = ""
                        Else
                            NsfExtra.KField(98) = Apte.Hash
                        End If
                        If IsNothing(Apte.Origen) Then
                            NsfExtra.KField(24) = ""
                        Else
                            NsfExtra.KField(24) = Apte.Origen
                        End If

                        ' Audit line: account, description padded to 35 characters, and the amount
                        ' right-aligned in 12.
                        SB1.Append(Apte.Cuenta & " " & Apte.Descripcion.PadRight(35) & Apte.Importe.ToString.PadLeft(12) & vbCrLf)

                        ' A movement on an unknown account creates it untitled at level 0. The
                        ' seek is repeated so that field 6, read below, comes from that account.
                        NsfPlan.SeekKey(Apte.Cuenta)
                        If NsfPlan.BookMark < 1 Then
                            NsfPlan.AddNew()
                            NsfPlan.KField(1) = Apte.Cuenta
                            NsfPlan.KField(2) = "Cuenta sin Titulo"
                            NsfPlan.KField(3) = "0"
                            NsfPlan.Update()
                            NsfPlan.SeekKey(Apte.Cuenta)
                        End If


                        ' Only accounts of groups 6 and 7 can take analytics when ModuloElectricas
                        ' is 1.
                        Dim EsGA As Boolean = (Apte.Cuenta.StartsWith("6") OrElse Apte.Cuenta.StartsWith("7"))
                        Dim EsAnali As Boolean = False
                        If ControlAnali Then
                            If EsGA AndAlso AptesAnali.Count > 0 Then
                                For Each ap As AnaliticaClass In AptesAnali
                                    If ap.CuentaContable = Apte.Cuenta Then
                                        EsAnali = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' Without ModuloElectricas, a movement is analytic-flagged when PLANC
                        ' field 6 is 1. With it, the account must be group 6 or 7 and either
                        ' flagged or named by an analytic line. A flagged movement gets the next
                        ' CONTADORANALITICA value in EXTRA field 18 and is kept with its bookmark
                        ' for the analytic pass.
                        If (Not ControlAnali AndAlso NsfPlan.KField(6) = "1") OrElse (ControlAnali AndAlso EsGA AndAlso (NsfPlan.KField(6) = "1" OrElse EsAnali)) Then
                            Dim Cta As String = SumarTotal("CONTADORANALITICA", Emp)
                            NsfExtra.KField(18) = Cta
                            Dim AC As New AnaliControl
                            AC.Cuenta = Apte.Cuenta
                            AC.Control = Cta
                            ' GRD used for matching. With ModuloElectricas it is the movement's
                            ' position in Aptes, where skipped movements count too. Otherwise it
                            ' is the running count of flagged movements, so the n-th flagged
                            ' movement pairs with analytic lines of GRD n.
                            AC.GRD = If(ControlAnali, CStr(MovAsiento), CStr(Numero))
                            Numero = Numero + 1
                            ' The bookmark is read after Update, so it points to the saved record
                            ' that the analytic pass copies from.
                            NsfExtra.Update()
                            AC.BookMark = NsfExtra.BookMark
                            ExtraPend.Add(AC)
                        Else
                            NsfExtra.KField(18) = ""
                            NsfExtra.Update()
                        End If


                        ' Adds the converted amount into the plan slot for its journal or month,
                        ' and into each parent account the level digits define.
                        UpdatePlan(NsfPlan, Apte.Cuenta, f52, Apte.Tipo, Apte.Diario, Mes)

                        ' A scan is copied as a PDF named date + entry + account under
                        ' DatosDir\Empresa; KillAsiento deletes files by that same name. If the
                        ' stored path is missing, UploadDir plus the file name is tried, and if
                        ' neither exists nothing is copied.
                        If Apte.Scan <> "" Then
                            Dim ss As String = Apte.Scan
                            If Not File.Exists(ss) Then ss = UploadDir & Path.GetFileName(Apte.Scan)
                            If File.Exists(ss) Then
                                If Not Directory.Exists(DatosDir & Empresa) Then Directory.CreateDirectory(DatosDir & Empresa)
                                FileCopy(ss, DatosDir & Empresa & "\" & CFECHA(NsfExtra.KField(1)) & NsfExtra.KField(3) & NsfExtra.KField(2) & ".pdf")
                            End If
                        End If
                    End If
                End If
                ' Counts every movement, written or skipped, which keeps the ModuloElectricas GRD
                ' positions aligned with Aptes.
                MovAsiento += 1
            Next

            If AptesIva.Count > 0 Then
                Try
                    For Each IVA As IvaClass In AptesIva
                        ' VAT lines with a zero base are skipped entirely.
                        If cCDbl(IVA.Base) <> 0 Then

                            NsfIva.AddNew()
                            NsfIva.KField(1) = IVA.CuentaClienteProveedor
                            ' A missing title or NIF is filled from DATOS fields 2 and 3. Without
                            ' a DATOS record, only the title is taken from PLANC.
                            If Trim(IVA.Titulo) = "" Or Trim(IVA.NIF) = "" Then
                                NsfDatos.SeekKey(IVA.CuentaClienteProveedor)
                                If NsfDatos.BookMark > 0 Then
                                    If IVA.Titulo = "" Then IVA.Titulo = NsfDatos.KField(2)
                                    If IVA.NIF = "" Then IVA.NIF = NsfDatos.KField(3)
                                Else
                                    If IVA.Titulo = "" Then
                                        NsfPlan.SeekKey(IVA.CuentaClienteProveedor)
                                        If NsfPlan.BookMark > 0 Then IVA.Titulo = NsfPlan.KField(2)
                                    End If
                                End If
                            End If
                            NsfIva.KField(2) = IVA.Titulo
                            NsfIva.KField(3) = IVA.NIF
                            NsfIva.KField(5) = IVA.Factura
                            Dim TipoIVA1 As New TipoIva
                            ' GetTipoIva turns the code into the rate, surcharge and type stored
                            ' in fields 13, 14 and 7.
                            TipoIVA1 = GetTipoIva(IVA.TipoIva, ConfigDir, Empresa, DatosDir)

                            Dim Imp1 As Double = cCDbl(IVA.Base)
                            Dim Imp2 As Double = cCDbl(IVA.Total)
                            Dim IVA1 As Double
                            Dim IVA2 As Double
                            Dim Total1 As Double
                            Dim Diferencia As Double
                            If Imp1 = 0 Then
                                IVA1 = RoundD(Imp2 - Imp2 / (1 + cCDbl(TipoIVA1.Iva) * 0.01), 2) ' Calcular hacia atrás
                                IVA2 = RoundD(Imp2 - Imp2 / (1 + cCDbl(TipoIVA1.Recargo) * 0.01), 2)
                                Imp1 = RoundD(Imp2 - (IVA1 + IVA2), 2)
                            Else
                                ' Forward calculation from the base: base 100, VAT 21 and
                                ' surcharge 0 give IVA1 21 and Total1 121. If a different total is
                                ' supplied, IVA1 absorbs the difference, so a total of 121.01
                                ' gives IVA1 21.01. With no total, 121 is stored.
                                IVA1 = RoundD(Imp1 * cCDbl(TipoIVA1.Iva) * 0.01, 2)
                                IVA2 = RoundD(Imp1 * cCDbl(TipoIVA1.Recargo) * 0.01, 2)
                                Total1 = RoundD(Imp1 + IVA1 + IVA2, 2)
                                If Imp2 <> 0 Then
                                    If Total1 <> Imp2 Then
                                        Diferencia = Total1 - Imp2
                                        IVA1 = Imp2 - (Imp1 + IVA2)
                                    End If
                                Else
                                    Imp2 = Total1
                                End If
                            End If


                            If Val(IVA.Prorata) = 0 Then
                                NsfIva.KField(16) = ""
                            Else
                                NsfIva.KField(16) = IVA.Prorata
                            End If
                            NsfIva.KField(6) = CStr(Imp1)
                            NsfIva.KField(7) = TipoIVA1.Tipo
                            NsfIva.KField(8) = Asiento
                            NsfIva.KField(9) = IVA.CuentaIVA
                            NsfIva.KField(10) = IVA.SRTC
                            NsfIva.KField(11) = IVA.FechaFactura
                            ' The order number is drawn from GetOrden for its SRTC when given as
                            ' 0, blank or (Auto).
                            If IVA.NumeroOrden = "0" Or IVA.NumeroOrden = "" Or IVA.NumeroOrden.Trim.ToUpper = "(AUTO)" Then
                                NsfIva.KField(12) = GetOrden(Empresa, IVA.SRTC, DatosDir)
                            Else
                                NsfIva.KField(12) = IVA.NumeroOrden
                            End If
                            NsfIva.KField(13) = TipoIVA1.Iva
                            NsfIva.KField(14) = TipoIVA1.Recargo
                            NsfIva.KField(15) = CStr(RoundD(Imp2, 2))
                            NsfIva.KField(16) = IVA.Prorata
                            NsfIva.KField(17) = CStr(RoundD(IVA1, 2))
                            NsfIva.KField(18) = CStr(RoundD(IVA2, 2))
                            NsfIva.KField(19) = ""
                            NsfIva.KField(21) = Fecha
                            NsfIva.KField(22) = IVA.Referencia
                            NsfIva.KField(24) = IVA.SerieFacturas
                            NsfIva.KField(25) = IVA.CLAVEOPERACION
                            NsfIva.KField(26) = IVA.FechaCobro
                            NsfIva.KField(27) = IVA.MedioCobro
                            NsfIva.KField(28) = IVA.DescripcionMedioCobro
                            ' A blank retention percentage and a blank net amount become 0 so that
                            ' the numeric conversions below succeed.
                            If IVA.PorcRetencion = "" Then IVA.PorcRetencion = "0"
                            If IVA.Liquido = "" Then IVA.Liquido = "0"
                            NsfIva.KField(29) = IVA.PorcRetencion ' Porcentaje de retencion
                            NsfIva.KField(30) = IVA.RegimenEspecial
                            ' When no net amount is given, it is the total minus base times
                            ' retention percent, rounded: total 121, base 100 and 15% give 121 -
                            ' 15 = 106.
                            If CDbl(IVA.Liquido) = 0 Then
                                Dim liq As Double = Imp2 - RoundD(Imp1 * cCDbl(IVA.PorcRetencion) * 0.01, 2)
                                NsfIva.KField(31) = liq.ToString()
                            Else
                                NsfIva.KField(31) = IVA.Liquido
                            End If
                            NsfIva.KField(34) = IVA.SII_DescripcionDocumento
                            NsfIva.KField(36) = IVA.SII_FacturaExtendida
                            NsfIva.KField(37) = IVA.SII_FacturaRectificativa_DUA
                            ' These three fields are set by name rather than by position.
                            NsfIva.Fields("Tipo Factura") = IVA.TipoFactura
                            NsfIva.Fields("Tipo gasto o ingreso") = IVA.TipoIng_Gast
                            NsfIva.Fields("fecha grabacion") = Date.Today.ToShortDateString

                            NsfIva.Update()
                        End If

                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                End Try
            End If
            If AptesCartera.Count > 0 Then
                Try
                    For Each Efec As CarteraClass In AptesCartera
                        ' Zero-amount portfolio rows are skipped, and a blank title is taken from
                        ' the account's PLANC title.
                        If cCDbl(Efec.Importe) <> 0 Then

                            NsfCartera.AddNew()
                            NsfCartera.KField(1) = Efec.FechaVencimiento
                            NsfCartera.KField(2) = Efec.Cuenta
                            If Efec.Titulo = "" Then
                                NsfPlan.SeekKey(Efec.Cuenta)
                                NsfCartera.KField(3) = NsfPlan.KField(2)
                            Else
                                NsfCartera.KField(3) = Efec.Titulo
                            End If
                            NsfCartera.KField(4) = Efec.Notas
                            NsfCartera.KField(5) = Efec.Cartera
                            NsfCartera.KField(6) = Efec.Importe
                            NsfCartera.KField(7) = Efec.Marca
                            NsfCartera.KField(8) = Fecha
                            NsfCartera.KField(9) = Asiento

                            NsfCartera.Update()
                        End If
                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                End Try
            End If
            If AptesAnali.Count > 0 Then
                Try
                    Dim Apunte As New AnaliticaClass
                    Dim TablaAnali As New AnaliControl
                    ' Every analytic line is tried against every pending flagged movement, and a
                    ' pair matches on posting account and GRD. Each match writes one analytic row
                    ' copied from the EXTRA movement (fields 1 to 22), with the analytic data set
                    ' on top.
                    For Each Apunte In AptesAnali
                        For Each TablaAnali In ExtraPend
                            If cCDbl(Apunte.Importe) <> 0 Then
                                ' A missing GRD is treated as 0, which matches the first flagged
                                ' movement.
                                If Apunte.GRD = Nothing Then Apunte.GRD = "0"
                                If Apunte.CuentaContable = TablaAnali.Cuenta And Apunte.GRD = TablaAnali.GRD Then
                                    If TablaAnali.BookMark > 0 Then
                                        NsfExtra.BookMark = TablaAnali.BookMark
                                        NsfAnali.AddNew()
                                        For Pos = 1 To 22
                                            NsfAnali.KField(Pos) = NsfExtra.KField(Pos)
                                        Next
                                        NsfAnali.KField(19) = Apunte.CuentaAnalitica
                                        If GetTotal("ModuloElectricas", DatosDir, Empresa) = "1" Then
                                            NsfAnali.KField(20) = Apunte.Ceco
                                            NsfAnali.KField(21) = Apunte.Coco
                                            NsfAnali.KField(22) = Apunte.Cini
                                        End If

                                        If Apunte.Descripción <> "" Then NsfAnali.KField(4) = Apunte.Descripción

                                        Dim ImporteAnali As Double
                                        ' The sign follows the movement's type: for type 2 the
                                        ' analytic amount is negated, as GA3 does for EXTRA
                                        ' amounts.
                                        Select Case NsfExtra.KField(5)
                                            Case "1"
                                                ImporteAnali = cCDbl(Apunte.Importe)
                                            Case "2"
                                                ImporteAnali = -cCDbl(Apunte.Importe)
                                        End Select

                                        CalcularMoneda(ImporteAnali, f52, f53) 'Moneda General y Moneda Particular.
                                        NsfAnali.KField(6) = f52
                                        NsfAnali.KField(10) = f53
                                        NsfAnali.KField(12) = "1"
                                        NsfAnali.KField(13) = CStr(ImporteAnali)

                                        NsfAnali.Update()

                                        ' Without ModuloElectricas the analytic amount is also
                                        ' accumulated in COSTO under the analytic account, using
                                        ' the movement's type, journal and month.
                                        If GetTotal("ModuloElectricas", DatosDir, Empresa) <> "1" Then
                                            UpdatePlan(NsfCosto, Apunte.CuentaAnalitica, f52, NsfExtra.KField(5), NsfExtra.KField(8), Mid(NsfExtra.KField(1), 4, 2))
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                Catch ex As Exception
                    If ControlAnali Then
                        Return "ERROR Analitica Electricas: " & ex.Message
                    End If
                End Try
            End If

            If AptesReten.Count <> 0 Then
                Try
                    For Each Apunte As RetencionesClass In AptesReten
                        Dim Ret01 As NSFile = NsfRet01
                        Ret01.AddNew()
                        ' Rows from a conta.sec @RET line (more than 10 values) are copied field
                        ' by field from Campos(1) on, then field 18 gets the date and field 7 the
                        ' entry number. Other rows are filled from named properties.
                        If Apunte.Campos.Count > 10 Then
                            For Pos = 1 To Apunte.Campos.Count - 1
                                Ret01.Fields(Pos) = Apunte.Campos(Pos)
                            Next
                            Ret01.Fields(18) = Fecha
                            Ret01.Fields(7) = Asiento
                        Else
                            Ret01.KField(1) = Apunte.CLIENTE_PROVEEDOR
                            Ret01.KField(2) = Apunte.NOMBRE
                            Ret01.KField(3) = Apunte.NIF
                            Ret01.KField(5) = Apunte.FACTURA_N
                            Ret01.KField(6) = Apunte.BASE
                            ' A blank key or subkey is looked up from the retention account.
                            If Apunte.CLAVE = "" Then
                                Ret01.KField(7) = GetClaveCuentaRetenciones(Apunte.CUENTA_RETENCION, DatosDir, Empresa)
                            Else
                                Ret01.KField(7) = Apunte.CLAVE
                            End If
                            Ret01.KField(8) = Apunte.ASIENTO_CONTABLE
                            Ret01.KField(9) = Apunte.CUENTA_RETENCION
                            Ret01.KField(11) = Apunte.FECHA_FACTURA
                            Ret01.KField(12) = GetordenRet(Empresa, DatosDir)
                            Ret01.KField(13) = Apunte.Porc_RETENCION
                            Ret01.KField(15) = ""
                            Ret01.KField(16) = Apunte.EJERCICIO_DEVENGO
                            Ret01.KField(21) = Fecha
                            Ret01.KField(24) = Apunte.SERIE_FACTURAS
                            If Trim(Apunte.SUBCLAVE) = "" Then
                                Ret01.KField(25) = GetSubclaveCuentaRetenciones(Apunte.CUENTA_RETENCION, DatosDir, Empresa)
                            Else
                                Ret01.KField(25) = Apunte.SUBCLAVE
                            End If
                            Ret01.KField(26) = Apunte.FECHA_COBRO_PAGO
                            Ret01.KField(29) = Apunte.RETENCION
                            ' A cadastral reference comes as two parts joined by a bar and is
                            ' stored swapped: A|B puts B in field 40 and A in field 41.
                            If Apunte.REFERENCIA_CATASTRAL <> "" Then
                                Dim Refe() As String = Split(Apunte.REFERENCIA_CATASTRAL, "|")
                                Ret01.KField(40) = Refe(1)
                                Ret01.KField(41) = Refe(0)
                            End If
                        End If
                        Ret01.Update()
                        ' Only the local alias is cleared; the shared handle stays open for the
                        ' next row.
                        Ret01 = Nothing
                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                End Try
            End If

        Catch ex As Exception
            Return "ERROR " & ex.Message
        End Try
        ' Reached only when no step returned early. The debit and credit sums are added to the
        ' running CARGOSA and ABONOSA totals.
        AddTotal("CARGOSA", Acumuladas(0))
        AddTotal("ABONOSA", Acumuladas(1))
        SB1.Append(vbCrLf)
        ' WriteAllText replaces the file's content, so the audit file holds only this entry.
        File.WriteAllText(DatosDir & "Audit" & comun & ".txt", SB1.ToString)
        ' With ENLACE set to 1, the entry is repeated in each company listed by HayEnlace. Each
        ' line is company~...~flag~flag. Flags 11 post everything, 10 everything except portfolio,
        ' 01 only portfolio, and any other pair nothing.
        If GlobalConfig("ENLACE", ConfigDir, User) = "1" Then
            ' The company fields are put back in Finally, so an error in a linked company
            ' leaves them on this one.
            Dim Empresa1 As String = Empresa
            Dim comun1 As String = comun
            Dim Extra2 As String = Extra1
            Dim Planc2 As String = Planc
            Dim Datos2 As String = Datos1
            Try
                Dim Conf As New Configuracion(ConfigDir, DatosDir, Empresa, "", "")
                Dim Contenido As String = Conf.HayEnlace("")
                Dim Cadenas() As String = Split(Contenido, vbCrLf)
                Dim Activo As String
                Dim Partes() As String
                Dim Coll As Collection
                For Ind As Integer = 0 To Cadenas.GetUpperBound(0)
                    Partes = Split(Cadenas(Ind), "~")
                    If Trim(Partes(0)) = "" Then Continue For
                    ' Slashes become backslashes, so the company is treated as a full path by
                    ' OpenTable and AddTotal.
                    Empresa = Partes(0).Replace("/", "\")
                    comun = GetComun(Empresa, "")
                    ' The path fields GA opens its own handles from are pointed at the linked
                    ' company.
                    Extra1 = DatosDir & "EXTRA" & comun & ".nsd"
                    Planc = DatosDir & "PLANC" & comun & ".nsd"
                    Datos1 = DatosDir & "DATOS" & comun & ".nsd"
                    Coll = New Collection
                    Activo = Partes(2) & Partes(3)
                    Select Case Activo
                        ' Linked companies are posted through GA rather than GA3, and its result
                        ' is not checked.
                        Case "11" : GA(Fecha, Asiento, Aptes, AptesIva, AptesCartera, AptesAnali, AptesReten)
                        Case "10" : GA(Fecha, Asiento, Aptes, AptesIva, Coll, AptesAnali, AptesReten)
                        Case "01" : GA(Fecha, Asiento, Coll, Coll, AptesCartera, Coll, Coll)
                    End Select
                Next
            Catch ex As Exception
                ' An error here returns only the message, without an ERROR prefix; the Finally
                ' block still restores the fields.
                Return ex.Message
            Finally
                Empresa = Empresa1
                comun = comun1
                Extra1 = Extra2
                Planc = Planc2
                Datos1 = Datos2
            End Try
        End If

        Return Asiento
    End Function

    ''' <summary>
    ''' Same posting steps as GA3, but with its own handles. DATOS, PLANC and EXTRA are opened from
    ''' Datos1, Planc and Extra1, and the VAT, portfolio, analytic and retention tables through
    ''' OpenTable for the current Empresa, each closed when done. That is what lets it run for a
    ''' linked company once those fields have been swapped.
    ''' </summary>
    Function GA(ByVal Fecha As String, ByVal Asiento As String, ByVal Aptes As Collection, ByVal AptesIva As Collection, ByVal AptesCartera As Collection, ByVal AptesAnali As Collection, ByVal AptesReten As Collection) As String
        Dim f52 As Double
        Dim f53 As Double

        ' An empty date means today, and dd/MM gets its year from RightYear for that month.
        If Fecha.Length = 0 Then Fecha = Format(Now, "dd/MM/yy")
        If Fecha.Length = 5 Then Fecha = Fecha & "/" & RightYear(DatosDir, Empresa, Fecha.Substring(3, 2))
        If Fecha.Length <> 8 Then
            If IsDate(Fecha) Then
                Fecha = Format(CDate(Fecha), "dd/MM/yy")
            Else
                ' Raised before the Try, so the caller gets the exception; this message has no
                ' ERROR prefix.
                Err.Raise(50555, , "Fecha erronea (" & Fecha & ")")
            End If

        End If
        ' Entries outside the company's current accounting year are refused before any table is
        ' opened.
        If Not IsRightYear(DatosDir, Empresa, Fecha) Then Err.Raise(50555, , "ERROR: Fecha de asiento no corresponde con el año actual de la contabilidad")
        Dim Pos As Integer
        Dim MovAsiento As Integer
        Dim Mes As Integer
        Dim Importe As Double
        Dim Cambio As Double = 0.006010121043837823
        Dim Numero As Integer = 0
        Dim ExtraPend As New Collection
        ' ApuntesCero decides whether zero-amount auxiliary movements are written.
        Dim Apuntes0 As String = Main1.GET_TOTAL("ApuntesCero", Emp)
        Dim ControlAnali As Boolean = (GetTotal("ModuloElectricas", DatosDir, Empresa) = "1")
        Dim GrabaCuenta As Boolean = True
        Dim SB1 As New System.Text.StringBuilder
        SB1.Append(vbCrLf)
        SB1.Append("Grabar asiento: " & Asiento & " Fecha: " & Fecha & " Usuario: " & Usuario & " Fecha grabado " & Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf)
        SB1.Append(">>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>" & vbCrLf)
        ' Debit and credit sums of the written movements, added to CARGOSA and ABONOSA after
        ' posting.
        Dim Acumuladas(1) As Double
        Dim NsfDatos As New NSFileControl4.NSFile("", "", False)
        Dim NsfPlan As New NSFileControl4.NSFile("", "", False)
        Dim NsfExtra As New NSFileControl4.NSFile("", "", False)

        ' These three tables are opened from the path fields; the other tables are opened by
        ' company name through OpenTable.
        NsfDatos.OpenFile(Datos1, TableDir)
        NsfPlan.OpenFile(Planc, TableDir)
        NsfExtra.OpenFile(Extra1, TableDir)
        Try
            MovAsiento = 0
            'Comprobar que las cuentas de entrada sean auxiliares
            For Each Apte As ApunteClass In Aptes
                ' *NIF accounts are resolved first, and a non-auxiliary account with a nonzero
                ' amount aborts the entry before any write.
                If Apte.Cuenta.StartsWith("*") Then Apte.Cuenta = BuscarCuentaDeNIF(Apte.Cuenta, NsfPlan, NsfDatos)
                If Not IsAux(Apte.Cuenta, DatosDir, Empresa) Then
                    ' The three open handles are closed before the early return.
                    If cCDbl(Apte.Importe) <> 0 Then
                        NsfPlan.CloseDB()
                        NsfExtra.CloseDB()
                        NsfDatos.CloseDB()
                        Return "ERROR Cuenta " & Apte.Cuenta & " no encaja con la longitud de cuentas auxiliares"
                    End If
                End If
            Next

            For Each ApteIva As IvaClass In AptesIva
                If ApteIva.CuentaClienteProveedor.StartsWith("*") Then ApteIva.CuentaClienteProveedor = BuscarCuentaDeNIF(ApteIva.CuentaClienteProveedor, NsfPlan, NsfDatos)
            Next
            For Each ApteEfect As CarteraClass In AptesCartera
                If ApteEfect.Cuenta.StartsWith("*") Then ApteEfect.Cuenta = BuscarCuentaDeNIF(ApteEfect.Cuenta, NsfPlan, NsfDatos)
            Next

            'Sumador por si el apunte cero de IVA esta en diferente asiento y sumar los apuntes.

            For Each Apte As ApunteClass In Aptes
                ' Same numbering as GA3. A movement numbered 12 inside an entry called 000010
                ' switches the entry to 000012 for itself and every later movement. (Auto) with a
                ' zone uses GetNextAstZoneSec, and without one the DOCUMENTO counter.
                If Val(Apte.Asto) > 0 And Val(Apte.Asto) <> Val(Asiento) Then
                    Asiento = Format(Val(Apte.Asto), "000000")

                ElseIf Apte.Zona > "" Then
                    If UCase(Asiento) = "(AUTO)" Then Asiento = GetNextAstZoneSec(NsfExtra, Apte.Zona)
                Else
                    If UCase(Asiento) = "(AUTO)" Then
                        Asiento = SumarTotal("DOCUMENTO", Emp)
                    Else
                        Asiento = Format(Val(Asiento), "000000")
                    End If
                End If

                'ApuntesCero
                'Por regla general, no se graban apuntes con importe 0
                'salvo que el parametro general ApuntesCero = 1.
                If Not (Not IsAux(Apte.Cuenta, DatosDir, Empresa) And cCDbl(Apte.Importe) = 0) Then
                    If Apuntes0 <> "1" And cCDbl(Apte.Importe) = 0 Then GrabaCuenta = False Else GrabaCuenta = True
                    If GrabaCuenta Then
                        NsfExtra.AddNew()
                        NsfExtra.KField(1) = Fecha
                        ' The month is taken from dd/MM/yy, so 28/02/24 gives 2.
                        Mes = Mid(Fecha, 4, 2)
                        NsfExtra.KField(2) = Apte.Cuenta 'Dato desde el cliente
                        NsfExtra.KField(3) = Asiento
                        NsfExtra.KField(4) = Apte.Descripcion
                        NsfExtra.KField(5) = Apte.Tipo
                        Importe = cCDbl(Apte.Importe)
                        ' A credit is stored negated and added negated to the credit sum.
                        If Apte.Tipo = "2" Then
                            Importe = -Importe
                            Acumuladas(1) += Importe
                        Else
                            Acumuladas(0) += Importe
                        End If
                        CalcularMoneda(Importe, f52, f53) 'Moneda General y Moneda Particular.
                        NsfExtra.KField(6) = f52
                        NsfExtra.KField(7) = Apte.Punteo
                        Dim DiarioChar As String = Apte.Diario ' Texto como A, B, C
                        ' Journals outside 1-9 and A-C, upper or lower case, are stored as 1.
                        If (DiarioChar >= "1" AndAlso DiarioChar <= "9") _
                        OrElse (DiarioChar >= "A" AndAlso DiarioChar <= "C") _
                        OrElse (DiarioChar >= "a" AndAlso DiarioChar <= "c") Then
                            NsfExtra.KField(8) = UCase(Apte.Diario)
                        Else
                            NsfExtra.KField(8) = "1"
                        End If
                        NsfExtra.KField(9) = CStr(Cambio)
                        NsfExtra.KField(10) = CStr(f53) 'Moneda Partcular
                        NsfExtra.KField(11) = "0"
                        NsfExtra.KField(12) = "1"
                        NsfExtra.KField(13) = CStr(Importe)
                        If Trim(Apte.Canal) = "" Then
                            NsfExtra.KField(14) = "000"
                        Else
                            NsfExtra.KField(14) = Apte.Canal
                        End If
                        NsfExtra.KField(15) = Right(Usuario, 2)
                        NsfExtra.KField(26) = Usuario
                        NsfExtra.KField(16) = Apte.Notas
                        NsfExtra.KField(20) = Format(Now, "dd/MM/yy")
                        NsfExtra.KField(22) = Apte.Referencia

                        If IsNothing(Apte.Hash) Then
                            NsfExtra.KField(98) = ""
                        Else
                            NsfExtra.KField(98) = Apte.Hash
                        End If
                        If IsNothing(Apte.Origen) Then
                            NsfExtra.KField(24) = ""
                        Else
                            NsfExtra.KField(24) = Apte.Origen
                        End If

                        SB1.Append(Apte.Cuenta & " " & Apte.Descripcion.PadRight(35) & Apte.Importe.ToString.PadLeft(12) & vbCrLf)

                        ' An unknown account is created as Cuenta sin Titulo at level 0 and sought
                        ' again, so field 6 is read from it.
                        NsfPlan.SeekKey(Apte.Cuenta)
                        If NsfPlan.BookMark < 1 Then
                            NsfPlan.AddNew()
                            NsfPlan.KField(1) = Apte.Cuenta
                            NsfPlan.KField(2) = "Cuenta sin Titulo"
                            NsfPlan.KField(3) = "0"
                            NsfPlan.Update()
                            NsfPlan.SeekKey(Apte.Cuenta)
                        End If


                        ' Groups 6 and 7 only, and used only when ModuloElectricas is 1.
                        Dim EsGA As Boolean = (Apte.Cuenta.StartsWith("6") OrElse Apte.Cuenta.StartsWith("7"))
                        Dim EsAnali As Boolean = False
                        If ControlAnali Then
                            If EsGA AndAlso AptesAnali.Count > 0 Then
                                For Each ap As AnaliticaClass In AptesAnali
                                    If ap.CuentaContable = Apte.Cuenta Then
                                        EsAnali = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' Flagged movements take the next CONTADORANALITICA into field 18 and
                        ' wait, with their bookmark, for the analytic pass.
                        If (Not ControlAnali AndAlso NsfPlan.KField(6) = "1") OrElse (ControlAnali AndAlso EsGA AndAlso (NsfPlan.KField(6) = "1" OrElse EsAnali)) Then
                            Dim Cta As String = SumarTotal("CONTADORANALITICA", Emp)
                            NsfExtra.KField(18) = Cta
                            Dim AC As New AnaliControl
                            AC.Cuenta = Apte.Cuenta
                            AC.Control = Cta
                            ' Same GRD rule as GA3: the position in Aptes with ModuloElectricas,
                            ' otherwise the count of flagged movements so far.
                            AC.GRD = If(ControlAnali, CStr(MovAsiento), CStr(Numero))
                            Numero = Numero + 1
                            NsfExtra.Update()
                            ' Read after Update, so the bookmark refers to the stored movement.
                            AC.BookMark = NsfExtra.BookMark
                            ExtraPend.Add(AC)
                        Else
                            NsfExtra.KField(18) = ""
                            NsfExtra.Update()
                            AuditFile("EXTRA UPDATE")
                        End If


                        ' Adds the converted amount into the account and its parent accounts, in
                        ' the slot for the journal or month.
                        UpdatePlan(NsfPlan, Apte.Cuenta, f52, Apte.Tipo, Apte.Diario, Mes)

                        ' The scan PDF is named date + entry + account, the name KillAsiento later
                        ' deletes.
                        If Apte.Scan <> "" Then
                            Dim ss As String = Apte.Scan
                            If Not File.Exists(ss) Then ss = UploadDir & Path.GetFileName(Apte.Scan)
                            If File.Exists(ss) Then
                                If Not Directory.Exists(DatosDir & Empresa) Then Directory.CreateDirectory(DatosDir & Empresa)
                                FileCopy(ss, DatosDir & Empresa & "\" & CFECHA(NsfExtra.KField(1)) & NsfExtra.KField(3) & NsfExtra.KField(2) & ".pdf")
                            End If
                        End If
                    End If
                End If
                ' Counts every movement, including skipped ones, for the GRD positions.
                MovAsiento += 1
            Next


            If AptesIva.Count > 0 Then
                Dim NsfIva1 As New NSFileControl4.NSFile("", "", False)     'Tabla IVA01
                ' The VAT table is opened only when there are VAT rows, and closed in Finally.
                OpenTable(NsfIva1, Empresa, "IVA01")
                Try
                    For Each IVA As IvaClass In AptesIva
                        ' A zero base skips the VAT line.
                        If cCDbl(IVA.Base) <> 0 Then

                            NsfIva1.AddNew()
                            NsfIva1.KField(1) = IVA.CuentaClienteProveedor
                            ' A blank title or NIF is completed from DATOS, or the title from
                            ' PLANC when DATOS has no record.
                            If Trim(IVA.Titulo) = "" Or Trim(IVA.NIF) = "" Then
                                NsfDatos.SeekKey(IVA.CuentaClienteProveedor)
                                If NsfDatos.BookMark > 0 Then
                                    If IVA.Titulo = "" Then IVA.Titulo = NsfDatos.KField(2)
                                    If IVA.NIF = "" Then IVA.NIF = NsfDatos.KField(3)
                                Else
                                    If IVA.Titulo = "" Then
                                        NsfPlan.SeekKey(IVA.CuentaClienteProveedor)
                                        If NsfPlan.BookMark > 0 Then IVA.Titulo = NsfPlan.KField(2)
                                    End If
                                End If
                            End If
                            NsfIva1.KField(2) = IVA.Titulo
                            NsfIva1.KField(3) = IVA.NIF
                            NsfIva1.KField(5) = IVA.Factura
                            Dim TipoIVA1 As New TipoIva
                            TipoIVA1 = GetTipoIva(IVA.TipoIva, ConfigDir, Empresa, DatosDir)

                            Dim Imp1 As Double = cCDbl(IVA.Base)
                            Dim Imp2 As Double = cCDbl(IVA.Total)
                            Dim IVA1 As Double
                            Dim IVA2 As Double
                            Dim Total1 As Double
                            Dim Diferencia As Double
                            If Imp1 = 0 Then
                                IVA1 = RoundD(Imp2 - Imp2 / (1 + cCDbl(TipoIVA1.Iva) * 0.01), 2) ' Calcular hacia atrás
                                IVA2 = RoundD(Imp2 - Imp2 / (1 + cCDbl(TipoIVA1.Recargo) * 0.01), 2)
                                Imp1 = RoundD(Imp2 - (IVA1 + IVA2), 2)
                            Else
                                ' Example with surcharge: base 200, VAT 10 and surcharge 1.4 give
                                ' IVA1 20, IVA2 2.8 and Total1 222.8. A supplied total of 222.9
                                ' would raise IVA1 to 20.1.
                                IVA1 = RoundD(Imp1 * cCDbl(TipoIVA1.Iva) * 0.01, 2)
                                IVA2 = RoundD(Imp1 * cCDbl(TipoIVA1.Recargo) * 0.01, 2)
                                Total1 = RoundD(Imp1 + IVA1 + IVA2, 2)
                                If Imp2 <> 0 Then
                                    If Total1 <> Imp2 Then
                                        Diferencia = Total1 - Imp2
                                        IVA1 = Imp2 - (Imp1 + IVA2)
                                    End If
                                Else
                                    Imp2 = Total1
                                End If
                            End If


                            If Val(IVA.Prorata) = 0 Then
                                NsfIva1.KField(16) = ""
                            Else
                                NsfIva1.KField(16) = IVA.Prorata
                            End If
                            NsfIva1.KField(6) = CStr(Imp1)
                            NsfIva1.KField(7) = TipoIVA1.Tipo
                            NsfIva1.KField(8) = Asiento
                            NsfIva1.KField(9) = IVA.CuentaIVA
                            NsfIva1.KField(10) = IVA.SRTC
                            NsfIva1.KField(11) = IVA.FechaFactura
                            ' 0, blank or (Auto) draws the next order number for the SRTC from
                            ' GetOrden.
                            If IVA.NumeroOrden = "0" OrElse IVA.NumeroOrden = "" OrElse IVA.NumeroOrden.Trim.ToUpper = "(AUTO)" Then
                                NsfIva1.KField(12) = GetOrden(Empresa, IVA.SRTC, DatosDir)
                            Else
                                NsfIva1.KField(12) = IVA.NumeroOrden
                            End If
                            NsfIva1.KField(13) = TipoIVA1.Iva
                            NsfIva1.KField(14) = TipoIVA1.Recargo
                            NsfIva1.KField(15) = CStr(RoundD(Imp2, 2))
                            NsfIva1.KField(16) = IVA.Prorata
                            NsfIva1.KField(17) = CStr(RoundD(IVA1, 2))
                            NsfIva1.KField(18) = CStr(RoundD(IVA2, 2))
                            NsfIva1.KField(19) = ""
                            NsfIva1.KField(21) = Fecha
                            NsfIva1.KField(22) = IVA.Referencia
                            NsfIva1.KField(24) = IVA.SerieFacturas
                            NsfIva1.KField(25) = IVA.CLAVEOPERACION
                            NsfIva1.KField(26) = IVA.FechaCobro
                            NsfIva1.KField(27) = IVA.MedioCobro
                            NsfIva1.KField(28) = IVA.DescripcionMedioCobro
                            If IVA.PorcRetencion = "" Then IVA.PorcRetencion = "0"
                            If IVA.Liquido = "" Then IVA.Liquido = "0"
                            NsfIva1.KField(29) = IVA.PorcRetencion ' Porcentaje de retencion
                            NsfIva1.KField(30) = IVA.RegimenEspecial
                            ' A net amount left at 0 is worked out as total minus retained base
                            ' percent, rounded to cents.
                            If CDbl(IVA.Liquido) = 0 Then
                                Dim liq As Double = Imp2 - RoundD(Imp1 * cCDbl(IVA.PorcRetencion) * 0.01, 2)
                                NsfIva1.KField(31) = liq.ToString()
                            Else
                                NsfIva1.KField(31) = IVA.Liquido
                            End If
                            NsfIva1.KField(34) = IVA.SII_DescripcionDocumento
                            NsfIva1.KField(36) = IVA.SII_FacturaExtendida
                            NsfIva1.KField(37) = IVA.SII_FacturaRectificativa_DUA
                            NsfIva1.Fields("Tipo Factura") = IVA.TipoFactura
                            NsfIva1.Fields("Tipo gasto o ingreso") = IVA.TipoIng_Gast
                            NsfIva1.Fields("fecha grabacion") = Date.Today.ToShortDateString

                            NsfIva1.Update()
                        End If

                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                Finally
                    NsfIva1.CloseDB()
                End Try
            End If
            If AptesCartera.Count > 0 Then
                Dim NsfCartera1 As New NSFileControl4.NSFile("", "", False)     'Tabla EFECT
                ' The portfolio table is opened only when there are portfolio rows.
                OpenTable(NsfCartera1, Empresa, "EFECT")
                Try
                    For Each Efec As CarteraClass In AptesCartera
                        If cCDbl(Efec.Importe) <> 0 Then

                            NsfCartera1.AddNew()
                            NsfCartera1.KField(1) = Efec.FechaVencimiento
                            NsfCartera1.KField(2) = Efec.Cuenta
                            ' A blank title falls back to the account's PLANC title.
                            If Efec.Titulo = "" Then
                                NsfPlan.SeekKey(Efec.Cuenta)
                                NsfCartera1.KField(3) = NsfPlan.KField(2)
                            Else
                                NsfCartera1.KField(3) = Efec.Titulo
                            End If
                            NsfCartera1.KField(4) = Efec.Notas
                            NsfCartera1.KField(5) = Efec.Cartera
                            NsfCartera1.KField(6) = Efec.Importe
                            NsfCartera1.KField(7) = Efec.Marca
                            NsfCartera1.KField(8) = Fecha
                            NsfCartera1.KField(9) = Asiento

                            NsfCartera1.Update()
                        End If
                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                Finally
                    NsfCartera1.CloseDB()
                End Try
            End If
            If AptesAnali.Count > 0 Then
                Dim NsfAnali1 As New NSFileControl4.NSFile("", "", False)     'Tabla ANALI o MELEC
                Dim NsfCosto1 As New NSFileControl4.NSFile("", "", False)     'Tabla COSTO
                ' The analytic table follows ModuloElectricas (MELEC when it is 1, ANALI
                ' otherwise), and COSTO is opened either way.
                OpenTable(NsfAnali1, Empresa, If(ControlAnali, "MELEC", "ANALI"))
                OpenTable(NsfCosto1, Empresa, "COSTO")
                Try
                    Dim Apunte As New AnaliticaClass
                    Dim TablaAnali As New AnaliControl
                    For Each Apunte In AptesAnali
                        For Each TablaAnali In ExtraPend
                            ' Zero-amount analytic lines produce no row.
                            If cCDbl(Apunte.Importe) <> 0 Then
                                If Apunte.GRD = Nothing Then Apunte.GRD = "0"
                                ' Unlike GA3, only fields 1 to 18 are copied from the movement,
                                ' and the bookmark test comes first.
                                If TablaAnali.BookMark > 0 AndAlso Apunte.CuentaContable = TablaAnali.Cuenta AndAlso Apunte.GRD = TablaAnali.GRD Then
                                    NsfExtra.BookMark = TablaAnali.BookMark
                                    NsfAnali1.AddNew()
                                    For Pos = 1 To 18
                                        NsfAnali1.KField(Pos) = NsfExtra.KField(Pos)
                                    Next
                                    NsfAnali1.KField(19) = Apunte.CuentaAnalitica
                                    If ControlAnali Then
                                        NsfAnali1.KField(20) = Apunte.Ceco
                                        NsfAnali1.KField(21) = Apunte.Coco
                                        NsfAnali1.KField(22) = Apunte.Cini
                                    End If

                                    If Apunte.Descripción <> "" Then NsfAnali1.KField(4) = Apunte.Descripción

                                    Dim ImporteAnali As Double
                                    ' Type 2 movements negate the analytic amount.
                                    Select Case NsfExtra.KField(5)
                                        Case "1"
                                            ImporteAnali = cCDbl(Apunte.Importe)
                                        Case "2"
                                            ImporteAnali = -cCDbl(Apunte.Importe)
                                    End Select

                                    CalcularMoneda(ImporteAnali, f52, f53) 'Moneda General y Moneda Particular.
                                    NsfAnali1.KField(6) = f52
                                    NsfAnali1.KField(10) = f53
                                    NsfAnali1.KField(12) = "1"
                                    NsfAnali1.KField(13) = CStr(ImporteAnali)

                                    NsfAnali1.Update()
                                    ' Without ModuloElectricas the analytic amount also goes into
                                    ' COSTO under the analytic account.
                                    If Not ControlAnali Then
                                        UpdatePlan(NsfCosto1, Apunte.CuentaAnalitica, f52, NsfExtra.KField(5), NsfExtra.KField(8), Mid(NsfExtra.KField(1), 4, 2))
                                    End If
                                End If
                            End If
                        Next
                    Next
                Catch ex As Exception
                    ' Errors are returned only when ModuloElectricas is 1.
                    If ControlAnali Then
                        Return "ERROR Analitica Electricas: " & ex.Message
                    End If
                Finally
                    NsfAnali1.CloseDB()
                    NsfCosto1.CloseDB()
                End Try
            End If

            If AptesReten.Count <> 0 Then
                Dim nsfRet01 As New NSFile("", "", False)
                OpenTable(nsfRet01, Empresa, "RET01")
                Try
                    For Each Apunte As RetencionesClass In AptesReten
                        Dim Ret01 As NSFile = nsfRet01
                        Ret01.AddNew()
                        ' Conta.sec @RET rows (more than 10 values) are copied by position, then
                        ' given the date and entry number.
                        If Apunte.Campos.Count > 10 Then
                            ' A *NIF account in the retention row is resolved before it is stored.
                            If Apunte.Campos(1).StartsWith("*") Then Apunte.Campos(1) = BuscarCuentaDeNIF(Apunte.Campos(1), NsfPlan, NsfDatos)
                            For Pos = 1 To Apunte.Campos.Count - 1
                                Ret01.Fields(Pos) = Apunte.Campos(Pos)
                            Next
                            Ret01.Fields(18) = Fecha
                            Ret01.Fields(7) = Asiento
                            ' When the positional copy leaves key field 7 blank, it is looked up
                            ' from the retention account in Campos(8). Field 25 is looked up the
                            ' same way when Campos(20) is blank.
                            If Ret01.KField(7) = "" Then
                                Ret01.KField(7) = GetClaveCuentaRetenciones(Apunte.Campos(8), DatosDir, Empresa)
                            End If
                            If Trim(Apunte.Campos(20)) = "" Then
                                Ret01.KField(25) = GetSubclaveCuentaRetenciones(Apunte.Campos(8), DatosDir, Empresa)
                            End If
                        Else
                            ' Named-property rows resolve *NIF accounts in CLIENTE_PROVEEDOR the
                            ' same way.
                            If Apunte.CLIENTE_PROVEEDOR.StartsWith("*") Then Apunte.CLIENTE_PROVEEDOR = BuscarCuentaDeNIF(Apunte.CLIENTE_PROVEEDOR, NsfPlan, NsfDatos)
                            Ret01.KField(1) = Apunte.CLIENTE_PROVEEDOR
                            Ret01.KField(2) = Apunte.NOMBRE
                            Ret01.KField(3) = Apunte.NIF
                            Ret01.KField(5) = Apunte.FACTURA_N
                            Ret01.KField(6) = Apunte.BASE
                            If Apunte.CLAVE = "" Then
                                Ret01.KField(7) = GetClaveCuentaRetenciones(Apunte.CUENTA_RETENCION, DatosDir, Empresa)
                            Else
                                Ret01.KField(7) = Apunte.CLAVE
                            End If
                            Ret01.KField(8) = Apunte.ASIENTO_CONTABLE
                            Ret01.KField(9) = Apunte.CUENTA_RETENCION
                            Ret01.KField(11) = Apunte.FECHA_FACTURA
                            Ret01.KField(12) = GetordenRet(Empresa, DatosDir)
                            Ret01.KField(13) = Apunte.Porc_RETENCION
                            Ret01.KField(15) = ""
                            Ret01.KField(16) = Apunte.EJERCICIO_DEVENGO
                            Ret01.KField(21) = Fecha
                            Ret01.KField(24) = Apunte.SERIE_FACTURAS
                            If Trim(Apunte.SUBCLAVE) = "" Then
                                Ret01.KField(25) = GetSubclaveCuentaRetenciones(Apunte.CUENTA_RETENCION, DatosDir, Empresa)
                            Else
                                Ret01.KField(25) = Apunte.SUBCLAVE
                            End If
                            Dim ClaveSubclave As String = GetSubclavesRetenciones(Apunte.CLAVE)
                            Ret01.KField(26) = Apunte.FECHA_COBRO_PAGO
                            Ret01.KField(29) = Apunte.RETENCION
                            ' A bar-joined cadastral reference is stored swapped, so X|Y puts Y in
                            ' field 40 and X in field 41.
                            If Apunte.REFERENCIA_CATASTRAL <> "" Then
                                Dim Refe() As String = Split(Apunte.REFERENCIA_CATASTRAL, "|")
                                Ret01.KField(40) = Refe(1)
                                Ret01.KField(41) = Refe(0)
                            End If
                        End If
                        Ret01.Update()
                        ' Only the local alias is cleared; nsfRet01 is closed in Finally.
                        Ret01 = Nothing
                    Next
                Catch ex As Exception
                    Return "ERROR " & ex.Message
                Finally
                    nsfRet01.CloseDB()
                End Try
            End If

        Catch ex As Exception
            ' Any failure in the posting steps returns ERROR text; the three main handles are
            ' closed in Finally.
            Return "ERROR " & ex.Message
        Finally
            NsfPlan.CloseDB()
            NsfExtra.CloseDB()
            NsfDatos.CloseDB()
        End Try
        ' Totals are updated only after every step succeeded.
        AddTotal("CARGOSA", Acumuladas(0))
        AddTotal("ABONOSA", Acumuladas(1))
        SB1.Append(vbCrLf)
        ' The audit file is replaced with this entry's lines.
        File.WriteAllText(DatosDir & "Audit" & comun & ".txt", SB1.ToString)
        ' Linked companies repeat the entry according to their two flags: 11 all rows, 10 all but
        ' portfolio, 01 portfolio only.
        If GlobalConfig("ENLACE", ConfigDir, User) = "1" Then
            ' The company fields are put back in Finally, so an error in a linked company
            ' leaves them on this one.
            Dim Empresa1 As String = Empresa
            Dim comun1 As String = comun
            Dim Extra2 As String = Extra1
            Dim Planc2 As String = Planc
            Dim Datos2 As String = Datos1
            Try
                Dim Conf As New Configuracion(ConfigDir, DatosDir, Empresa, "", "")
                Dim Contenido As String = Conf.HayEnlace("")
                Dim Cadenas() As String = Split(Contenido, vbCrLf)
                Dim Activo As String
                Dim Partes() As String
                Dim Coll As Collection
                For Ind As Integer = 0 To Cadenas.GetUpperBound(0)
                    Partes = Split(Cadenas(Ind), "~")
                    If Trim(Partes(0)) = "" Then Continue For
                    ' A company given with slashes is turned into a backslash path, which marks it
                    ' as a full path.
                    Empresa = Partes(0).Replace("/", "\")
                    comun = GetComun(Empresa, "")
                    ' GA's own handles for the nested call are opened from these swapped paths.
                    Extra1 = DatosDir & "EXTRA" & comun & ".nsd"
                    Planc = DatosDir & "PLANC" & comun & ".nsd"
                    Datos1 = DatosDir & "DATOS" & comun & ".nsd"
                    Coll = New Collection
                    ' The third and fourth parts of the link line form the two-character selector.
                    Activo = Partes(2) & Partes(3)
                    Select Case Activo
                        ' The nested GA builds its link list from the linked company now held in
                        ' Empresa, and restores its own saved fields when it ends.
                        Case "11" : GA(Fecha, Asiento, Aptes, AptesIva, AptesCartera, AptesAnali, AptesReten)
                        Case "10" : GA(Fecha, Asiento, Aptes, AptesIva, Coll, AptesAnali, AptesReten)
                        Case "01" : GA(Fecha, Asiento, Coll, Coll, AptesCartera, Coll, Coll)
                    End Select
                Next
            Catch ex As Exception
                ' Only the message is returned; the company fields are still put back in Finally.
                Return ex.Message
            Finally
                Empresa = Empresa1
                comun = comun1
                Extra1 = Extra2
                Planc = Planc2
                Datos1 = Datos2
                NsfPlan.CloseDB()
                NsfExtra.CloseDB()
                NsfDatos.CloseDB()
            End Try
        End If

        Return Asiento
    End Function
#End Region


    ''' <summary>
    ''' Adds Valor to a stored total by reading the current value and writing back the sum; CARGOSA
    ''' 1000 plus 250, for example, stores 1250. KillAsiento passes negated sums to take an entry
    ''' back out.
    ''' </summary>
    Public Function AddTotal(ByVal Clave As String, ByVal Valor As Double) As String
        Dim Actual As Double = GetTotal(Clave, DatosDir, Empresa)
        ' The sum goes back to the company it was read from, a linked one included.
        Return PutTotal1(Clave, CStr(Actual + Valor), If(Empresa.Contains("\"), Empresa, DatosDir & Empresa & ".nst"))
    End Function


    ''' <summary>
    ''' Next entry number inside a zone. Entries whose number starts with the zone are filtered and
    ''' the last one is read. Zone 03 with no entries yet gives 030001, and a last entry of 030007
    ''' gives 030008. A zone that isn't numeric makes CInt raise, and the filter stays on the handle
    ''' passed in.
    ''' </summary>
    Function GetNextAstZoneSec(ByVal Extra As NSFileControl4.NSFile, ByVal Zone As String) As String
        Extra.Filter("ASIENTO LIKE " & Zone & "*")
        Extra.MoveLast()
        If Extra.RecordCount = 0 Then
            Return Format(CInt(Zone), "00") & "0001"
        Else
            Return Format(CInt(Val(Extra.KField(3)) + 1), "000000")
        End If
    End Function
#Region "Una entrada sin grabar"

    ''' <summary>
    ''' Removes one entry, by date and number, from a company. Every EXTRA movement is subtracted
    ''' from PLANC, and its analytic rows from COSTO. Then the entry's EXTRA, analytic, VAT and
    ''' portfolio rows are deleted, CARGOSA and ABONOSA are reduced, the audit file is rewritten and
    ''' the scan PDFs are removed. Returns an empty string, or an ERROR text when nothing matched or
    ''' a step failed.
    ''' </summary>
    Function KillAsiento(ByVal Empresa As String, ByVal Fecha As String, ByVal Asiento As String) As String
        '  Actualiza Extra, Plan, Iva01, Efect

        Dim Borrado As Boolean
        Dim Mov As String
        Dim Acumuladas(1) As Double
        Dim NSFExtra As New NSFileControl4.NSFile("", "", False)
        Dim NSFPlan As New NSFileControl4.NSFile("", "", False)
        Dim NSFAnali As New NSFileControl4.NSFile("", "", False)
        Dim NSFCosto As New NSFileControl4.NSFile("", "", False)
        Dim NSFIva As New NSFileControl4.NSFile("", "", False)
        Dim NSFEfect As New NSFileControl4.NSFile("", "", False)
        Dim Audit As New System.Text.StringBuilder
        Dim Pdfs As New List(Of String)
        ' Audit header naming the entry, the user and when it was deleted.
        Audit.Append("Anular asiento: " & Asiento & " Fecha: " & Fecha & " Usuario: " & Usuario & " Fecha borrado " & Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf)
        Audit.Append("==========================================================================================" & vbCrLf)
        Try
            OpenTable(NSFExtra, Empresa, "Extra")
            OpenTable(NSFPlan, Empresa, "PLANC")
            ' Inside this function Empresa is the parameter, which hides the field. AddTotal still
            ' works on the field, which is why the linked loop below sets Me.Empresa.
            Dim ControlAnali As Boolean = (GetTotal("ModuloElectricas", DatosDir, Empresa) = "1")
            OpenTable(NSFAnali, Empresa, If(ControlAnali, "MELEC", "Anali"))
            OpenTable(NSFCosto, Empresa, "Costo")

            ' Every movement of the entry, matched on date and number as stored, for example
            ' 15/03/24 and 000057.
            NSFExtra.Filter("Fecha = " & Fecha & " AND Asiento = " & Asiento)
            NSFExtra.MoveFirst()
            ' Borrado records whether any table held rows for the entry; if none did, an error
            ' message is returned at the end.
            If NSFExtra.RecordCount > 0 Then
                Borrado = True
            End If
            Do While Not NSFExtra.Eof
                ' Account codes are kept so the PDF names, formed by GA as date + entry + account,
                ' can be rebuilt.
                Pdfs.Add(NSFExtra.KField(2))
                Audit.Append(NSFExtra.KField(2) & " " & NSFExtra.KField(4) & Main1.NSFormat(NSMenus.Vav(NSFExtra.KField(6)), "###,###,##0.00").PadLeft(12) & vbCrLf)
                Mov = NSFExtra.KField(5)
                If Mov = "2" Then
                    Acumuladas(1) += NSFExtra.KField(6)
                Else
                    Acumuladas(0) += NSFExtra.KField(6)
                End If
                ' Mirrors GA's plan update with the amount negated. Field 6 holds the converted
                ' amount GA added, and the stored type, journal and month pick the same slots and
                ' parent accounts.
                UpdatePlan(NSFPlan, NSFExtra.KField(2), -NSFExtra.KField(6), NSFExtra.KField(5), NSFExtra.KField(8), Val(Mid(NSFExtra.KField(1), 4, 2)))

                ' Actualizar los movimientos del plan de analitica...
                If Val(NSFExtra.KField(18)) <> 0 Then
                    NSFAnali.Filter("Analitica = " & NSFExtra.KField(18))
                    NSFAnali.MoveFirst()
                    Do While Not NSFAnali.Eof
                        If Not ControlAnali Then
                            UpdatePlan(NSFCosto, NSFAnali.KField(19), -NSFAnali.KField(6), NSFAnali.KField(5), NSFAnali.KField(8), Val(Mid(NSFAnali.KField(1), 4, 2)))
                        End If
                        NSFAnali.MoveNext(True)
                    Loop
                End If
                NSFExtra.MoveNext(True)
            Loop
            ' Delete(-1) is applied to the filtered EXTRA set only after the loop, once every plan
            ' update has been made.
            NSFExtra.Delete(-1)
            NSFExtra.CloseDB()
            ' Analytic rows of the entry are then deleted by date and number.
            NSFAnali.Filter("Fecha = " & Fecha & " AND Asiento = " & Asiento)
            If NSFAnali.RecordCount > 0 Then
                Borrado = True
                NSFAnali.Delete(-1)
            End If
            OpenTable(NSFIva, Empresa, "IVA01")
            With NSFIva
                ' The entry number sits in key field 8 of IVA01 and key field 9 of EFECT, the same
                ' positions GA writes Asiento into. Each field's name is looked up for the filter.
                .Filter("FECHA CONTABLE = " & Fecha & " AND " & .FieldName(.GetKeyField(8)) & " = " & Asiento)
                If .RecordCount > 0 Then
                    Borrado = True
                    .Delete(-1)
                End If
            End With

            OpenTable(NSFEfect, Empresa, "EFECT")
            With NSFEfect
                .Filter("FECHA CONTABLE = " & Fecha & " AND " & .FieldName(.GetKeyField(9)) & " = " & Asiento)
                If .RecordCount > 0 Then
                    Borrado = True
                    .Delete(-1)
                End If
            End With

            NSFExtra.CloseDB()
            NSFPlan.CloseDB()
            NSFAnali.CloseDB()
            NSFCosto.CloseDB()
            NSFIva.CloseDB()
            NSFEfect.CloseDB()

            Audit.Append(vbCrLf)
            ' Negated sums take this entry back out of CARGOSA and ABONOSA for the company held in
            ' the field.
            AddTotal("CARGOSA", -Acumuladas(0))
            AddTotal("ABONOSA", -Acumuladas(1))
            ' Replaces the audit file with this deletion's lines only.
            File.WriteAllText(DatosDir & "Audit" & comun & ".txt", Audit.ToString)
            ' PDF names repeat GA's pattern; errors while deleting them are swallowed, so the
            ' deletion still succeeds.
            Dim F As String = CFECHA(Fecha)
            Try
                For Each Pdf As String In Pdfs
                    Dim Fich As String = DatosDir & Empresa & "\" & F & Asiento & Pdf & ".pdf"
                    If File.Exists(Fich) Then File.Delete(Fich)
                Next
            Catch ex As Exception

            End Try
            ' With ENLACE set to 1, the function calls itself once per linked company, and the
            ' results of those calls are not checked.
            If GlobalConfig("ENLACE", ConfigDir, User) = "1" Then
                ' The field Empresa, which AddTotal writes to, follows each linked company and
                ' is put back in Finally.
                Dim Empresa1 As String = Me.Empresa
                Dim comun1 As String = comun
                Dim Extra2 As String = Extra1
                Dim Planc2 As String = Planc
                Dim Datos2 As String = Datos1
                Try
                    Dim Conf As New Configuracion(ConfigDir, DatosDir, Empresa, "", "")
                    Dim Contenido As String = Conf.HayEnlace("")
                    Dim Cadenas() As String = Split(Contenido, vbCrLf)
                    Dim Partes() As String
                    For Ind As Integer = 0 To Cadenas.GetUpperBound(0)
                        Partes = Split(Cadenas(Ind), "~")
                        If Trim(Partes(0)) = "" Then Continue For
                        ' The field is pointed at the linked company so that AddTotal inside the
                        ' nested call writes to that company.
                        Me.Empresa = Partes(0).Replace("/", "\")
                        KillAsiento(Me.Empresa, Fecha, Asiento)
                    Next
                Catch ex As Exception
                    Return ex.Message
                Finally
                    Me.Empresa = Empresa1
                    comun = comun1
                    Extra1 = Extra2
                    Planc = Planc2
                    Datos1 = Datos2
                    NSFExtra.CloseDB()
                    NSFPlan.CloseDB()
                    NSFAnali.CloseDB()
                    NSFCosto.CloseDB()
                    NSFIva.CloseDB()
                    NSFEfect.CloseDB()
                End Try
            End If
        Catch ex As Exception
            Return "ERROR:" & ex.Message & " Fecha: " & Fecha & " Asiento: " & Asiento
        Finally
            NSFExtra.CloseDB()
            NSFPlan.CloseDB()
            NSFAnali.CloseDB()
            NSFCosto.CloseDB()
            NSFIva.CloseDB()
            NSFEfect.CloseDB()
        End Try

        ' An empty string means at least one table had rows for the entry.
        If Not Borrado Then
            Return "ERROR: El Asiento no existe Fecha: " & Fecha & " Asiento: " & Asiento
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' With ENLACE set to 1, makes sure the account exists in every linked company whose second
    ''' link part is 1. A missing level-0 account is added with the given title, and an existing one
    ''' is left unchanged. Returns an empty string or the exception message.
    ''' </summary>
    Public Function GrabaCuentaEnlazada(ByVal Lacuenta As String, ByVal Eltitulo As String) As String
        If GlobalConfig("ENLACE", ConfigDir, User) = "1" Then
            Dim NSFPlan As New NSFileControl4.NSFile("", "", False)
            Try

                Dim Conf As New Configuracion(ConfigDir, DatosDir, Empresa, "", "")
                Dim Contenido As String = Conf.HayEnlace("")
                Dim Cadenas() As String = Split(Contenido, vbCrLf)
                Dim Empresa1 As String = ""
                Dim Partes() As String
                Dim DatosDirOtraEmp As String
                For Ind As Integer = 0 To Cadenas.GetUpperBound(0)
                    Partes = Split(Cadenas(Ind), "~")
                    ' The second part must evaluate to 1; other linked companies are skipped.
                    If Trim(Partes(0)) <> "" AndAlso Val(Partes(1)) = 1 Then
                        Empresa1 = Partes(0).Replace("/", "\")
                        DatosDirOtraEmp = GetComun(Empresa1, "")

                        OpenTable(NSFPlan, Empresa1, "Planc")
                        ' The filter is built by concatenation, for example Cuenta =43000001 and
                        ' nivel =0.
                        NSFPlan.Filter("Cuenta =" & Lacuenta & " and nivel =0")
                        NSFPlan.MoveFirst()

                        If NSFPlan.RecordCount = 0 Then
                            NSFPlan.AddNew()
                            NSFPlan.KField(1) = Lacuenta
                            NSFPlan.KField(2) = Eltitulo
                            NSFPlan.KField(3) = "0"
                            NSFPlan.Update()
                        End If
                        NSFPlan.CloseDB()
                    End If
                Next

                Return ""
            Catch ex As Exception
                Return ex.Message
            Finally
                NSFPlan.CloseDB()
            End Try
        Else
            Return ""
        End If
    End Function

#End Region

#Region "Actualiza archivo PLAN"

    ''' <summary>
    ''' Adds (Sumar True) or subtracts the current record of Extra into Plan. PLANC is keyed by the
    ''' record's field 2 and COSTO by its field 19, the analytic account in analytic rows. The
    ''' amount is field 6, and type, journal and month come from fields 5 and 8 and the date.
    ''' Nothing happens without a current record or for other tables.
    ''' </summary>
    Sub UpdatePlan(ByVal Extra As NSFileControl4.NSFile, ByVal Plan As NSFileControl4.NSFile, ByVal Sumar As Boolean)

        With Extra
            If .BookMark > 0 Then
                Dim S As Integer = 1
                If Not Sumar Then S = -1
                Select Case UCase(Plan.TableName)
                    Case "PLANC"
                        UpdatePlan(Plan, .KField(2), S * .KField(6), .KField(5), .KField(8), Mid(.KField(1), 4, 2))
                    Case "COSTO"
                        UpdatePlan(Plan, .KField(19), S * .KField(6), .KField(5), .KField(8), Mid(.KField(1), 4, 2))
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adds an amount to an account and its parents: into field 12 for type 1 and field 13
    ''' otherwise, in the slot chosen by journal (A 0, B 13, C 14, else the month 1 to 12). A
    ''' missing account is created untitled, and error 50110 is raised if CrearCuenta replies with
    ''' ERROR.
    ''' </summary>
    Sub UpdatePlan(ByVal Plan As NSFileControl4.NSFile, ByVal Cuenta As String, ByVal Importe As Double, ByVal Tipo As String, ByVal Diario As String, ByVal Mes As Integer)
        Plan.SeekKey(Cuenta)
        If Plan.BookMark = 0 Then
            If AlriRia.Plan.CrearCuenta(Plan, Cuenta, "Cuenta sin Titulo", "0").StartsWith("ERROR") Then
                Err.Raise(50110, , "Cuenta " & Cuenta & " No es una cuenta válida")
            End If
        End If

        Dim Niv, Pos As Integer
        If Tipo = "1" Then
            Pos = 12
        Else
            Pos = 13
        End If
        Dim P, Lon As Integer
        Dim Cta As String
        Select Case Diario
            Case "A" : P = 0
            Case "B" : P = 13
            Case "C" : P = 14
            Case Else : P = Mes
        End Select
        ' AddToKField adds Importe into slot P of field Pos on the record the seek above found.
        Plan.AddToKField(Pos, Importe, P)

        Select Case UCase(Plan.TableName)
            Case "PLANC"
                ' PLANC levels come from the NIVEL total, and COSTO levels from the first three
                ' characters of NivelesCosto.
                Niveles = GetTotal("NIVEL", DatosDir, Empresa).Trim
            Case "COSTO"
                Niveles = Left(GetTotal("NivelesCosto", DatosDir, Empresa).Trim, 3)
        End Select

        ' Each nonzero digit is a prefix length. With NIVEL 1234 and account 43000012, the amount
        ' also goes to 4, 43, 430 and 4300, each created as Mayor sin Titulo at level Niv if it is
        ' missing.
        For Niv = 1 To Niveles.Length
            Lon = Val(Niveles.Substring(Niv - 1, 1))
            If Lon > 0 Then
                Cta = Left(Cuenta, Lon)
                Plan.SeekKey(Cta)
                If Plan.BookMark = 0 Then
                    AlriRia.Plan.CrearCuenta(Plan, Cta, "Mayor sin Titulo", CStr(Niv))
                End If
                Plan.AddToKField(Pos, Importe, P)
            End If
        Next
    End Sub

#End Region
    ''' <summary>
    ''' Copies into DestEMP every PLANC account of SourceEMP it lacks (fields 1 to 10), together
    ''' with the account's DATOS record when DestEMP has none and SourceEMP has one. Accounts that
    ''' DestEMP already holds are not touched.
    ''' </summary>
    Function UpdatePlan(ByVal SourceEMP As String, ByVal DestEMP As String) As Boolean
        Dim Pos As Integer

        Dim SourcePlan As New NSFileControl4.NSFile("", "", False)
        Dim DestPlan As New NSFileControl4.NSFile("", "", False)
        Dim SourceDatos As New NSFileControl4.NSFile("", "", False)
        Dim DestDatos As New NSFileControl4.NSFile("", "", False)

        OpenTable(SourcePlan, SourceEMP, "PLANC")
        OpenTable(DestPlan, DestEMP, "PLANC")
        OpenTable(SourceDatos, SourceEMP, "DATOS")
        OpenTable(DestDatos, DestEMP, "DATOS")

        SourcePlan.MoveFirst()
        Do While Not SourcePlan.Eof
            DestPlan.SeekKey(SourcePlan.KField(1))
            If DestPlan.BookMark = 0 Then
                DestPlan.AddNew()
                For Pos = 1 To 10
                    DestPlan.KField(Pos) = SourcePlan.KField(Pos)
                Next
                DestPlan.Update()
                DestDatos.SeekKey(SourcePlan.KField(1))
                If DestDatos.BookMark = 0 Then
                    SourceDatos.SeekKey(SourcePlan.KField(1))
                    If SourceDatos.BookMark > 0 Then
                        DestDatos.AddNew()
                        For Pos = 1 To DestDatos.FieldCount
                            DestDatos.Fields(Pos) = SourceDatos.Fields(Pos)
                        Next
                        DestDatos.Update()
                    End If
                End If
            End If
            SourcePlan.MoveNext(True)
        Loop
        SourcePlan.CloseDB()
        DestPlan.CloseDB()
        SourceDatos.CloseDB()
        DestDatos.CloseDB()
    End Function



#Region "Buscar Cuentas de Nif"
    ''' <summary>
    ''' Turns *NIF-prefix into an account; *X1234567-430, for example, asks for a 430 account of NIF
    ''' X1234567. PLANC is searched by NIF first and DATOS (its third field) second. If no account
    ''' with that prefix exists for the NIF, a new one is created in both tables and returned. The
    ''' handles passed in are filtered and moved.
    ''' </summary>
    Public Function BuscarCuentaDeNIF(ByVal Cuenta As String, ByVal Plan As NSFileControl4.NSFile, ByVal Datos As NSFileControl4.NSFile) As String

        Dim Nif As String = Cuenta.Substring(1) ' Eliminamos el *
        Dim Titulo As String = ""
        ' Without a hyphen, the two handles are closed and error 50111 is raised.
        If Nif.Contains("-") Then
            Nif = Nif.Substring(0, Nif.IndexOf("-"))
            ' The NIF doubles as the title when no record supplies one.
            Titulo = Nif

            ' Subcta is everything after the first hyphen of the full code.
            Dim Subcta As String = Cuenta.Substring(Cuenta.IndexOf("-") + 1)
            Cuenta = ""

            Plan.Filter("NIF=" & Nif)
            Plan.MoveFirst()

            If Plan.RecordCount = 0 Then
                Datos.Filter(Datos.FieldName(3).Trim & " = " & Nif)
                If Datos.RecordCount > 0 Then
                    Datos.MoveFirst()
                    Do While Not Datos.Eof
                        Titulo = Datos.KField(2).Trim
                        ' In DATOS the last matching account wins; in PLANC below, the first match
                        ' ends the search. The title comes from the last record visited.
                        If Datos.KField(1).StartsWith(Subcta) Then Cuenta = Datos.KField(1)
                        Datos.MoveNext(True)
                    Loop
                End If
            Else
                Plan.MoveFirst()
                Do While Not Plan.Eof
                    Titulo = Plan.KField(2).Trim
                    If Plan.KField(1).StartsWith(Subcta) Then Cuenta = Plan.KField(1) : Exit Do
                    Plan.MoveNext(True)
                Loop
            End If

            If Cuenta = "" Then     ' No existe esa cuenta ni ese nif
                Plan.Filter("Cuenta like " & Subcta & "* and nivel = 0")
                If Plan.RecordCount = 0 Then
                    ' New account number: with no auxiliary account under the prefix, the prefix
                    ' is zero-padded to Maxaux, so 430 with Maxaux 8 gives 43000000. Otherwise it
                    ' is the last such account plus 1, so 43000041 gives 43000042.
                    Cuenta = (Subcta & ("0000000000")).Substring(0, Maxaux)
                Else
                    Plan.MoveLast()
                    Cuenta = CStr(Val(Plan.KField(1)) + 1)
                End If

                ' The new account is written to DATOS (account, title, NIF) and to PLANC (account,
                ' title, level 0, NIF in field 14), so later lookups by NIF find it.
                Datos.AddNew()
                Datos.KField(1) = Cuenta
                Datos.KField(2) = Titulo
                Datos.KField(3) = Nif
                Datos.Update()
                Plan.AddNew()
                Plan.KField(1) = Cuenta
                Plan.KField(2) = Titulo
                Plan.KField(3) = "0"
                Plan.KField(14) = Nif
                Plan.Update()
            End If
        Else
            Plan.CloseDB()
            Datos.CloseDB()
            Err.Raise(50111, , "Formato para buscar cuenta con Nif = *NIF-430")
        End If
        Return Cuenta
    End Function
#End Region

#Region "Abrir archivos"
    ''' <summary>
    ''' Opens one table of a company into NSF. The name is completed to DatosDir\name.nst, its
    ''' two-character number is read, and DatosDir &amp; Table &amp; number &amp; .nsd is opened;
    ''' EXTRA with number 07 gives EXTRA07.nsd. Tables always come from DatosDir, even when the
    ''' company path points elsewhere.
    ''' </summary>
    Sub OpenTable(ByVal NSF As NSFileControl4.NSFile, ByVal Active As String, ByVal Table As String)
        ' This local comun hides the field, so opening another company's table leaves the class's
        ' own number unchanged.
        Dim comun As String = Space(2)
        Dim DataBase As String = Space(4)
        Dim Pos As Integer = FreeFile()
        ' An empty name, or a bare .nst, raises 50500.
        If Active = "" Or Trim(UCase(Active)) = ".NST" Then Err.Raise(50500, , "La empresa no existe: " & Active)

        Dim LocalData As String = DatosDir
        If InStr(Active, "\") = 0 Then Active = LocalData & Active
        If InStr(UCase(Active), ".NST") = 0 Then Active = Active & ".nst"
        If Not File.Exists(Active) Then Err.Raise(50500, , "La empresa no existe")
        FileOpen(Pos, Active, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
        FileGet(Pos, comun, 1, False)
        FileClose(Pos)
        ' A blank number raises 50501, and a zero-length .nst file is deleted first.
        If comun.Trim = "" Then
            If FileLen(Active) = 0 Then
                Kill(Active)
            End If
            Err.Raise(50501, , "La empresa no tiene numero de empresa")
        End If
        ' A number outside 00 to 99 by string comparison deletes the .nst file and raises 50501.
        If comun < "00" Or comun > "99" Then
            File.Delete(Active)
            Err.Raise(50501, , "La empresa no tiene numero de empresa")
        End If

        NSF.OpenFile(LocalData & Table & comun & ".nsd", TableDir)

    End Sub
#End Region

    Public Sub AuditFile(ByVal text As String)
    End Sub




End Class
