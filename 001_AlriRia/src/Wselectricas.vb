' Answers pipe-delimited requests against a company's electricas file, the shared CECOS00 and
' COCOS00 tables and the company's EXTRA, PLANC and DATOS files, and returns tab- and
' CRLF-delimited report text, or the output of DoXML when a visible-decimal flag other than "0" is
' supplied. Either constructor calls Setup, which first installs the shared master tables from
' embedded resources when their .NSD files are missing or empty, and then builds the file paths
' every report reads. EjecutaFunction picks a report or lookup method from the upper-cased first
' segment of a request and passes it the second segment as comma-separated parameters. Each report
' opens its own NSFile handles and closes them in Finally, while private helpers such as
' GetTituloCecoCoco, CecoCocoCompatible and ExisteAnalitica take a caller's open handle and
' replace its filter and cursor position. Most reports return a string starting with "ERROR: "
' instead of throwing when something fails inside their Try block.
Imports NSFileControl4
Imports System.Text

Public Class WsElectricas

    ''' <summary>
    ''' Assigned only by the constructor that takes a Menu; the other constructor leaves it Nothing.
    ''' </summary>
    Dim M As Menu
    ''' <summary>
    ''' Full paths of the company's EXTRA and PLANC files, built in Setup from DatosDir and the
    ''' suffix from GetComun; read by DoInformeC2, DoInformeC5 and ComprobarDatosCecoCocos.
    ''' </summary>
    Dim Extra1 As String = ""
    Dim Plan1 As String = ""

    ''' <summary>
    ''' Raw company string, passed as is to GetComun, GetTotal, GetTitulo and GetDatosCuentaPlan,
    ''' and split by m_Separate before XML output.
    ''' </summary>
    Dim Empresa As String
    Dim ConfigDir As String
    ''' <summary>
    ''' Paths of the shared CECOS00.NSD and COCOS00.NSD, which are joined with Path.Combine, unlike
    ''' the company files, which are built by plain concatenation.
    ''' </summary>
    Dim Cecos As String = ""
    Dim Cocos As String = ""
    ''' <summary>
    ''' Path of the company's Melec file, the source of the movements in every report except
    ''' DoInformeC2.
    ''' </summary>
    Dim Elect As String = "" ''fichero de electricas
    ''' <summary>
    ''' Filled from Opcion1 split on "|"; the menu constructor passes "", which yields a one-element
    ''' array holding "".
    ''' </summary>
    Dim Opcion() As String
    ''' <summary>
    ''' The company paths are formed as DatosDir &amp; "EXTRA" &amp; ..., so this value must already
    ''' end with a directory separator.
    ''' </summary>
    Dim DatosDir As String = ""
    Dim DatoscomunesDir As String = ""
    ''' <summary>
    ''' Shared, so every instance in the process takes the same lock while it installs master data.
    ''' </summary>
    Private Shared ReadOnly ElectricasMasterDataLock As New Object()

    ''' <summary>
    ''' Used from the menu: ConfigDir and Opcion are passed as empty strings.
    ''' </summary>
    Public Sub New(M1 As Menu, DatosDir1 As String, Empresa1 As String, GlobalDatadir1 As String, DatoscomunesDir1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1, GlobalDatadir1, DatoscomunesDir1)
    End Sub
    ''' <summary>
    ''' Takes the configuration directory and a "|"-separated option string in place of a Menu.
    ''' </summary>
    Public Sub New(Configdir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, GlobalDatadir1 As String, DatoscomunesDir1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1, GlobalDatadir1, DatoscomunesDir1)
    End Sub

    ''' <summary>
    ''' Sets the directory fields first, because the master-data install and the path building below
    ''' both read them.
    ''' </summary>
    Private Sub Setup(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String, GlobalDatadir1 As String, DatoscomunesDir1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        DatoscomunesDir = DatoscomunesDir1
        Opcion = Opcion1.Split("|")
        Dim Comun As String

        Empresa = Empresa1

        ' Must run after DatoscomunesDir is set on the line above, and before any report opens
        ' Cecos, Cocos or the postcodes.
        EnsureEmbeddedMasterData(DatoscomunesDir, "CECOS00")
        EnsureEmbeddedMasterData(DatoscomunesDir, "COCOS00")
        ' CPNSN00 is installed with only the .nsc and .NSD files; DoInformeC2 later opens it as
        ' cpnsn00.nsd.
        EnsureEmbeddedMasterData(DatoscomunesDir, "CPNSN00", {"nsc", "NSD"})

        ' The suffix from GetComun ends every company file name; if it returned "01", Extra1 would
        ' be DatosDir & "EXTRA01.NSD" and Elect DatosDir & "Melec01.NSD".
        Comun = Main1.GetComun(Empresa1, DatosDir)

        Extra1 = DatosDir & "EXTRA" & Comun & ".NSD"
        Plan1 = DatosDir & "PLANC" & Comun & ".NSD"
        Elect = DatosDir & "Melec" & Comun & ".NSD"

        Cecos = System.IO.Path.Combine(DatoscomunesDir, "CECOS00.NSD")
        Cocos = System.IO.Path.Combine(DatoscomunesDir, "COCOS00.NSD")

    End Sub

    ''' <summary>
    ''' Installs the files of a master table (.NSC, .NSW, .NSD, or the Extensions given) from embedded
    ''' resources into DatoscomunesDir. Only the .NSD is checked, so a missing or zero-length .NSD
    ''' rewrites them all, and a present non-empty .NSD skips the install even if its companions are
    ''' absent.
    ''' </summary>
    Friend Shared Sub EnsureEmbeddedMasterData(DatoscomunesDir As String, tableName As String, Optional Extensions() As String = Nothing)
        ' Only the .NSD file decides whether an install is needed.
        Dim CommonMasterFilePath As String = IO.Path.Combine(DatoscomunesDir, tableName & ".NSD")
        ' This check runs without the lock, so once the table exists no caller waits on the lock.
        If IO.File.Exists(CommonMasterFilePath) AndAlso New IO.FileInfo(CommonMasterFilePath).Length > 0 Then Return
        SyncLock ElectricasMasterDataLock
            ' Checked a second time inside the lock because another thread may have finished the
            ' install between the first check and acquiring the lock.
            If IO.File.Exists(CommonMasterFilePath) AndAlso New IO.FileInfo(CommonMasterFilePath).Length > 0 Then Return
            IO.Directory.CreateDirectory(DatoscomunesDir)
            ' In the default order, and in the CPNSN00 list, the .NSD file is written last, so the
            ' unlocked check above succeeds only after its companions are already on disk.
            If Extensions Is Nothing Then Extensions = {"nsc", "nsw", "NSD"}
            Dim Resources As New Dictionary(Of String, Byte())
            ' All the resources are loaded before any file is written, so a missing resource
            ' throws before anything reaches disk and no partial set is left behind.
            For Each Extension As String In Extensions
                Dim ResourceName As String = tableName & "." & Extension
                ' Resource names are the table name plus the extension as given, for example
                ' "CECOS00.nsc".
                Dim ResourceBytes As Byte() = AlriRia.MainMenu.SharedSubs.LoadBinaryResource(ResourceName)
                ' An empty resource is treated the same as a missing one; the message is raised
                ' before any file is written.
                If ResourceBytes Is Nothing OrElse ResourceBytes.Length = 0 Then Throw New InvalidOperationException("No se encontró el recurso embebido " & ResourceName & ".")
                Resources.Add(Extension, ResourceBytes)
            Next
            For Each Extension As String In Extensions
                ' WriteAllBytes replaces any existing file of the same name, so stale companions
                ' are overwritten with the embedded copy.
                IO.File.WriteAllBytes(IO.Path.Combine(DatoscomunesDir, tableName & "." & Extension), Resources(Extension))
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dispatches a request of the form "NAME|params". The name is matched case-insensitively, so
    ''' "leercecos|1" calls LeerCecos("1"). Cases that take parameters read aQuery(1) without a
    ''' length check, so a request without a "|" throws IndexOutOfRangeException to the caller. Only
    ''' the first two segments are used; anything after a second "|" is ignored.
    ''' </summary>
    Public Function EjecutaFunction(lafunction As String) As String
        Dim aQuery() As String = lafunction.Split("|")
        Dim FuncionDeLaQuery As String = aQuery(0).ToUpper()
        Select Case FuncionDeLaQuery
            Case "LEERCENTROSCOSTO"
                Return GetCentroCosto(aQuery(1).ToString)
            Case "LEERCECOS"
                Return LeerCecos(aQuery(1).ToString)
            Case "LEERCOCOS"
                Return LeerCocos(aQuery(1).ToString)

            Case "CONSULTACECOS"
                Return CONSULTARCECOSCOCOS(aQuery(1).ToString)
            ' Both spellings reach the same check, which takes no parameters.
            Case "COMPROBARDATOSCECOCOCOS"
                Return ComprobarDatosCecoCocos()
            Case "COMPROBARDATOSCECOSCOCOS"
                Return ComprobarDatosCecoCocos()
            Case "DOEXTRACTO"
                Return DoExtracto(aQuery(1).ToString)
            Case "INFORMEXCOCO"
                Return InformeXCoco(aQuery(1).ToString)
            Case "INFORMEXCUENTA"
                Return InformeXCuenta(aQuery(1).ToString)
            Case "INFORMEXCINI"
                Return InformeXCini(aQuery(1).ToString)

            Case "DOINFORMEC1"
                Return DoInformeC1()
            Case "DOINFORMEC2"
                Return DoInformeC2()
            Case "DOINFORMEC5"
                Return DoInformeC5()

            ' Unknown names return an empty string rather than an error text.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Writes a movement listing grouped by Ceco and Coco for a Ceco range, a Coco range and a date
    ''' range. Fewer than 10 comma fields select the short layout (Ceco1, Ceco2, Coco1, Coco2, F1,
    ''' F2, analytic flag, account flag, visible flag). More fields select the long layout, which
    ''' reads indexes 6 to 16 and therefore needs at least 17 fields.
    ''' </summary>
    Function DoExtracto(Parametros As String) As String
        Dim aDatos() As String = Split(Parametros, ",")


        Dim Nueva As Boolean = False
        ' The layout is told apart only by field count: 10 or more fields means the long layout.
        If aDatos.Length > 9 Then Nueva = True

        Dim Sb As New Text.StringBuilder

        Dim CecoActual As String = ""
        Dim CocoActual As String = ""
        Dim CuentaActual As String = ""

        Dim Analitica As Boolean = False
        Dim Importe As Double
        Dim TotalImporte As Double
        ' Index 8 is read before the layout is known and outside the Try, so a request with fewer
        ' than 9 fields throws out of the method instead of returning "ERROR: ".
        Dim Visibledecimal As String = aDatos(8)
        Dim VerCuenta As Boolean = False
        Dim Ceco1 As String = ""
        Dim Ceco2 As String = ""
        Dim Coco1 As String = ""
        Dim Coco2 As String = ""

        Dim F1 As String = aDatos(4)
        Dim F2 As String = aDatos(5)

        If Nueva = False Then
            Ceco1 = aDatos(0)
            Ceco2 = aDatos(1)
            Coco1 = aDatos(2)
            Coco2 = aDatos(3)
            F1 = aDatos(4)
            F2 = aDatos(5)

            Visibledecimal = aDatos(8)

            If aDatos(6) = "1" Then Analitica = True
            If aDatos(7) = "1" Then VerCuenta = True

        Else

            ' In the long layout the ranges move to indexes 6 to 9 and the dates to 13 and 14.
            Ceco1 = aDatos(6)
            Ceco2 = aDatos(7)
            Coco1 = aDatos(8)
            Coco2 = aDatos(9)

            Dim Cdep1 As String = aDatos(10)
            Dim Cdep2 As String = aDatos(11)
            Dim Cop1 As String = aDatos(12)

            F1 = aDatos(13)
            F2 = aDatos(14)

            Visibledecimal = aDatos(16)
            ' The long layout never shows the Cuenta or Referencia columns, so Campos and Formatos
            ' keep their eight base entries.
            Analitica = False
            VerCuenta = False

        End If

        Dim Mycampos As String
        Dim Myformatos As String
        Dim aCampos As String
        Dim FiltroCeco As String = ""

        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)
        Try
            With NsElect

                ' The filter text is built from the raw parameters; equal bounds give an equality
                ' test. Ceco1 "100", Ceco2 "199" and Coco1 = Coco2 = "5" give "Ceco >=100 and Ceco
                ' <=199 and Coco =5".
                If Ceco1 <> Ceco2 Then
                    FiltroCeco = "Ceco >=" & Ceco1 & " and Ceco <=" & Ceco2
                Else
                    FiltroCeco = "Ceco =" & Ceco1
                End If
                If Coco1 <> Coco2 Then
                    FiltroCeco = FiltroCeco & " and Coco >=" & Coco1 & " and Coco <=" & Coco2
                Else
                    FiltroCeco = FiltroCeco & " and Coco =" & Coco1
                End If

                ' The date range is not part of the filter; it is checked record by record in the
                ' loop.
                .Filter(FiltroCeco, 0, 2000000000, "", "")
                .MoveFirst()
                ' Sorting by CECO+COCO+FECHA brings each group's records together, which the
                ' header logic below depends on, and MoveFirst is called again to start from the
                ' first sorted record.
                .Sort("CECO+COCO+FECHA")
                .MoveFirst()


                Do While Not .Eof
                    ' Field 20 holds the Ceco. A change writes a "*" header with the title in the
                    ' description column, and CuentaActual is cleared so that the first Coco under
                    ' the new Ceco always gets its own header, even when it equals the previous
                    ' Coco.
                    If CecoActual <> .KField(20, 0).Trim Then
                        CecoActual = .KField(20, 0).Trim
                        Sb.Append("*" & CecoActual & vbTab & vbTab & vbTab & vbTab & GetTituloCecoCoco(CecoActual, "Ceco", NsCecos).Trim)
                        Sb.Append(vbCrLf)
                        CuentaActual = ""
                    End If
                    ' CuentaActual holds the Coco from field 21. Coco headers start with a tab, so
                    ' they sit one column to the right of Ceco headers.
                    If CuentaActual <> NsElect.KField(21, 0).Trim Then
                        CuentaActual = .KField(21, 0).Trim
                        Sb.Append(vbTab & CuentaActual.Trim & vbTab & vbTab & vbTab & GetTituloCecoCoco(CuentaActual, "Coco", NsCocos).Trim)

                        Sb.Append(vbCrLf)

                    End If

                    ' The header checks above run before this date test, so a Ceco or Coco whose
                    ' movements all fall outside the range still prints its header lines. CDate
                    ' parses with the current culture.
                    If CDate(.KField(1, 0)) >= CDate(F1) And CDate(.KField(1, 0)) <= CDate(F2) Then

                        Sb.Append("")
                        Sb.Append(vbTab)
                        Sb.Append("")
                        Sb.Append(vbTab)
                        Sb.Append(.KField(1, 0))
                        Sb.Append(vbTab)
                        Sb.Append(.KField(3, 0))
                        Sb.Append(vbTab)
                        Sb.Append(.KField(4, 0))
                        Sb.Append(vbTab)

                        ' Field 13 is converted implicitly to Double; a value that does not
                        ' convert raises an exception, which the Catch turns into "ERROR: ".
                        Importe = .KField(13, 0)
                        ' Field 5 equal to "1" puts the amount in the Debe column; any other value
                        ' puts its negation in the Haber column.
                        If .KField(5, 0) = "1" Then
                            Sb.Append(Importe)
                            Sb.Append(vbTab)
                            Sb.Append("")
                        Else
                            Sb.Append("")
                            Sb.Append(vbTab)
                            Sb.Append(-Importe)
                        End If
                        Sb.Append(vbTab)
                        ' TotalImporte is never reset at group headers, so Saldo runs across every
                        ' printed row of the whole report, and it adds field 13 as read on both
                        ' sides.
                        TotalImporte = TotalImporte + Importe
                        Sb.Append(TotalImporte)
                        ' The optional columns are appended in the same order as their entries in
                        ' Campos and Formatos further down, which keeps each column matched to its
                        ' name.
                        If VerCuenta Then
                            Sb.Append(vbTab)
                            Sb.Append(.KField(2, 0))
                        End If

                        If Analitica Then
                            Sb.Append(vbTab)
                            ' Referencia is the result of GetRef on the description in field 4,
                            ' with "F" as its second argument.
                            Sb.Append(GetRef(.KField(4, 0), "F"))
                        End If

                        Sb.Append(vbCrLf)

                    End If

                    .MoveNext()
                Loop
            End With

            ' Formatos holds one code per column, in the same order as Campos; both lists grow by
            ' one entry per optional column enabled.
            Dim Formatos As String = "0,0,5,0,0,3,3,3"
            If VerCuenta Then Formatos = Formatos & ",0"
            If Analitica Then Formatos = Formatos & ",0"

            Dim Campos As String = "Ceco,Coco,Fecha,Asiento,Descripción,Debe,Haber,Saldo"
            If VerCuenta Then Campos = Campos & ",Cuenta"
            If Analitica Then Campos = Campos & ",Referencia"
            ' A visible flag of "0" returns the raw tab-separated text; any other value is passed
            ' on to DoXML with the titled columns.
            If Visibledecimal = "0" Then
                Return Sb.ToString
            Else

                Dim Tenant As String = ""
                Dim Empresa1 As String = ""
                Dim login As String = ""

                ' Every report in this class passes DoXML whatever m_Separate leaves in its third
                ' argument; here that variable is named Tenant.
                m_Separate(Empresa, Empresa1, Tenant, login)

                Return DoXML("Extracto Analítico Electricas", Tenant, Now.ToShortDateString, Campos, Sb.ToString, Formatos, Visibledecimal)
            End If


        Catch ex As Exception
            ' All three handles are closed in Finally, whichever path returns.
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsCecos.CloseDB()
            NsCocos.CloseDB()

        End Try


    End Function


    ''' <summary>
    ''' Lists every Melec record, sorted by Asiento+Ceco+Coco, as one fixed-width row with constant
    ''' Moneda and IVA columns. No parameters and no date filter apply.
    ''' </summary>
    Function DoInformeC1() As String
        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim Sb As New Text.StringBuilder

        Try
            With NsElect
                ' An empty filter expression is used to select the whole file.
                .Filter("", 0, 2000000000, "", "")
                .Sort("Asiento+Ceco+Coco")
                .MoveFirst()

                Do While Not .Eof


                    ' Amounts here stay as trimmed text from field 13 and are never negated,
                    ' unlike the extract reports.
                    Dim Asiento As String = .KField(2, 0).Trim
                    Dim ImporteS As String = .KField(13, 0).Trim
                    Dim fecha As String = .KField(1, 0).Trim

                    Sb.Append(Asiento)
                    Sb.Append(vbTab)
                    ' Keeps at most the first three characters: "4300012" gives "430", and "43"
                    ' stays "43".
                    Sb.Append(If(Asiento.Length <= 3, Asiento, Asiento.Substring(0, 3)))
                    Sb.Append(vbTab)
                    Sb.Append(.KField(4, 0).Trim) 'Descripcion
                    Sb.Append(vbTab)
                    Sb.Append(.KField(20, 0).Trim) 'CECO
                    Sb.Append(vbTab)
                    Sb.Append(.KField(21, 0).Trim) 'COCO
                    Sb.Append(vbTab)
                    Sb.Append("1") 'Moneda
                    Sb.Append(vbTab)


                    ' The side is laid out the opposite way to DoExtracto: field 5 equal to "1"
                    ' writes 0 first and the amount second, and any other value writes the amount
                    ' first.
                    If .KField(5, 0) = "1" Then
                        Sb.Append("0")
                        Sb.Append(vbTab)
                        Sb.Append(ImporteS)
                    Else
                        Sb.Append(ImporteS)
                        Sb.Append(vbTab)
                        Sb.Append("0")
                    End If

                    Sb.Append(vbTab)
                    Sb.Append(fecha)

                    Sb.Append(vbTab)
                    ' The last three columns always hold the constants "0", "00" and "0".
                    Sb.Append("0") 'CODIGO DE IVA
                    Sb.Append(vbTab)
                    Sb.Append("00")
                    Sb.Append(vbTab)
                    Sb.Append("0")
                    Sb.Append(vbCrLf)

                    .MoveNext()
                Loop
            End With

            Return Sb.ToString

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' For each account in PLANC whose filter matches "Cuenta =4753*" at level 0, finds its
    ''' postcode in DATOS, takes a two-character Pais and a remainder CCAA from the matching CPNSN00
    ''' record, and then writes one row per EXTRA movement of that account whose field 5 is "2".
    ''' </summary>
    Function DoInformeC2() As String
        ' The DATOS path is built here from GetComun rather than stored in a field by Setup.
        Dim NsDatos As New NSFile(DatosDir & "DATOS" & GetComun(Empresa, DatosDir) & ".NSD", Reflection.Assembly.GetExecutingAssembly)
        Dim NsExtra As New NSFile(Extra1, Reflection.Assembly.GetExecutingAssembly)
        Dim NsPlan As New NSFile(Plan1, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCPnsn As New NSFile(System.IO.Path.Combine(DatoscomunesDir, "cpnsn00.nsd"), Reflection.Assembly.GetExecutingAssembly)
        Dim Sb As New Text.StringBuilder

        Try
            ' Read once and written unchanged in every row.
            Dim CcaaTotal As String = GetTotal("CCAA", DatosDir, Empresa).Trim
            With NsPlan
                .Filter("Cuenta =4753*" & " and nivel =0", 0, 2000000000, "", "")
                .MoveFirst()
                Do While Not .Eof
                    Dim cuenta As String = .KField(1, 0).Trim
                    ' These defaults remain when the account has no DATOS record or its postcode
                    ' has no CPNSN00 record.
                    Dim CCAA As String = "0000"
                    Dim Pais As String = "00"
                    NsDatos.Filter("Cuenta =" & Cuenta, 0, 2000000000, "", "")
                    NsDatos.MoveFirst()
                    If NsDatos.RecordCount = 0 Then
                    Else
                        ' Field 5 of the DATOS record is used as the postcode value for the
                        ' CPNSN00 filter.
                        Dim CP As String = NsDatos.KField(5, 0).Trim

                        NsCPnsn.Filter("CP =" & CP, 0, 2000000000, "", "")
                        NsCPnsn.MoveFirst()
                        If NsCPnsn.Eof Then

                        Else
                            Dim Valor As String = NsCPnsn.KField(6, 0).Trim
                            ' Field 6 is split into its first two characters (Pais) and the rest
                            ' (CCAA): "AB12" gives Pais "AB" and CCAA "12". A two-character value
                            ' gives CCAA "" instead of the "0000" default, and a one-character
                            ' value becomes Pais whole.
                            If Valor.Length > 2 Then
                                CCAA = Valor.Substring(2)
                            Else
                                CCAA = ""
                            End If

                            Pais = (If(Valor.Length >= 2, Valor.Substring(0, 2), Valor))
                        End If
                    End If
                    ' NsExtra is filtered again for each account, so its previous filter never
                    ' carries into the next account.
                    NsExtra.Filter("Cuenta =" & Cuenta, 0, 2000000000, "", "")
                    NsExtra.MoveFirst()
                    Do While Not NsExtra.Eof
                        If NsExtra.KField(5, 0) = "2" Then
                            'Facturas compras
                            Sb.Append(CCAA)
                            Sb.Append(vbTab)
                            Sb.Append(Pais)
                            Sb.Append(vbTab)
                            Sb.Append(CcaaTotal)
                            Sb.Append(vbTab)
                            Sb.Append(vbTab)
                            ' Field 6 is converted to a number by the negation, so "150.5" is
                            ' written as -150.5, parsed under the current culture.
                            Sb.Append(-NsExtra.KField(6, 0))
                            Sb.Append(vbCrLf)
                        End If
                        NsExtra.MoveNext()
                    Loop

                    .MoveNext()
                Loop
            End With


            Return Sb.ToString

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsDatos.CloseDB()
            NsExtra.CloseDB()
            NsPlan.CloseDB()
            NsCPnsn.CloseDB()

        End Try
    End Function
    ''' <summary>
    ''' For each Melec record, finds in EXTRA the entry with the same Asiento (field 3) whose
    ''' account starts with "40" or "41", looks that account up with GetDatosCuentaPlan, and writes
    ''' one row with a constant "OPVC-001" and "1" prefix, the account title and the purchase/sale
    ''' account.
    ''' </summary>
    Function DoInformeC5() As String

        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsExtra As New NSFile(Extra1, Reflection.Assembly.GetExecutingAssembly)

        Dim Sb As New Text.StringBuilder

        Dim CuentaCompraVenta As String = ""
        Dim TituloCuenta As String = ""
        Try
            With NsElect
                .Filter("", 0, 2000000000, "", "")
                .Sort("Asiento+Ceco+Coco")
                .MoveFirst()
                Dim Asiento As String
                Dim Cuenta As String
                Dim Lacuenta As String
                Dim MiAsiento As String
                Do While Not .Eof
                    ' Field 2 is printed as the Asiento column, while field 3 is what gets matched
                    ' against EXTRA's Asiento.
                    Asiento = .KField(2, 0).Trim
                    Cuenta = ""
                    MiAsiento = .KField(3, 0).Trim

                    NsExtra.Filter("Asiento =" & MiAsiento, 0, 2000000000, "", "")
                    NsExtra.MoveFirst()

                    Do While Not NsExtra.Eof
                        Lacuenta = NsExtra.KField(2, 0).Trim
                        ' The first account starting with "41" or "40" wins and ends the search;
                        ' if none is found, Cuenta stays "" and is still passed to
                        ' GetDatosCuentaPlan.
                        If Lacuenta.StartsWith("41") OrElse Lacuenta.StartsWith("40") Then
                            Cuenta = Lacuenta
                            Exit Do
                        End If
                        NsExtra.MoveNext()
                    Loop

                    Sb.Append("OPVC-001")
                    Sb.Append(vbTab)
                    Sb.Append("1")
                    Sb.Append(vbTab)
                    Sb.Append(Asiento)
                    Sb.Append(vbTab)
                    Sb.Append(If(Asiento.Length <= 3, Asiento, Asiento.Substring(0, 3)))
                    Sb.Append(vbTab)
                    Sb.Append(.KField(20, 0).Trim) 'CECO
                    Sb.Append(vbTab)
                    Sb.Append(.KField(21, 0).Trim) 'COCO
                    Sb.Append(vbTab)

                    ' Both values are cleared before each call, so a record never prints the
                    ' previous record's results when the call leaves them unassigned.
                    CuentaCompraVenta = ""
                    TituloCuenta = ""
                    GetDatosCuentaPlan(Cuenta, CuentaCompraVenta, TituloCuenta, DatosDir, Empresa, 0, 0, 0)
                    Sb.Append(TituloCuenta)
                    Sb.Append(vbTab)
                    Sb.Append(CuentaCompraVenta)
                    Sb.Append(vbTab)
                    Sb.Append(.KField(4, 0).Trim) 'Descripcion

                    Sb.Append(vbTab)
                    Sb.Append("0")
                    Sb.Append(vbTab)

                    ' Same side layout as DoInformeC1: field 5 equal to "1" writes 0 first and the
                    ' amount second.
                    If .KField(5, 0) = "1" Then
                        Sb.Append("0")
                        Sb.Append(vbTab)
                        Sb.Append(.KField(13, 0).Trim)
                    Else
                        Sb.Append(.KField(13, 0).Trim)
                        Sb.Append(vbTab)
                        Sb.Append("0")
                    End If
                    Sb.Append(vbCrLf)

                    .MoveNext()
                Loop
            End With


            Return Sb.ToString

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsExtra.CloseDB()

        End Try

    End Function

    ''' <summary>
    ''' Lists movements Coco by Coco for a Coco range and a date range, broken down by the Cecos
    ''' that each Coco record lists in its field 6. More than 16 fields select the long layout
    ''' (Cocos at 8 and 9, dates at 13 and 14, visible flag at 16). Otherwise Cocos are read from 2
    ''' and 3 and dates from 4 and 5, and the visible flag stays "0", so the short layout always
    ''' returns raw text.
    ''' </summary>
    Function InformeXCoco(Parametros As String) As String
        Dim Campos() As String = Split(Parametros, ",")
        If Campos.Length < 6 Then Return "ERROR: Parametros insuficientes para InformeXCoco."
        Dim Coco1 As String
        Dim Coco2 As String
        Dim Fe1 As String
        Dim Fe2 As String
        Dim Visibledecimal As String = "0"
        If Campos.Length > 16 Then
            Coco1 = Campos(8).Trim
            Coco2 = Campos(9).Trim
            Fe1 = Campos(13).Trim
            Fe2 = Campos(14).Trim
            Visibledecimal = Campos(16).Trim
        Else
            Coco1 = Campos(2).Trim
            Coco2 = Campos(3).Trim
            Fe1 = Campos(4).Trim
            Fe2 = Campos(5).Trim
        End If


        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)
        Dim Sb As New Text.StringBuilder

        Dim Salto As Boolean = False
        Try
            ' The date strings are converted implicitly inside the Try, so an unparseable date
            ' comes back as "ERROR: ".
            Dim Desde As Date = Fe1
            Dim Hasta As Date = Fe2
            With NsCocos
                If Coco1 <> Coco2 Then
                    .Filter("Coco >=" & Coco1 & " and Coco <=" & Coco2, 0, 2000000000, "", "")
                Else
                    .Filter("Coco =" & Coco1, 0, 2000000000, "", "")
                End If

                .Sort("COCO")
                .MoveFirst()

                Do While Not .Eof
                    Dim MiCoco As String = .KField(1, 0).Trim
                    Dim Titulo As String = .KField(2, 0).Trim
                    ' Field 6 of the Coco record is a comma list of Cecos; only Cecos named there
                    ' are reported for this Coco, even when Melec holds movements for other Cecos.
                    Dim Cecosasoc As String = .KField(6, 0).Trim
                    ' This filter only tests whether the Coco has any movement at all before its
                    ' header is written.
                    NsElect.Filter("Coco =" & MiCoco, 0, 2000000000, "", "")
                    NsElect.MoveFirst()
                    If NsElect.RecordCount > 0 Then
                        ' Salto puts a "---" line between Coco blocks but not before the first
                        ' one.
                        If Salto Then Sb.Append("---" & vbCrLf)
                        Salto = True
                        Sb.Append("*" & MiCoco & vbTab & vbTab & vbTab & vbTab & Titulo & vbCrLf)
                        Dim MiCeco() As String = Split(Cecosasoc, ",")
                        For i As Integer = 0 To MiCeco.Length - 1
                            Dim MiCeco1 As String = MiCeco(i).Trim
                            If MiCeco1 <> "" Then
                                ''ojo aqui puede haber comas posteriormente
                                NsElect.Filter("Ceco =" & MiCeco1 & " and Coco =" & MiCoco, 0, 2000000000, "", "")
                                NsElect.MoveFirst()
                                If NsElect.RecordCount > 0 Then
                                    ' The Ceco header is written whenever the pair has records,
                                    ' even if none of them falls inside the date range.
                                    Sb.Append(vbTab & MiCeco1 & vbTab & vbTab & vbTab & GetTituloCecoCoco(MiCeco1, "Ceco", NsCecos).Trim & vbCrLf)
                                    Dim TotObtenido As Double = 0

                                    Do While Not NsElect.Eof
                                        Dim Fecha As Date = NsElect.KField(1, 0)
                                        ' The range is inclusive at both ends and is checked
                                        ' record by record, not in the filter.
                                        If Fecha >= Desde AndAlso Fecha <= Hasta Then

                                            Dim Imported As Double = NsElect.KField(13, 0)
                                            Sb.Append(vbTab & vbTab & NsElect.KField(1, 0) & vbTab & NsElect.KField(3, 0) & vbTab & NsElect.KField(4, 0) & vbTab)
                                            If NsElect.KField(5, 0) = "1" Then
                                                Sb.Append(Imported & vbTab & "")
                                            Else
                                                Sb.Append(vbTab & (-Imported))
                                            End If
                                            ' TotObtenido starts at zero for each Ceco within the
                                            ' Coco and adds field 13 as read on both sides.
                                            TotObtenido = TotObtenido + Imported
                                            Sb.Append(vbTab & TotObtenido & vbTab & NsElect.KField(2, 0) & vbCrLf)
                                        End If


                                        NsElect.MoveNext()
                                    Loop

                                    ' A blank line closes each Ceco block.
                                    Sb.Append(vbCrLf)
                                End If
                            End If
                        Next
                    End If

                    .MoveNext()
                Loop
            End With

            Dim Campos1 As String = "Coco,Ceco,Fecha,Asiento,Descripción,Debe,Haber,Saldo,Cuenta"
            Dim Formatos As String = "0,0,0,8,0,3,3,3,0"

            If Visibledecimal = "0" Then
                Return Sb.ToString
            End If

            Dim tenant As String = ""
            Dim Empresa1 As String = ""
            Dim login As String = ""

            m_Separate(Empresa,
                            Empresa1, tenant, login)

            Return DoXML("Informe Eléctricas por Coco", tenant, Now.ToShortDateString, Campos1, Sb.ToString, Formatos, Visibledecimal)

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsCecos.CloseDB()
            NsCocos.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Sums Melec amounts per account for every combination of a Ceco in range and a Coco in range,
    ''' and writes one row per combination that has records, with a running total for the account.
    ''' No date range applies. The long layout (more than 16 fields) reads Cecos at 6 and 7, Cocos
    ''' at 8 and 9 and accounts at 11 and 12; the short layout reads them from 0 to 5, with an
    ''' optional visible flag at 8.
    ''' </summary>
    Function InformeXCuenta(Parametros As String) As String
        Dim Campos() As String = Split(Parametros, ",")
        If Campos.Length < 8 Then Return "ERROR: Parametros insuficientes para InformeXCuenta."
        Dim VisibleDecimal As String = "0"

        Dim Ceco1 As String
        Dim Ceco2 As String
        Dim Coco1 As String
        Dim Coco2 As String
        Dim Cuenta1 As String
        Dim Cuenta2 As String

        Dim Cdeb1 As String
        Dim Cdeb2 As String
        Dim Cop1 As String

        If Campos.Length > 16 Then

            Ceco1 = Campos(6).Trim
            Ceco2 = Campos(7).Trim
            Coco1 = Campos(8).Trim
            Coco2 = Campos(9).Trim
            Cuenta1 = Campos(11).Trim
            Cuenta2 = Campos(12).Trim

            Cdeb1 = Campos(13).Trim
            Cdeb2 = Campos(14).Trim

            VisibleDecimal = Campos(16).Trim
        Else
            Ceco1 = Campos(0).Trim
            Ceco2 = Campos(1).Trim
            Coco1 = Campos(2).Trim
            Coco2 = Campos(3).Trim
            Cuenta1 = Campos(4).Trim
            Cuenta2 = Campos(5).Trim

            Cdeb1 = Campos(6).Trim
            Cdeb2 = Campos(7).Trim

            If Campos.Length > 8 Then VisibleDecimal = Campos(8).Trim

        End If


        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        Dim ListaCuentas As New List(Of String)
        ' The case-insensitive set keeps each account once, in the order met while the records are
        ' sorted by Cuenta Contable.
        Dim CuentasVistas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ListaCecos As New List(Of String)
        Dim ListaCocos As New List(Of String)
        Dim Sb As New Text.StringBuilder

        Try
            With NsElect
                ' The account range is inclusive at both ends and compares against the field named
                ' "Cuenta Contable".
                .Filter("Cuenta Contable >=" & Cuenta1 & " and Cuenta Contable <=" & Cuenta2, 0, 2000000000, "", "") 'Filtro para que lea las cuentas que quiera
                .Sort("Cuenta Contable") 'Ordena
                .MoveFirst()

                Dim MiCuenta As String
                Do While Not .Eof
                    MiCuenta = .KField(2, 0).Trim
                    If MiCuenta <> "" AndAlso CuentasVistas.Add(MiCuenta) Then ListaCuentas.Add(MiCuenta)
                    .MoveNext()
                Loop
            End With

            'capta todos los cecos que estan en los asientos del rango para no hacer tantas lecturas posteriormente
            With NsCecos
                ' Equal bounds filter by equality, in the same way as the other range filters in
                ' this class.
                If Ceco1 <> Ceco2 Then
                    .Filter("Ceco >=" & Ceco1 & " and Ceco <=" & Ceco2, 0, 2000000000, "", "")
                Else
                    .Filter("Ceco =" & Ceco1, 0, 2000000000, "", "")
                End If
                .Sort("CECO")
                .MoveFirst()

                Do While Not .Eof
                    Dim MiCeco As String = .KField(1, 0).Trim
                    If MiCeco <> "" Then ListaCecos.Add(MiCeco)
                    .MoveNext()
                Loop
            End With

            'capta todos los cocos que estan en los asientos del rango para no hacer tantas lecturas posteriormente
            With NsCocos
                If Coco1 <> Coco2 Then
                    .Filter("Coco >=" & Coco1 & " and Coco <=" & Coco2, 0, 2000000000, "", "")
                Else
                    .Filter("Coco =" & Coco1, 0, 2000000000, "", "")
                End If
                .Sort("COCO")
                .MoveFirst()

                Do While Not .Eof
                    Dim MiCoco As String = .KField(1, 0).Trim
                    If MiCoco <> "" Then ListaCocos.Add(MiCoco)
                    .MoveNext()
                Loop
            End With

            ' Each account × Ceco × Coco combination issues its own filter: 5 accounts, 20 Cecos
            ' and 10 Cocos mean 1,000 filters on NsElect.
            For Each Cuenta In ListaCuentas
                Dim Mover As Boolean = False
                Dim TotCuenta As Double = 0
                For Each Ceco In ListaCecos
                    For Each Coco In ListaCocos
                        NsElect.Filter("Cuenta Contable =" & Cuenta & " and Ceco =" & Ceco & " and Coco =" & Coco, 0, 2000000000, "", "")
                        NsElect.MoveFirst()
                        If NsElect.RecordCount > 0 Then
                            ' The account header is written once, and only when the account's
                            ' first combination with records is found, so an account without any
                            ' matching pair writes nothing.
                            If Not Mover Then
                                Sb.Append("*_" & Cuenta & vbTab & GetTitulo(Cuenta, DatosDir, Empresa) & vbCrLf)
                                Mover = True
                            End If
                            Dim TotalCecoCoco As Double = 0
                            Dim Importe As Double
                            ' Every matching record is added to TotalCecoCoco as read, whatever
                            ' its side and whatever its date.
                            Do While Not NsElect.Eof
                                Importe = NsElect.KField(13, 0)

                                TotalCecoCoco = TotalCecoCoco + Importe
                                NsElect.MoveNext()
                            Loop

                            TotCuenta = TotCuenta + TotalCecoCoco
                            ' The first two columns (Cuenta and Título) are left empty; the last
                            ' two hold the pair's total and the account's running total.
                            Sb.Append(vbTab & vbTab & Ceco & vbTab & Coco & vbTab & TotalCecoCoco & vbTab & TotCuenta & vbCrLf)


                        End If
                    Next
                Next

            Next

            Dim Campos1 As String = "Cuenta,Título,Ceco,Coco,Importe,Saldo"
            Dim Formatos As String = "0,0,0,0,3,3"

            If VisibleDecimal = "0" Then
                Return Sb.ToString
            End If

            Dim Empresa1 As String = ""
            Dim tenant As String = ""
            Dim login As String = ""

            m_Separate(Empresa,
                            tenant, Empresa1, login)

            Return DoXML("Informe Eléctricas por Cuenta", Empresa1, Now.ToShortDateString, Campos1, Sb.ToString, Formatos, VisibleDecimal)

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsCecos.CloseDB()
            NsCocos.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Lists Melec movements grouped by CINI (field 22) for a date range, with the Ceco and Coco
    ''' titles of each movement. The long layout (more than 16 fields) reads CINI at 10, dates at 13
    ''' and 14 and the visible flag at 16. The short layout reads CINI at 4, dates at 5 and 6 and an
    ''' optional flag at 7. The Ceco and Coco values read here do not restrict the listing.
    ''' </summary>
    Function InformeXCini(Parametros As String) As String
        Dim Campos() As String = Split(Parametros, ",")
        If Campos.Length < 7 Then Return "ERROR: Parametros insuficientes para InformeXCini."
        Dim VisibleDecimal As String = "0"

        Dim Ceco1 As String
        Dim Ceco2 As String
        Dim Coco1 As String
        Dim Coco2 As String
        Dim Cini1 As String
        Dim Cini2 As String

        Dim Fe1 As String
        Dim Fe2 As String

        If Campos.Length > 16 Then

            Ceco1 = Campos(6).Trim
            Ceco2 = Campos(7).Trim
            Coco1 = Campos(8).Trim
            Coco2 = Campos(9).Trim
            Cini1 = Campos(10).Trim

            Fe1 = Campos(13).Trim
            Fe2 = Campos(14).Trim

            VisibleDecimal = Campos(16).Trim
        Else
            Ceco1 = Campos(0).Trim
            Ceco2 = Campos(1).Trim
            Coco1 = Campos(2).Trim
            Coco2 = Campos(3).Trim
            Cini1 = Campos(4).Trim

            Fe1 = Campos(5).Trim
            Fe2 = Campos(6).Trim

            If Campos.Length > 7 Then VisibleDecimal = Campos(7).Trim
        End If


        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        Dim ListaCini As New List(Of String) 'Creamos Lista
        Dim CinisVistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Sb As New Text.StringBuilder

        Dim Salto As Boolean = False

        Try
            ' --- Lista de CINI: toda la coleccion o uno concreto ---
            If Cini1 = "" Then
                NsElect.Filter("", 0, 2000000000, "", "")
                NsElect.Sort("CINI")
                NsElect.MoveFirst()

                Do While Not NsElect.Eof
                    ' CINIs are upper-cased before they enter the set, so "ab1" and "AB1" produce
                    ' a single group.
                    Dim MiCini As String = NsElect.KField(22, 0).Trim.ToUpperInvariant()
                    If MiCini <> "" AndAlso CinisVistos.Add(MiCini) Then ListaCini.Add(MiCini)
                    NsElect.MoveNext()
                Loop
            Else
                ListaCini.Add(Cini1.ToUpperInvariant())
            End If

            Dim Desde As Date = Fe1
            Dim Hasta As Date = Fe2

            For Each MiCini In ListaCini
                Dim TotalCini As Double = 0

                ' The upper-cased CINI is used in the filter expression.
                NsElect.Filter("Cini =" & MiCini, 0, 2000000000, "", "")
                NsElect.MoveFirst()

                If NsElect.RecordCount > 0 Then
                    If Salto Then Sb.Append("---" & vbCrLf)
                    Salto = True

                    ' The group header is written once the CINI has records, before any date test,
                    ' so a CINI with no movement in range still shows its header.
                    Sb.Append("*" & MiCini & vbTab & vbTab & vbTab & vbTab & vbCrLf)

                    Do While Not NsElect.Eof

                        Dim Fecha As Date = NsElect.KField(1, 0)

                        If Fecha >= Desde AndAlso Fecha <= Hasta Then
                            Dim MiCeco As String = NsElect.KField(20, 0).Trim
                            Dim MiCoco As String = NsElect.KField(21, 0).Trim
                            Dim Importe As Double = NsElect.KField(13, 0)

                            Sb.Append(vbTab)

                            ' Each Ceco and Coco is written as "code-title", with "NO EXISTE" as
                            ' the title when the code is missing from its table.
                            Sb.Append(MiCeco & "-" & GetTituloCecoCoco(MiCeco, "Ceco", NsCecos).Trim & vbTab)
                            Sb.Append(MiCoco & "-" & GetTituloCecoCoco(MiCoco, "Coco", NsCocos).Trim & vbTab)

                            Sb.Append(NsElect.KField(1, 0) & vbTab)
                            Sb.Append(NsElect.KField(3, 0) & vbTab)
                            Sb.Append(NsElect.KField(4, 0).Trim & vbTab)

                            ' Field 5 equal to "1" fills Debe; any other value leaves Debe empty
                            ' and writes the negated amount as Haber.
                            If NsElect.KField(5, 0) = "1" Then
                                Sb.Append(Importe & vbTab)
                            Else
                                Sb.Append(vbTab & (-Importe))
                            End If

                            ' TotalCini restarts for each CINI and adds field 13 as read on both
                            ' sides.
                            TotalCini = TotalCini + Importe
                            Sb.Append(vbTab & TotalCini & vbTab & NsElect.KField(2, 0) & vbCrLf)
                        End If

                        NsElect.MoveNext()
                    Loop
                End If
            Next

            Dim Campos1 As String = "Cini,Ceco,Coco,Fecha,Asiento,Descripción,Debe,Haber,Saldo,Cuenta"
            Dim Formatos As String = "0,0,0,0,8,0,3,3,3,0"

            If VisibleDecimal = "0" Then
                Return Sb.ToString
            End If

            Dim Empresa1 As String = ""
            Dim Tenant As String = ""
            Dim login As String = ""

            m_Separate(Empresa, Tenant, Empresa1, login)

            Return DoXML("Informe Eléctricas por CINI", Empresa1, Now.ToShortDateString, Campos1, Sb.ToString, Formatos, VisibleDecimal)

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsCecos.CloseDB()
            NsCocos.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Returns field 2 of the first record whose field named by CampoaFiltrar equals Valor, or "NO
    ''' EXISTE" when there is none. It filters the handle passed in, so the caller's earlier filter
    ''' and position on that handle are lost; callers pass a dedicated Cecos or Cocos handle that is
    ''' never iterated.
    ''' </summary>
    Private Function GetTituloCecoCoco(Valor As String, CampoaFiltrar As String, NsfCecoCoco As NSFile) As String
        Dim Ns1 As NSFile = NsfCecoCoco
        Ns1.Filter(CampoaFiltrar & " = " & Valor.Trim, 0, 2000000000, "", "")
        Ns1.MoveFirst()
        If Ns1.Eof = False Then
            Return Ns1.KField(2, 0).Trim

        Else
            Return "NO EXISTE"
        End If


    End Function

    ''' <summary>
    ''' Lists every Ceco in one of three formats chosen by Parametros: "1" gives code, title and a
    ''' "~"-joined detail followed by the Ceco's Cocos, "" gives "code TAB title~" with no line
    ''' break, and any other value gives code, title, code and field 6 after "@/".
    ''' </summary>
    Function LeerCecos(Parametros As String) As String
        Dim Sb As New Text.StringBuilder
        Dim NsfCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsfCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        Dim PasarCocos As Boolean = False
        Try
            If Parametros = "1" Then
                PasarCocos = True
            End If
            With NsfCecos
                .Filter("", 0, 2000000000, "", "")
                .MoveFirst()
                Do While Not NsfCecos.Eof
                    If PasarCocos Then

                        ' The detail is code~title~field 3~field 4, then "@/", then the
                        ' "@/"-terminated Coco entries that Traerinformaciondecocos builds from
                        ' the comma list in field 6.
                        Sb.Append(.KField(1, 0).Trim & vbTab & .KField(2, 0).Trim & vbTab & .KField(1, 0).Trim & _
                                "~" & .KField(2, 0).Trim & "~" & .KField(3, 0).Trim & "~" & .KField(4, 0).Trim & "@/" & _
                                Traerinformaciondecocos(.KField(6, 0).Trim, NsfCocos) & vbCrLf)

                    ElseIf Parametros.Trim = "" Then
                        Sb.Append(.KField(1, 0).Trim & vbTab & .KField(2, 0).Trim)
                        Sb.Append("~")
                    Else
                        Sb.Append(.KField(1, 0).Trim & vbTab & .KField(2, 0).Trim & vbTab & .KField(1, 0).Trim & "@/" & .KField(6, 0).Trim & vbCrLf)
                    End If


                    .MoveNext()
                Loop
            End With
            Return Sb.ToString
        Catch
        Finally
            NsfCecos.CloseDB()
            NsfCocos.CloseDB()
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Writes one line per Coco: its code, fields 2 to 4 and the comma list of Cecos whose field 6
    ''' names it, as found by CecosHabilitados. Returns "" on any error.
    ''' </summary>
    Function CONSULTARCECOSCOCOS(Parametros As String) As String
        Dim Sb As New Text.StringBuilder
        Dim NsfCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsfCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        Try
            With NsfCocos
                .Filter("", 0, 2000000000, "", "")
                .MoveFirst()
                Do While Not NsfCocos.Eof
                    Dim Miscecos As String = .KField(1, 0).Trim
                    ' CecosHabilitados scans the whole Cecos table once per Coco, so the cost
                    ' grows with the product of the two table sizes.
                    Sb.Append(Miscecos & vbTab & .KField(2, 0).Trim & vbTab & .KField(3, 0).Trim & vbTab & .KField(4, 0).Trim & vbTab & CecosHabilitados(Miscecos, NsfCecos) & vbCrLf)
                    .MoveNext()
                Loop
            End With


            Return Sb.ToString

        Catch
            Return ""
        Finally
            NsfCecos.CloseDB()
            NsfCocos.CloseDB()

        End Try
    End Function

    ''' <summary>
    ''' Returns the comma-joined codes of every Ceco whose field 6 list contains Coco after trimming
    ''' each entry, so " 7" in "5, 7" matches "7". The comparison is case-sensitive; Exit For adds a
    ''' Ceco only once even if the list names the Coco twice. Returns "" when none match, and leaves
    ''' the handle with an empty filter at end of file.
    ''' </summary>
    Private Function CecosHabilitados(Coco As String, NsfCecos As NSFile) As String
        Dim Sb As New Text.StringBuilder
        Dim Asignados() As String
        With NsfCecos
            .Filter("", 0, 2000000000, "", "")
            .MoveFirst()
            Do While Not NsfCecos.Eof
                Asignados = Split(.KField(6, 0).Trim, ",")
                For i As Integer = 0 To Asignados.Length - 1
                    If Asignados(i).Trim = Coco Then
                        If Sb.Length > 0 Then Sb.Append(",")
                        Sb.Append(.KField(1, 0).Trim)
                        Exit For
                    End If
                Next

                .MoveNext()
            Loop
        End With


        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Checks Melec and EXTRA for four kinds of issue: incompatible Ceco and Coco, account
    ''' incompatible with the Coco, missing analytic detail, and missing required CINI. Each kind
    ''' collects rows in its own builder, and InformeComprobacion assembles them into one text.
    ''' </summary>
    Function ComprobarDatosCecoCocos() As String
        Dim NsElect As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsPlan As New NSFile(Plan1, Reflection.Assembly.GetExecutingAssembly)
        Dim NsExtra As New NSFile(Extra1, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        ' Builders 1 to 4 hold one issue kind each, in the order InformeComprobacion prints them.
        Dim SbErrores(4) As Text.StringBuilder
        For i As Integer = 0 To SbErrores.Length - 1
            SbErrores(i) = New Text.StringBuilder
        Next

        Try
            With NsElect

                .Filter("", 0, 2000000000, "", "")
                .MoveFirst()
                Do While Not .Eof
                    Dim CecoE As String = .KField(20, 0).Trim
                    Dim CocoE As String = .KField(21, 0).Trim
                    Dim Cini As String = .KField(22, 0).Trim
                    Dim Asiento As String = .KField(2, 0).Trim
                    Dim Cuenta As String = .KField(3, 0).Trim
                    Dim Importe As String = .KField(13, 0).Trim

                    ' Only records whose field 3 converts to a value from 1 to 99989 are checked.
                    If EsAsientoComprobable(Cuenta) Then
                        If Not CecoCocoCompatible(CecoE, CocoE, NsCecos) Then
                            SbErrores(1).Append(Asiento & vbTab & Cuenta & vbTab & Importe & vbTab & CecoE & vbTab & CocoE & vbTab & "El ceco y el coco no son compatibles." & vbCrLf)
                        End If
                        ' NsCecos is filtered again because CecoCocoCompatible left it positioned;
                        ' a Ceco whose field 5 contains the text "CINI" makes an empty CINI an
                        ' issue.
                        NsCecos.Filter("Ceco =" & CecoE, 0, 2000000000, "", "")
                        NsCecos.MoveFirst()
                        If Not NsCecos.Eof Then
                            If Cini = "" Then
                                If InStr(NsCecos.KField(5, 0), "CINI") <> 0 Then
                                    SbErrores(4).Append(Asiento & vbTab & Cuenta & vbTab & Importe & vbTab & CecoE & vbTab & CocoE & vbTab & "Cini obligatorio." & vbCrLf)

                                End If
                            End If
                        End If


                        Dim CuentasCompatibles As String = ""
                        ' The record's field 2 is checked against the Coco's comma list of account
                        ' prefixes, and that list comes back through CuentasCompatibles and is
                        ' quoted in the message.
                        If Not CuentaCompatibleConCoco(Asiento, CocoE, NsCocos, CuentasCompatibles) Then
                            SbErrores(2).Append(Asiento & vbTab & Cuenta & vbTab & Importe & vbTab & CecoE & vbTab & CocoE & vbTab & "No es compatible la cuenta contable con el coco. Cuentas compatibles: " & CuentasCompatibles & vbCrLf)
                        End If
                    End If

                    .MoveNext()
                Loop
            End With

            ' The second pass starts only after the loop over NsElect has finished, because
            ' ExisteAnalitica below replaces NsElect's filter and position. Each entry of the
            ' CtasAnalitica total is used as an account prefix in the EXTRA filter.
            Dim Cuentas() As String = Split(GetTotal("CtasAnalitica", DatosDir, Empresa), ",")
            For i As Integer = 0 To Cuentas.Length - 1
                Dim miCuenta As String = Cuentas(i).Trim
                If miCuenta <> "" Then
                    With NsExtra
                        .Filter("cuenta =" & miCuenta & "*", 0, 2000000000, "", "")
                        .MoveFirst()
                        Do While Not .Eof
                            Dim Cuenta As String = .KField(2, 0).Trim
                            Dim Asiento As String = .KField(3, 0).Trim
                            ' EXTRA's field 3 must pass the same 1 to 99989 range as in the first
                            ' pass.
                            If EsAsientoComprobable(Asiento) Then
                                ' While NsPlan is the With target, EXTRA fields are read through
                                ' NsExtra by name.
                                With NsPlan
                                    .Filter("cuenta =" & Cuenta, 0, 2000000000, "", "")
                                    .MoveFirst()
                                    If Not .Eof Then
                                        ' When PLANC field 6 is "1", a zero in EXTRA field 18 is
                                        ' reported as well; otherwise only a non-zero field 18
                                        ' with no matching Melec record is reported.
                                        If .KField(6, 0).Trim = "1" Then
                                            'Debe tener obligatoriamente analítica
                                            If Val(NsExtra.KField(18, 0)) = 0 Then
                                                'No tiene analítica
                                                SbErrores(3).Append(Cuenta & vbTab & Asiento & vbTab & NsExtra.KField(6, 0).Trim & vbTab & vbTab & vbTab & "No existe detalle analítico." & vbCrLf)
                                            Else
                                                If Not ExisteAnalitica(NsElect, NsExtra.KField(18, 0).Trim) Then
                                                    'No tiene analíticas
                                                    SbErrores(3).Append(Cuenta & vbTab & Asiento & vbTab & NsExtra.KField(6, 0).Trim & vbTab & vbTab & vbTab & "No existe detalle analítico." & vbCrLf)
                                                End If

                                            End If

                                        Else
                                            'No es obligatorio
                                            If Val(NsExtra.KField(18, 0)) <> 0 Then
                                                If Not ExisteAnalitica(NsElect, NsExtra.KField(18, 0).Trim) Then
                                                    'No tiene analíticas
                                                    SbErrores(3).Append(Cuenta & vbTab & Asiento & vbTab & NsExtra.KField(6, 0).Trim & vbTab & vbTab & vbTab & "No existe detalle analítico." & vbCrLf)
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            End If
                            ' The inner With has ended, so this MoveNext advances NsExtra.
                            .MoveNext()
                        Loop

                    End With
                End If
            Next

            Return InformeComprobacion(SbErrores)

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsElect.CloseDB()
            NsPlan.CloseDB()
            NsExtra.CloseDB()
            NsCecos.CloseDB()
            NsCocos.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' True only when the Ceco exists and its field 6 comma list contains Coco after trimming; a
    ''' Ceco missing from the table counts as incompatible. With field 6 "5, 7", Coco "7" is
    ''' compatible and "8" is not.
    ''' </summary>
    Private Function CecoCocoCompatible(Ceco As String, Coco As String, NsfCecos As NSFile) As Boolean
        With NsfCecos
            .Filter("Ceco =" & Ceco, 0, 2000000000, "", "")
            .MoveFirst()
            If .Eof Then
                Return False
            Else
                Dim cecosasoc As String = .KField(6, 0).Trim
                Dim MiCeco1() As String = Split(cecosasoc, ",")
                For i As Integer = 0 To MiCeco1.Length - 1
                    If MiCeco1(i).Trim = Coco Then
                        Return True
                    End If
                Next

                Return False
            End If
        End With

    End Function

    ''' <summary>
    ''' True when Cuenta starts with any non-empty entry of the Coco's field 4 comma list: with
    ''' "62,63" and Cuenta "6280001", Left gives "62" and it matches. Empty entries from ",," are
    ''' skipped. A missing Coco returns False with CuentasCompatibles set to "", and an empty list
    ''' also returns False.
    ''' </summary>
    Private Function CuentaCompatibleConCoco(Cuenta As String, Coco As String, NsfCocos As NSFile, ByRef CuentasCompatibles As String) As Boolean
        With NsfCocos
            .Filter("Coco =" & Coco, 0, 2000000000, "", "")
            .MoveFirst()
            If .Eof Then
                CuentasCompatibles = ""
                Return False
            Else
                CuentasCompatibles = .KField(4, 0).Trim
                Dim Compatible() As String = Split(CuentasCompatibles, ",")
                For i As Integer = 0 To Compatible.Length - 1
                    Dim CuentaCompatible As String = Compatible(i).Trim
                    If CuentaCompatible <> "" Then
                        If Left(Cuenta, Len(CuentaCompatible)) = CuentaCompatible Then
                            Return True
                        End If
                    End If
                Next

                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' A value that Val reads as 0, including non-numeric text, returns False without touching the
    ''' handle; otherwise the caller's handle is filtered on analitica, which replaces its current
    ''' filter and position.
    ''' </summary>
    Private Function ExisteAnalitica(Nsfel As NSFile, Analitica As String) As Boolean
        If Val(Analitica) = 0 Then Return False
        Nsfel.Filter("analitica =" & Analitica, 0, 2000000000, "", "")
        Nsfel.MoveFirst()
        Return (Nsfel.RecordCount > 0)
    End Function

    ''' <summary>
    ''' Val reads the leading number, so "12" and "12abc" pass, while "0", "abc" and "99990" do not;
    ''' accepted values run from 1 up to just below 99990.
    ''' </summary>
    Private Function EsAsientoComprobable(Asiento As String) As Boolean
        Return Val(Asiento) > 0 AndAlso Val(Asiento) < 99990
    End Function

    ''' <summary>
    ''' Writes each non-empty issue kind under a "*_" header in the fixed order 1, 2, 3, 4, with a
    ''' blank line after each of the first three, and a single no-incidents line when all four are
    ''' empty.
    ''' </summary>
    Private Function InformeComprobacion(SbErr() As Text.StringBuilder) As String
        Dim Sb As New Text.StringBuilder
        If SbErr(1).Length > 0 Then
            Sb.Append("*_Cecos y cocos no compatibles" & vbCrLf)
            Sb.Append(SbErr(1).ToString)
            Sb.Append(vbCrLf)
        End If

        If SbErr(2).Length > 0 Then
            Sb.Append("*_Cuenta contable no compatible" & vbCrLf)
            Sb.Append(SbErr(2).ToString)
            Sb.Append(vbCrLf)
        End If

        If SbErr(3).Length > 0 Then
            Sb.Append("*_No hay detalle analítico del diario" & vbCrLf)
            Sb.Append(SbErr(3).ToString)
            Sb.Append(vbCrLf)
        End If
        If SbErr(4).Length > 0 Then
            Sb.Append("*_Movimientos sin Cini Obligatorio" & vbCrLf)
            Sb.Append(SbErr(4).ToString)

        End If

        If Sb.Length = 0 Then
            Sb.Append("No se encontraron incidencias." & vbCrLf)
        End If

        Return Sb.ToString
    End Function

    ''' <summary>
    ''' For each entry of the comma list, filters the Cocos handle and appends code~title~field
    ''' 3~field 5 followed by "@/". Entries are not trimmed, so a list written with spaces after its
    ''' commas is looked up with a leading space.
    ''' </summary>
    Private Function Traerinformaciondecocos(Losdatos As String, NsfCocos As NSFile) As String
        Dim Cocos() As String = Split(Losdatos, ",")
        Dim Sb As New Text.StringBuilder
        With NsfCocos
            For i As Integer = 0 To Cocos.Length - 1
                .Filter("coco =" & Cocos(i), 0, 2000000000, "", "")
                .MoveFirst()
                Sb.Append(Cocos(i) & "~" & .KField(2, 0).Trim & "~" & .KField(3, 0).Trim & "~" & .KField(5, 0).Trim & "@/")
            Next
        End With

        Return Sb.ToString
    End Function


    ''' <summary>
    ''' With an empty Parametros, lists every Coco as "code TAB title~"; otherwise it filters on
    ''' ceco equal to Parametros and appends "code TAB title" with no separator between rows. The
    ''' handle is closed inside the With, before the text is returned.
    ''' </summary>
    Function LeerCocos(Parametros As String) As String
        Dim Sb As New Text.StringBuilder
        Dim NsfCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        With NsfCocos
            If (Parametros.Trim = "") Then
                .Filter("", 0, 2000000000, "", "")
            Else
                .Filter("ceco =" & Parametros, 0, 2000000000, "", "")
            End If

            .MoveFirst()
            Do While Not .Eof

                Sb.Append(.KField(1, 0).Trim & vbTab & .KField(2, 0).Trim)
                If (Parametros.Trim = "") Then
                    Sb.Append("~")
                End If

                .MoveNext()
            Loop
            .CloseDB()
        End With


        Return Sb.ToString
    End Function

    ''' <summary>
    ''' Expects "ceco=coco" and returns month-by-month totals of Melec amounts for that Ceco, and
    ''' for the Coco when one is given. The result is the header text, a "|", and then the rows. A
    ''' parameter without "=" makes aPar(1) fail inside the Try, so it comes back as "ERROR: ".
    ''' </summary>
    Public Function GetCentroCosto(ByVal parametros As String) As String
        Dim aPar() As String
        aPar = Split(parametros, "=")

        Dim Sb As New StringBuilder
        Dim MiFiltro As String = "Ceco =" & aPar(0)
        Dim NsfElectricas As New NSFile(Elect, Reflection.Assembly.GetExecutingAssembly)
        Dim NsfCecos As New NSFile(Cecos, Reflection.Assembly.GetExecutingAssembly)
        Dim NsfCocos As New NSFile(Cocos, Reflection.Assembly.GetExecutingAssembly)

        ' Rows 1 to 15 hold the buckets, and row 0 stays zero as the starting point of the
        ' cumulative column. Column 2 is the side-1 sum, column 3 the negated sum of the other
        ' side, column 4 their rounded net and column 5 the running total.
        Dim AMontar(15, 5) As Double

        Try
            'Titulo
            Dim cabecera1 As String

            'Titulo Coco
            Dim cabecera2 As String

            If Trim(aPar(0)) <> "" Then
                NsfCecos.Filter("Ceco =" & aPar(0), 0, 2000000000, "", "")
                NsfCecos.MoveFirst()

                ' The Ceco header is fields 2, 3 and 4 of the Ceco, each followed by "~"; when no
                ' Ceco is given it is "~~".
                cabecera1 = NsfCecos.KField(2, 0).Trim & "~" & NsfCecos.KField(3, 0).Trim & "~" & NsfCecos.KField(4, 0).Trim & "~"
            Else
                cabecera1 = "~~"
            End If

            If Trim(aPar(1)) <> "" Then
                ' A non-empty Coco narrows the Melec filter as well as supplying the second
                ' header.
                MiFiltro = MiFiltro & " and Coco =" & aPar(1)
                NsfCocos.Filter("Coco =" & aPar(1), 0, 2000000000, "", "")
                NsfCocos.MoveFirst()

                cabecera2 = NsfCocos.KField(2, 0).Trim & "~" & NsfCocos.KField(3, 0).Trim & "~" & NsfCocos.KField(5, 0).Trim
            Else
                cabecera2 = "~~"
            End If

            NsfElectricas.Filter(MiFiltro, 0, 2000000000, "", "")
            NsfElectricas.MoveFirst()

            Dim Modificador As Integer
            ' With no records, 12 zero rows labelled MES(1) to MES(12) are returned; otherwise 15
            ' rows labelled MES(0) to MES(14).
            If NsfElectricas.RecordCount = 0 Then
                Dim i As Integer
                For i = 1 To 12
                    Sb.Append(MES(i) & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbCrLf)
                Next
            Else
                NsfElectricas.Sort("FECHA")
                NsfElectricas.MoveFirst()

                Dim Ceco As String = aPar(0)

                Dim Ref As String

                Dim Orden As String

                Dim Signo As String

                Dim Suma As Double


                Do While Not NsfElectricas.Eof

                    ' Field 8 decides the bucket: "A" goes to row 1, "B" to row 14, "C" to row 15,
                    ' and any other value to the row after its month.
                    Ref = NsfElectricas.KField(8, 0)
                    Select Case Ref
                        Case "A"
                            Modificador = 0

                        Case "B"
                            Modificador = 13

                        Case "C"
                            Modificador = 14

                        Case Else
                            ' Month of field 1 gives 1 to 12, so January lands in row 2.
                            Modificador = Month(NsfElectricas.KField(1, 0))
                    End Select

                    Orden = NsfElectricas.KField(5, 0)


                    ' A March record of 100 with field 5 "1" and another of 30 on the other side
                    ' leave row 4 with 100 in column 2, -30 in column 3 and 70 in column 4.
                    If Orden = "1" Then


                        Suma = NsfElectricas.KField(13, 0)
                        AMontar(Modificador + 1, 2) = AMontar(Modificador + 1, 2) + Suma
                    Else
                        Suma = -NsfElectricas.KField(13, 0)
                        AMontar(Modificador + 1, 3) = AMontar(Modificador + 1, 3) + Suma
                    End If

                    ' The net is recalculated from the bucket's current sums after every record
                    ' and rounded to two decimals with RoundD.
                    AMontar(Modificador + 1, 4) = RoundD((AMontar(Modificador + 1, 2) + AMontar(Modificador + 1, 3)), 2)

                    NsfElectricas.MoveNext()
                Loop

                For i As Integer = 0 To 14
                    Sb.Append(MES(i) & vbTab)
                    Sb.Append(AMontar(i + 1, 2) & vbTab)

                    Sb.Append(AMontar(i + 1, 3) & vbTab)

                    Sb.Append(AMontar(i + 1, 4) & vbTab)

                    ' The running total adds each bucket's net to the row above: an "A" net of 10
                    ' and a January net of 70 give 10 in row 1 and 80 in row 2.
                    AMontar(i + 1, 5) = AMontar(i, 5) + AMontar(i + 1, 4)

                    Sb.Append(AMontar(i + 1, 5) & vbTab)
                    Sb.Append(vbCrLf)
                Next
            End If

            ' The two header parts are joined directly, and a single "|" separates them from the
            ' rows.
            Return cabecera1 & cabecera2 & "|" & Sb.ToString

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NsfElectricas.CloseDB()
            NsfCecos.CloseDB()
            NsfCocos.CloseDB()
        End Try
    End Function


End Class
