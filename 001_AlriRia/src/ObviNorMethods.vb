Imports System.Text
Imports System.IO
Imports System
Imports System.IO.Compression
Imports System.Web.HttpServerUtility
Imports System.Math
Imports System.Web.UI
Imports System.Web
Imports System.Xml
Imports NSFileControl4
Imports System.Text.Json

Partial Friend Class ObviNor

    ''' <summary>
    ''' Builds a tab-separated listing with one row per Extra record, each ending in vbCr. Reading
    ''' starts where Extra.SeekKey lands for Fecha/Asiento and stops when a row's date is later than
    ''' Fecha, or has the same date with KField(3) after Asiento, or when the row count passes
    ''' MaxLineas(False). Rows are grouped by KField(3), with a "Total Asiento" row per group and a
    ''' closing "Total Diario" row. Returns "" when GetCierre finds Fecha on or before FechaLimite.
    ''' </summary>
    Public Function ImprimeAsientoPdf(Empresa As String, Fecha As String, Asiento As String) As String
        Dim CuentaAnt As String
        Dim AcumDebe, AcumHaber As Double
        Dim Renglon As Integer
        Dim Debe As Double = 0.0R
        Dim Haber As Double = 0.0R
        Dim CuentaActiva As Boolean
        Dim CtaAnt As String = ""
        Dim TitCta As String = ""
        Dim CambioCuenta As Boolean = True
        Dim Ejercicio As String

        Dim lbImprimeDiario, lbImprimeReferencia, lbImprimeCanal As Boolean
        Dim lsReferencia As String = ""
        Dim lsCanal As String = ""
        Dim lsDiario As String = ""
        Dim x As Boolean

        ' Avisar is False, so a closed date never raises here; the caller just gets an empty
        ' string.
        If GetCierre(Fecha, Empresa, False) Then Return ""
        Ejercicio = Fecha
        ' A five-character date such as "15/03" takes its year from GetTotal("AÑO") before CDate
        ' parses it, so both the stop date here and the seek key at 64 use the same full date.
        If Len(Ejercicio) = 5 Then
            Ejercicio = Ejercicio & "/" & GetTotal("AÑO", "")
        End If
        Dim clave As Date = CDate(Ejercicio)
        Dim clave2 As String = Asiento
        ' With these fixed values PorDiario ends up False, so the KField(8) range check at 110 is
        ' skipped and every row reached is listed.
        Dim lcDiaIni = "1"
        Dim lcDiaFin = "C"
        lbImprimeDiario = False
        lbImprimeReferencia = False
        lbImprimeCanal = False

        Dim PorDiario As Boolean

        If lcDiaIni = "1" And lcDiaFin = "C" Then PorDiario = False Else PorDiario = True

        Dim mycontador As Integer

        Dim SQL As New StringBuilder
        Dim Extra, Planc As NSFile
        Extra = New NSFile
        Planc = New NSFile

        OpenTable(Extra, Empresa, "Extra")
        OpenTable(Planc, Empresa, "Planc")
        Extra.Index = 1
        ' The seek key has two parts, the completed date and the asiento text, in that order.
        Dim clave0(1) As String
        clave0(0) = Fecha
        clave0(1) = Asiento
        If Len(clave0(0)) = 5 Then
            clave0(0) = clave0(0) & "/" & GetTotal("AÑO", "")
        End If
        Extra.SeekKey(clave0)

        '***************Diario

        If lbImprimeReferencia Then lsReferencia = vbTab & "Referencia"
        If lbImprimeCanal Then lsCanal = vbTab & "Canal"
        If lbImprimeDiario Then lsDiario = vbTab & "Diario"

        ' The header starts with "*". Each optional column is added only when its lbImprime flag
        ' is set, and every data and total row below adds the same number of tab cells so the
        ' Debe/Haber columns stay aligned.
        SQL.Append("*Apte" & vbTab & "Cuenta" & vbTab & "Titulo" & vbTab & "Fecha" & vbTab & "Asiento" & vbTab & "Descripción" & lsReferencia & lsCanal & lsDiario & vbTab & "Debe" & vbTab & "Haber" & vbCr)
        If (Not Debe = 0) Or (Not Haber = 0) Then
            If lbImprimeReferencia Then lsReferencia = vbTab
            If lbImprimeCanal Then lsCanal = vbTab
            If lbImprimeDiario Then lsDiario = vbTab
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Acumulados anteriores" & lsReferencia & lsCanal & lsDiario & vbTab & Debe & vbTab & Haber & vbCr)

        End If

        ' Seeding CuentaAnt with the first row's KField(3) keeps a group total from being written
        ' before any row has been listed.
        CuentaAnt = Extra.KField(3)

        Do While Not Extra.Eof
            ' A change in KField(3) closes the previous group, but only if its sums are non-zero.
            ' CuentaActiva = True records that the group was just closed. It is reset at 129 for
            ' every printed row, so the final total at 159 is written only for rows printed after
            ' the last break.
            If Not Extra.KField(3) = CuentaAnt And CambioCuenta Then
                If AcumDebe <> 0 Or AcumHaber <> 0 Then
                    CuentaActiva = True
                    If lbImprimeReferencia Then lsReferencia = vbTab
                    If lbImprimeCanal Then lsCanal = vbTab
                    If lbImprimeDiario Then lsDiario = vbTab
                    SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Asiento" & lsReferencia & lsCanal & lsDiario & vbTab & CStr(AcumDebe) & vbTab & CStr(AcumHaber) & vbCr)
                    SQL.Append(vbCr)
                    AcumDebe = 0
                    AcumHaber = 0
                End If
                CuentaAnt = Extra.KField(3)

                ' This check only runs at a group boundary, so the listing can stop between groups
                ' before the per-row check at 119 is reached.
                If Renglon > MaxLineas(False) Then
                    Exit Do
                End If
            End If
            Dim fecha0 As Date = CDate(Extra.KField(1))

            ' KField(3) is compared with clave2 as text, not as a number: with clave2 "9", a
            ' same-date row whose KField(3) is "10" sorts before it and does not stop the loop.
            If fecha0 > clave OrElse (fecha0 = clave AndAlso Extra.KField(3) > clave2) Then
                Exit Do
            End If
            x = False
            If PorDiario Then

                Dim lnDiario As String = Extra.KField(8)
                ' lnDiario is compared as text against "1" and "C". Rows outside that range jump
                ' to Siguiente without being counted.
                If lnDiario < lcDiaIni Or lnDiario > lcDiaFin Then
                    x = True
                End If
            End If
            If x Then GoTo Siguiente
            ' Renglon and mycontador grow before the Debe/Haber type is checked. For example, if
            ' the third row has KField(5) "3", the printed row numbers run 1, 2, 4, and that row
            ' still uses up one of MaxLineas.
            Renglon = Renglon + 1
            If Renglon > MaxLineas(False) Then Exit Do
            mycontador += 1
            CtaAnt = Extra.KField(2)
            ' A BookMark of 0 after the seek is treated as no match, and the title column then
            ' shows "Cuenta inexistente".
            Planc.SeekKey(CtaAnt, NSFile.SeekEnum.adseekfirsteq)
            If Planc.BookMark = 0 Then
                TitCta = "Cuenta inexistente"
            Else
                TitCta = Planc.KField(2)
            End If

            CuentaActiva = False
            If lbImprimeCanal Then
                lsCanal = vbTab & Extra.KField(14)
            End If
            If lbImprimeReferencia Then
                lsReferencia = vbTab & Extra.KField(22)
            End If
            If lbImprimeDiario Then
                lsDiario = vbTab & Extra.KField(8)
            End If

            ' Type "1" puts KField(6) in the Debe column and type "2" puts it one tab further, in
            ' Haber. Each amount feeds both the group sums (AcumDebe/AcumHaber) and the listing
            ' totals (Debe/Haber). Any other type adds no text and no amount.
            Select Case Extra.KField(5)
                Case "1"
                    SQL.Append(mycontador & vbTab & Extra.KField(2) & vbTab & TitCta & vbTab & Extra.KField(1) & vbTab & Extra.KField(3) & vbTab & Extra.KField(4) & lsReferencia & lsCanal & lsDiario & vbTab & Extra.KField(6) & vbCr)
                    AcumDebe += CDbl(Extra.KField(6))
                    Debe += CDbl(Extra.KField(6))
                Case "2"
                    SQL.Append(mycontador & vbTab & Extra.KField(2) & vbTab & TitCta & vbTab & Extra.KField(1) & vbTab & Extra.KField(3) & vbTab & Extra.KField(4) & lsReferencia & lsCanal & lsDiario & vbTab & vbTab & Extra.KField(6) & vbCr)
                    AcumHaber += CDbl(Extra.KField(6))
                    Haber += CDbl(Extra.KField(6))
            End Select
Siguiente:
            Extra.MoveNext()
        Loop

        ' Both tables are closed here; only the accumulated variables are used after this point.
        Extra.CloseDB()
        Planc.CloseDB()
        If lbImprimeReferencia Then lsReferencia = vbTab
        If lbImprimeCanal Then lsCanal = vbTab
        If lbImprimeDiario Then lsDiario = vbTab
        ' The last group is closed here unless the loop already closed it. When nothing was
        ' printed, this row shows zero sums.
        If CambioCuenta And Not CuentaActiva Then
            SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Asiento" & lsReferencia & lsCanal & lsDiario & vbTab & CStr(AcumDebe) & vbTab & CStr(AcumHaber) & vbCr)
        End If
        ' Debe and Haber cover every printed row across all groups, so this row equals the sum of
        ' all group totals.
        SQL.Append(vbTab & vbTab & vbTab & vbTab & vbTab & "Total Diario" & lsReferencia & lsCanal & lsDiario & vbTab & CStr(Debe) & vbTab & CStr(Haber) & vbCr)
        If lbImprimeReferencia Then lsReferencia = ",0"
        If lbImprimeCanal Then lsCanal = ",0"
        If lbImprimeDiario Then lsDiario = ",0"

        Dim Ins As String = "0,20,0,0,63,0" & lsReferencia & lsCanal & lsDiario & ",3,3"
        Return SQL.ToString
    End Function
    ''' <summary>
    ''' Short overload: fills the IVA, cartera, analítica and retenciones collections with empty
    ''' ones and calls the full GA, passing them in the same order the long overload uses.
    ''' </summary>
    Function GrabaAsiento(Empresa As String, Fecha As String, Asiento As String, Aptes As Collection) As String

        Dim ApteIva, ApteCar, ApteRete, ApteAnali As New Collection
        Dim Gra As WSGrabarAsiento
        Gra = New WSGrabarAsiento(ConfigDir(), DatosDir(""), Empresa, False)
        Return Gra.GA(Fecha, Asiento, Aptes, ApteIva, ApteCar, ApteAnali, ApteRete)
    End Function

    ''' <summary>
    ''' Creates a new WSGrabarAsiento for every call from ConfigDir(), DatosDir("") and Empresa, and
    ''' returns GA's string unchanged.
    ''' </summary>
    Function GrabaAsiento(Empresa As String, Fecha As String, Asiento As String, Aptes As Collection, AptesIva As Collection, AptesCartera As Collection, AptesAnali As Collection, AptesReten As Collection) As String
        Dim Gra As WSGrabarAsiento
        Gra = New WSGrabarAsiento(ConfigDir(), DatosDir(""), Empresa, False)
        Return Gra.GA(Fecha, Asiento, Aptes, AptesIva, AptesCartera, AptesAnali, AptesReten)

    End Function


    ''' <summary>
    ''' True when Fecha falls on or before the company's FechaLimite, the date up to which nothing may
    ''' be posted any more (GrabarAsiento refuses such dates). With Avisar, that case raises the same
    ''' message instead.
    ''' </summary>
    Private Function GetCierre(Fecha As String, Empresa As String, Avisar As Boolean) As Boolean
        Dim FechaLimite As String = GetTotal("FechaLimite", Empresa)
        If Len(Fecha) = 5 Then Fecha = Fecha & "/" & GetTotal("AÑO", Empresa)
        ' If either string is not a valid date, the result is False, so an unset FechaLimite
        ' leaves every date open. Equal dates count as closed.
        If Not IsDate(FechaLimite) OrElse Not IsDate(Fecha) OrElse CDate(Fecha) > CDate(FechaLimite) Then Return False
        If Avisar Then Err.Raise(50500, , "No se puede contabilizar antes de " & CDate(FechaLimite))
        Return True
    End Function

    ''' <summary>
    ''' LoadEmpresa sets the shared EmpName field as a side effect, and GetFInicio then receives it.
    ''' Returns "" when the XML names no usable company.
    ''' </summary>
    Public Function FechaInicio(RDR As XmlTextReader) As String

        If Not LoadEmpresa(RDR) Then Return ""
        Return GetFInicio(DatosDir(""), EmpName)
    End Function
    ''' <summary>
    ''' Needs LoadEmpresa to succeed first; GetFFin itself reads its settings through GetTotal with
    ''' an empty company argument.
    ''' </summary>
    Function FechaFin(RDR As XmlTextReader) As String
        If Not LoadEmpresa(RDR) Then Return ""
        Return GetFFin()
    End Function

    Function FechaFin(Empresa As String) As String
        ' EmpName is set before the check, so it keeps the rejected path even when "" is returned.
        ' DentroDeDatos rejects names that resolve outside the data directory, such as ones
        ' containing "..\" segments.
        EmpName = DatosDir("") & Empresa & ".nst"
        If Not DentroDeDatos(EmpName) Then Return ""
        Return GetFFin()
    End Function

    ''' <summary>
    ''' Works out the last day of the fiscal year from the Año and Apertura settings, returning it
    ''' through the function name.
    ''' </summary>
    Function GetFFin() As String
        Dim lcyear, lcexercise, lcYearF, MesF As String

        lcyear = GetTotal("Año", "")
        lcexercise = GetTotal("Apertura", "")



        ' Apertura is compared as text. With Apertura "04", the year ends on getlastday(3, Año+1)
        ' in month "03" of the following year, with that year formatted to at least two digits.
        ' With "01" or lower, it ends on 31/12 of Año.
        If lcexercise > "01" Then
            MesF = Format(CInt(lcexercise) - 1, "00")
            lcYearF = Format(CInt(lcyear) + 1, "00")
            GetFFin = getlastday(CInt(MesF), CInt(lcYearF)) & "/" & MesF & "/" & lcYearF

        Else
            GetFFin = "31/12/" & lcyear

        End If
    End Function
    ''' <summary>
    ''' Looks only at the first EMPRESA element; any other elements before it are skipped. Returns
    ''' True only when the name is non-blank, the resulting .nst path is inside the data directory,
    ''' and the file has a length greater than 0. A missing file makes FileLen throw, which returns
    ''' False. EmpName stays set even on the later False results.
    ''' </summary>
    Function LoadEmpresa(RDR As XmlTextReader) As Boolean
        Dim NomEmp, CNode As String

        Do While RDR.Read()
            RDR.MoveToContent()
            If RDR.NodeType = XmlNodeType.Element Then
                CNode = UCase(RDR.Name)
                Select Case CNode
                    Case "EMPRESA"
                        ' Read moves onto the element's text node before getEmp reads it.
                        RDR.Read()
                        NomEmp = getEmp(RDR).Trim
                        If Trim(NomEmp) = "" Then Return False
                        EmpName = DatosDir("") & NomEmp & ".nst"
                        If Not DentroDeDatos(EmpName) Then Return False
                        Try
                            If FileLen(EmpName) > 0 Then
                                Return True
                            End If
                        Catch
                            Return False
                        End Try
                        Return False
                End Select
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Reads the whole document before acting, so with repeated elements the last EMPRESA, CUENTA,
    ''' TITULO or TABLA wins; TABLA defaults to "PLANC". Without an EMPRESA element, EmpName keeps
    ''' the value left by an earlier call on this object. Returns the account code used, or "" if
    ''' the company path is rejected.
    ''' </summary>
    Function CrearCTA(RDR As XmlTextReader) As String
        Dim cuenta As String = ""
        Dim Titulo As String = ""
        Dim DesTabla As String = "PLANC"


        Do While RDR.Read()
            RDR.MoveToContent()
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        EmpName = DatosDir("") & getEmp(RDR) & ".nst"
                        If Not DentroDeDatos(EmpName) Then Return ""


                    Case "CUENTA"
                        RDR.Read()
                        cuenta = RDR.Value

                    Case "TITULO"
                        RDR.Read()
                        Titulo = RDR.Value

                    Case "TABLA"
                        RDR.Read()
                        DesTabla = RDR.Value

                End Select
            End If
        Loop

        Dim Cta As NSFile = New NSFile
        OpenTable(Cta, EmpName, DesTabla)

        Dim NuevaCTa As String = ""

        ' A "*" in the code asks for the next free number under the prefix before it. The prefix
        ' is padded with 9s to MaxAux, the table seeks the key before that, and 1 is added. For
        ' example, "4300*" with MaxAux 8 seeks before "43009999"; if that key is "43000012", the
        ' new code is "43000013" padded to 10 characters.
        If InStr(cuenta, "*") Then

            cuenta = Left(cuenta, InStr(cuenta, "*") - 1)
            cuenta = Left(cuenta & "9999999999", MaxAux)
            Cta.SeekKey(cuenta, NSFile.SeekEnum.adSeekBefore) 'busca anterior
            NuevaCTa = CStr(CLng(Cta.KField(1)) + 1)

            NuevaCTa = NuevaCTa.PadRight(10)

            CrearCuenta(Cta, NuevaCTa, Titulo, "0")

        Else
            ' An exact code is created only when the seek finds nothing; an existing account keeps
            ' its title, and its code is still returned.
            Cta.SeekKey(cuenta, NSFile.SeekEnum.adseekfirsteq)
            If Cta.BookMark = 0 Then
                CrearCuenta(Cta, cuenta, Titulo, "0")
            End If
            NuevaCTa = cuenta
        End If


        Cta.CloseDB()
        Return NuevaCTa
    End Function

    ''' <summary>
    ''' Works like CrearCTA, but on the COSTO table, without a TABLA element, and returning "" early
    ''' for a blank code.
    ''' </summary>
    Function CrearCtaAnali(RDR As XmlTextReader) As String
        Dim cuenta As String = ""
        Dim Titulo As String = ""


        Do While RDR.Read()
            RDR.MoveToContent()
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)
                    Case "EMPRESA"
                        RDR.Read()
                        EmpName = DatosDir("") & getEmp(RDR) & ".nst"
                        If Not DentroDeDatos(EmpName) Then Return ""

                    Case "CUENTA"
                        RDR.Read()
                        cuenta = RDR.Value

                    Case "TITULO"
                        RDR.Read()
                        Titulo = RDR.Value

                End Select
            End If
        Loop
        If cuenta.Trim = "" Then Return ""

        Dim Cta As NSFile = New NSFile
        OpenTable(Cta, EmpName, "COSTO")

        Dim NuevaCTa As String = ""
        ' NivelesCosto is padded to two digits before CInt: "6" becomes "06" and gives 6, and an
        ' empty setting gives 0. The result sets how far the "*" prefix below is padded with 9s.
        MaxAnali = CInt(Right("00" & GetTotal("NivelesCosto", ""), 2))
        If InStr(cuenta, "*") Then

            cuenta = Left(cuenta, InStr(cuenta, "*") - 1)
            cuenta = Left(cuenta & "9999999999", MaxAnali)
            Cta.SeekKey(cuenta, NSFile.SeekEnum.adSeekBefore) 'busca anterior
            NuevaCTa = CStr(CLng(Cta.KField(1)) + 1)

            NuevaCTa = NuevaCTa.PadRight(10)

            CrearCuenta(Cta, NuevaCTa, Titulo, "0")

        Else
            Cta.SeekKey(cuenta, NSFile.SeekEnum.adseekfirsteq)
            If Cta.BookMark = 0 Then
                CrearCuenta(Cta, cuenta, Titulo, "0")
            End If
            NuevaCTa = cuenta
        End If


        Cta.CloseDB()
        Return NuevaCTa
    End Function

    ''' <summary>
    ''' Both the received value and the stored registry value go through UnKripto before comparing.
    ''' When no CLAVEIP element is present the answer is "YES", and exceptions come back as "ERROR:
    ''' " text instead of being thrown.
    ''' </summary>
    Function CheckClaveIP(rdr As XmlTextReader) As String
        Dim cnode As String
        Dim clave As String
        Try
            Do While rdr.Read()
                rdr.MoveToContent()
                If rdr.NodeType = XmlNodeType.Element Then
                    cnode = UCase(rdr.Name)
                    Select Case cnode
                        Case "CLAVEIP"
                            rdr.Read()
                            clave = MainMenu.SharedSubs.ReadReg("CLAVEIP", "Settings", "", "SelvoRio")
                            If UnKripto(Trim(rdr.Value)) = UnKripto(clave) Then Return "YES" Else Return "NO"

                    End Select
                End If
            Loop
            Return "YES"
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored setting named by the first CLAVE element's text, or "" when there is no
    ''' such element.
    ''' </summary>
    Function ReadRegx(rdr As XmlTextReader) As String

        Dim cnode As String
        Try
            Do While rdr.Read()
                rdr.MoveToContent()
                If rdr.NodeType = XmlNodeType.Element Then
                    cnode = UCase(rdr.Name)
                    Select Case cnode
                        Case "CLAVE"
                            rdr.Read()
                            Return MainMenu.SharedSubs.ReadReg(rdr.Value, "Settings", "", "SelvoRio")


                    End Select
                End If
            Loop
            Return ""
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' CLAVE text is "name,value". Only the first two comma parts are used, so a value with a comma
    ''' is cut at it. Text without a comma makes clave(1) throw, which is returned as an ERROR
    ''' string. A successful call returns the value read back after writing.
    ''' </summary>
    Function WriteRegx(rdr As XmlTextReader) As String
        Dim cnode As String
        Dim clave() As String
        Try
            Do While rdr.Read()
                rdr.MoveToContent()
                If rdr.NodeType = XmlNodeType.Element Then
                    cnode = UCase(rdr.Name)
                    Select Case cnode
                        Case "CLAVE"
                            rdr.Read()
                            clave = Split(rdr.Value, ",")
                            MainMenu.SharedSubs.WriteReg(clave(0), clave(1), "Settings", "SelvoRio")
                            Return MainMenu.SharedSubs.ReadReg(clave(0), "Settings", "", "SelvoRio")


                    End Select
                End If
            Loop
            Return ""
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function
    Function ReadClaveIP() As String
        Return UnKripto(MainMenu.SharedSubs.ReadReg("CLAVEIP", "Settings", "", "SelvoRio"))
    End Function

    ''' <summary>
    ''' Lists the .zip backups in the backup subfolder, without the extension and each followed by a
    ''' tab. A missing folder is created and an empty list is returned.
    ''' </summary>
    Function ShowCopias() As String

        Dim filename As String
        Dim Copias As New StringBuilder
        filename = ""
        Try
            Dim Directorios() As String = Directory.GetFiles(BackUpDir() & "SELVORIO", "*.zip", SearchOption.TopDirectoryOnly)
            For Each Directorio As String In Directorios

                filename = Path.GetFileName(Directorio)
                ' Drops the last four characters, ".zip", from each name.
                filename = Left(filename, Len(filename) - 4)
                Copias.Append(filename & vbTab)
            Next
            Return Copias.ToString
        Catch ex As System.IO.DirectoryNotFoundException
            System.IO.Directory.CreateDirectory(BackUpDir() & "SELVORIO")
            Return ""

        Catch ex As Exception
            Return "ERROR: " & ex.ToString
        End Try
    End Function


    ''' <summary>
    ''' Same as ShowCopias but for the PERSONAL folder: every file is listed with its extension
    ''' kept.
    ''' </summary>
    Function ShowArchivos() As String

        Dim filename, BKFiles As String
        filename = ""
        BKFiles = ""

        Try
            Dim Directorios() As String = Directory.GetFiles(BackUpDir() & "PERSONAL", "*.*", SearchOption.TopDirectoryOnly)
            For Each Directorio As String In Directorios

                filename = Path.GetFileName(Directorio)
                BKFiles = BKFiles & filename & vbTab

            Next
            Return BKFiles
        Catch ex As System.IO.DirectoryNotFoundException
            System.IO.Directory.CreateDirectory(BackUpDir() & "PERSONAL")
            Return ""

        Catch ex As Exception
            Return "ERROR: " & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Tipo 2 and 3 call UPLOAD on the newest backup and differ only in the last flag. Any other
    ''' Tipo, or an empty backup folder, returns "".
    ''' </summary>
    Function RestauraCopia(Tipo As Integer) As String
        Dim cCopia = GetUltimaCopia(BackUpDir() & "SELVORIO\")
        If cCopia = "" Then Return ""
        Select Case Tipo
            Case 2
                Return UPLOAD(cCopia, DatosDir(""), False, False)
            Case 3
                Return UPLOAD(cCopia, DatosDir(""), False, True)
        End Select
        Return ""

    End Function

    ''' <summary>
    ''' Dir$ walks the matching files; calling Dir$() with no argument continues that same search.
    ''' Actual starts at Date.MinValue, so the first file always wins, and the strict &lt; keeps the
    ''' earlier-listed file on equal times. The result is the full path, or "".
    ''' </summary>
    Function GetUltimaCopia(DirPath As String) As String
        Dim Fichero, CurFichero As String
        Dim Fecha, Actual As Date
        CurFichero = ""
        Fichero = Dir$(DirPath & "*.zip")
        While Len(Fichero) > 0
            Fecha = FileDateTime(DirPath & Fichero)
            If Actual < Fecha Then
                Actual = Fecha
                CurFichero = Fichero
            End If
            Fichero = Dir$()
        End While

        If CurFichero = "" Then Return "" Else Return DirPath & CurFichero

    End Function

    ''' <summary>
    ''' The first Read must land on the text holding the tab-separated grid; column 3 holds the
    ''' account code and column 4 the value stored in KField(6). GetEmpresa reads the company from
    ''' the stream only after the grid has been consumed. Returns "OK", or "ERROR " plus the message
    ''' after closing the table.
    ''' </summary>
    Function AnaliticaCuentas(rdr As XmlTextReader) As String

        Dim rstcta As NSFile

        Dim ctas(,) As String
        Try

            rdr.Read()

            ctas = Tab2Array(rdr.Value, vbTab)
            Dim Empresa As String = GetEmpresa(rdr)

            rstcta = New NSFile
            OpenTable(rstcta, Empresa, "Planc")

            For Indice As Integer = 0 To UBound(ctas)

                rstcta.SeekKey(ctas(Indice, 3), NSFile.SeekEnum.adseekfirsteq)
                ' Accounts that are not found are skipped silently.
                If rstcta.BookMark > 0 Then
                    If Not rstcta.KField(6) = ctas(Indice, 4) Then
                        rstcta.Edit()
                        rstcta.KField(6) = ctas(Indice, 4)
                        rstcta.Update()
                    End If

                    ' When KField(3) is not "0", the filter "cuenta like <code>*" selects the
                    ' account and every code starting with it, and all of them get the same value.
                    ' The account itself is rewritten with the value it already has.
                    If Not rstcta.KField(3) = "0" Then
                        'no imutable

                        rstcta.Filter("cuenta like " & ctas(Indice, 3).Trim & "*")
                        rstcta.MoveFirst()
                        While Not rstcta.Eof


                            rstcta.Edit()
                            rstcta.KField(6) = ctas(Indice, 4)
                            rstcta.Update()
                            rstcta.MoveNext()
                        End While

                    End If

                End If
            Next


            rstcta.CloseDB()
        Catch ex As Exception
            If rstcta IsNot Nothing Then
                Try
                    rstcta.CloseDB()
                Catch
                End Try
            End If
            Return "ERROR " & ex.Message
        End Try
        Return "OK"

    End Function


    ''' <summary>
    ''' USEDIR must have at least six characters with no ".." in them. They map to three nested
    ''' two-character folders under RootDir(): "ABCDEF" becomes RootDir\AB\CD\EF, and any further
    ''' characters are ignored. AMCANARIAS and AMPENINSULA are read but not used afterwards.
    ''' </summary>
    Function AltaUsuario(RDR As XmlTextReader) As String

        Dim UseDir, AMCanarias, AmPeninsula As String
        UseDir = ""
        AMCanarias = ""
        AmPeninsula = ""
        Do While RDR.Read()
            RDR.MoveToContent()
            If RDR.NodeType = XmlNodeType.Element Then
                Select Case UCase(RDR.Name)

                    Case "USEDIR"

                        RDR.Read()
                        UseDir = Trim(RDR.Value)
                    Case "AMCANARIAS"
                        RDR.Read()
                        AMCanarias = RDR.Value
                    Case "AMPENINSULA"
                        RDR.Read()
                        AmPeninsula = RDR.Value

                End Select
            End If

        Loop

        If UseDir.Length < 6 OrElse Left(UseDir, 6).Contains("..") Then
            Return "ERROR: directorio de usuario no válido"
        End If

        ' Failures creating these three levels are ignored here; a real problem then surfaces from
        ' CreateDir below and is returned as exception text.
        If Not Directory.Exists(RootDir() & UseDir.Substring(0, 2)) Then

            Try
                Directory.CreateDirectory(RootDir() & UseDir.Substring(0, 2))
            Catch ex As Exception
            End Try
        End If

        If Not Directory.Exists(RootDir() & UseDir.Substring(0, 2) & "\" & UseDir.Substring(2, 2)) Then

            Try
                Directory.CreateDirectory(RootDir() & UseDir.Substring(0, 2) & "\" & UseDir.Substring(2, 2))
            Catch ex As Exception

            End Try

        End If

        If Not Directory.Exists(RootDir() & UseDir.Substring(0, 2) & "\" & UseDir.Substring(2, 2) & "\" & UseDir.Substring(4, 2)) Then

            Try
                Directory.CreateDirectory(RootDir() & UseDir.Substring(0, 2) & "\" & UseDir.Substring(2, 2) & "\" & UseDir.Substring(4, 2))
            Catch ex As Exception

            End Try

        End If

        Dim User As String
        ' Left/Mid are 1-based, so positions 1, 3 and 5 give the same pairs as Substring(0), (2)
        ' and (4) above.
        User = RootDir() & Left(UseDir, 2) & "\" & Mid(UseDir, 3, 2) & "\" & Mid(UseDir, 5, 2)
        Try
            CreateDir(User)
            CreateDir(User & "\DOWNLOAD")
            CreateDir(User & "\ZIP")
            CreateDir(User & "\DATOS")
            CreateDir(User & "\Global")
            CreateDir(User & "\DATOS\DATOS")

            ' The shared Datos template is copied into DATOS\DATOS. A failure in this block
            ' returns before the Config and Modelo copies.
            CopyDir(RootDir() & "Datos", User & "\DATOS\DATOS")

        Catch ex As Exception
            Return ex.ToString
        End Try
        Try


            CopyDir(RootDir() & "CONFIG", User & "\Config")
            ' User is reused from here on to mean the Modelo folder, which receives the _OnLine
            ' template.
            User = User & "\Modelo"

            If Not FileIO.FileSystem.DirectoryExists(User) Then
                MkDir(User)
            End If

            CopyDir(RootDir() & "MODELO\_OnLine", User & "\_OnLine")
        Catch ex As Exception
            Return ex.ToString
        End Try

        ' An empty string means success; every failure path returns text.
        Return ""
    End Function

    Private Function DentroDeDatos(Ruta As String) As Boolean
        Try
            Dim Base As String = DatosDir("")
            ' The base becomes a full path ending in exactly one separator. That way a sibling
            ' folder whose name starts the same, such as "DatosX" next to "Datos", does not count
            ' as inside. An empty DatosDir means the current directory.
            Dim BaseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(Base), ".", Base)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' Case is ignored; a path that cannot be resolved throws and gives False.
            Return Path.GetFullPath(Ruta).StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub CreateDir(DirName As String)
        If Not Directory.Exists(DirName) Then
            Directory.CreateDirectory(DirName)
        End If

    End Sub

End Class
