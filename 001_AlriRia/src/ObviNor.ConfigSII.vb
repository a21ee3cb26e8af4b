' Collects the current company's settings into helper objects and keeps two kinds of key/value
' configuration. WriteProgress overwrites a shared progress file. SetCNSII fills a CNSII object
' from GetTotal values and from ReadConfigSII, which looks up one CAMPO row per key in the
' company's SIICG table. ReadConfigCompartidaFiscalSII and its writer keep tab-terminated
' "clave=valor" pairs in one CONFIG row of the global MODEL00.NSD file, matched by modelo and NIF.
' The SetHV overloads copy paths and user identity into other helpers, and CleanUpDir prunes old
' files from a working folder.
Imports System.IO
Imports NSFileControl4
Imports System.Web
Imports System.Data.OleDb

Partial Friend Class ObviNor

    Sub WriteProgress(Progress As Integer, Max As Integer, Message As String)
        Try
            ' FreeFile returns a file number not yet in use, so this write does not collide with
            ' other open legacy file handles.
            Dim Fichero As Integer = FreeFile()
            ' Binary mode writes at byte 1 without truncating the file, so the trailing spaces
            ' overwrite leftover characters from a previous, longer line.
            Dim kS As String = New String(" "c, 100)
            ' OpenShare.Shared lets another process keep reading the progress file while it is
            ' rewritten.
            FileOpen(Fichero, ConfigDir() & "Progress.txt", OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
            ' The record has the form "Progress,Max,Message", for example "3,10,Importing"
            ' followed by the padding; any failure is swallowed so progress reporting never
            ' interrupts the caller.
            FilePut(Fichero, CStr(Progress) & "," & CStr(Max) & "," & Message & kS, 1)
            FileClose(Fichero)
        Catch ex As Exception
            'We dont need to report this error.
        End Try
    End Sub
#Region "SII Disenyo Web 26-JUN-2018 NO FUNCIONAL"
    Public Sub SetCNSII(hv As CNSII)
        hv.AUTOMATICO = False
        hv.CantidadFacturasEmitidas = ReadConfigSII("CantidadFacturasEmitidas")
        hv.CantidadFacturasRecibidas = ReadConfigSII("Cantidad Facturas")
        hv.CarpetaEmpresaAñoAnterior = ""
        hv.ComunEmpresaAñoAnterior = ""
        hv.ConfigDir = ConfigDir()

        ' Each flag setting is treated as True only when its value is exactly 1; a missing or
        ' non-numeric value gives Val = 0 and so False.
        If Val(GetTotal("CriteriodeCaja")) = 1 Then
            hv.CRITERIODECAJA = True
        Else
            hv.CRITERIODECAJA = False
        End If
        hv.CuentasRepercutido = Trim(GetTotal("IVA5"))
        hv.CuentasSoportado = Trim(GetTotal("IVA2"))
        ' A postal code starting with "31" selects regime 1 whatever IVAIGIC holds; otherwise
        ' IVAIGIC = 1 gives 0 and any other value gives 2. For example, CP "31005" gives 1, and CP
        ' "28001" with IVAIGIC 1 gives 0.
        If Left(Trim(GetTotal("CP")), 2) = "31" Then
            hv.ElRegimenImpositivo = 1
        Else
            If Val(GetTotal("IVAIGIC")) = 1 Then
                hv.ElRegimenImpositivo = 0
            Else
                hv.ElRegimenImpositivo = 2
            End If
        End If
        hv.DatosDir = DatosDir()
        ' Val before CInt turns an empty or missing stored value into 0 instead of raising a
        ' conversion error.
        hv.EmitidasAvisos = CInt(Val(ReadConfigSII("EmitidasAvisos")))
        hv.EmitidasErrores = CInt(Val(ReadConfigSII("EmitidasErrores")))
        hv.Empresa = EmpName
        hv.EmpresaAñoAnterior = GetTotal("EMPRESA ANTERIOR")
        If Val(GetTotal("EMPRESASAGENCIAVIAJES")) = 1 Then
            hv.ERAV = True
        Else
            hv.ERAV = False
        End If
        If Val(GetTotal("CRITERIODECAJA")) = 1 Then
            hv.ERCC = True
        Else
            hv.ERCC = False
        End If
        hv.EREAGP = False
        If Val(GetTotal("ARTEANTIGUEDADES")) = 1 Then
            hv.EREBUAAOC = True
        Else
            hv.EREBUAAOC = False
        End If
        If Val(GetTotal("COMERCIANTEMINORISTA")) = 1 Then
            hv.ERECM = True
        Else
            hv.ERECM = False
        End If
        If Val(GetTotal("ENTIDADESIGIC")) = 1 Then
            hv.EREGEIGIC = True
        Else
            hv.EREGEIGIC = False
        End If
        If Val(GetTotal("ENTIDADESIVA")) = 1 Then
            hv.EREGEIVA = True
        Else
            hv.EREGEIVA = False
        End If
        If Val(GetTotal("PEQUEÑOEMPRESARIO")) = 1 Then
            hv.EREPEP = True
        Else
            hv.EREPEP = False
        End If
        If Val(GetTotal("OROINVERSION")) = 1 Then
            hv.EROI = True
        Else
            hv.EROI = False
        End If
        ' EsIVA is the inverse test on the same IVAIGIC setting: only a value of 0 counts as IVA.
        If Val(GetTotal("IVAIGIC")) = 0 Then
            hv.EsIVA = True
        Else
            hv.EsIVA = False
        End If
        hv.ESTABLECIMIENTOPERMANENTE = If(Val(GetTotal("ESTABLECIMIENTOPERMANENTE")) = 0, False, True)
        ' Errors take precedence over warnings. With EmitidasErrores = 1 the state is 2 even if
        ' EmitidasAvisos is also 1, and any value other than 1 in both settings gives 3.
        If hv.EmitidasErrores = 1 Then
            hv.ESTADOPRESENTABLE = 2 'ErrorIncorrecto
        Else
            If hv.EmitidasAvisos = 1 Then
                hv.ESTADOPRESENTABLE = 1  'ERRORAVISO
            Else
                hv.ESTADOPRESENTABLE = 3    'CORRECTO
            End If
        End If
        hv.GlobalDataDir = GlobalDataDir()
        hv.IncluirAsiento = If(Val(ReadConfigSII("IncluirAsiento")) = 0, False, True)
        hv.InformeErrores = CInt(Val(ReadConfigSII("InformeErrores")))
        hv.LOCALIP = LocalIp
        ' MASDEUNREGIMEN simply mirrors ESTABLECIMIENTOPERMANENTE.
        If hv.ESTABLECIMIENTOPERMANENTE Then
            hv.MASDEUNREGIMEN = True
        Else
            hv.MASDEUNREGIMEN = False
        End If
        hv.MaxLines = 9999
        hv.MVersionSII = "1.1"
        hv.NifEmisor = Trim(GetTotal("NIF"))
        ' NifEmisor must be assigned first because the shared fiscal lookup filters the Modelo340
        ' CONFIG row by that NIF and returns its CTA0 pair.
        hv.CuentasClientesContado = ReadConfigCompartidaFiscalSII("Modelo340", hv.NifEmisor, , , "CTA0")
        hv.NIFRepresentante = ReadConfigSII("NIFRepresentante")
        hv.NombreEmisor = GetTotal("NOMBREFISCAL")
        ' When the fiscal name is blank, the company's surname or business-name setting is used
        ' instead.
        If hv.NombreEmisor.Trim() = "" Then
            hv.NombreEmisor = GetTotal("ApellidoRazonSocial")
        End If
        hv.NumRegistroAutorizacionFacturacion = ReadConfigSII("NumRegistroAutorizacionFacturacion")
        hv.OPCIONIDEXPORTACION = Val(ReadConfigSII("OpcionExportaciones"))
        hv.PonerIdExportaciones = If(Val(ReadConfigSII("PonerIdExportaciones")) = 0, False, True)
        ' Only a Fechapresentacion value of 4 turns off filtering by accounting entry; any other
        ' value, including a missing one, leaves it on.
        If Val(ReadConfigSII("Fechapresentacion")) = 4 Then
            hv.RECIBIDASFILTROPORASIENTO = False
        Else
            hv.RECIBIDASFILTROPORASIENTO = True
        End If
        hv.RegPrevioGGEEoREDEME = If(Val(ReadConfigSII("RegPrevioGGEEoREDEME")) = 0, False, True)
        hv.Rutafichero = ""
        hv.SiiTipoComunicacion = ""
        hv.SIIXMLDir = SIIXMLDataDir()
        hv.Solofichero = If(Val(ReadConfigSII("Solofichero")) = 0, False, True)
        hv.User = Usuario
        hv.USerID = ID
        hv.VBADir = VBADir()
        hv.VERCOLUMNEXTRAEMITIDAS = Val(ReadConfigSII("VERCOLUMNEXTRAEMITIDAS"))
        If Val(ReadConfigSII("PRESENTAPORMES")) = 1 Then
            hv.PRESENTAPORMES = True
        Else
            hv.PRESENTAPORMES = False
        End If

    End Sub

#End Region


#Region "SII Dise¤oWeb 07-03-2019"
    ''' <summary>
    ''' Reading has side effects. A missing key is created with VALOR and today's date and VALOR is
    ''' returned, and duplicate keys are collapsed. Field 2 holds the ConMemo flag that decides
    ''' whether the value lives in field 3 (flag 0) or field 4.
    ''' </summary>
    Public Function ReadConfigSII(CAMPO As String, Optional ConMemo As String = "", Optional VALOR As String = "", Optional FECHA As String = "", Optional RUTASIICG As String = "") As String
        Dim Sc As Long
        Dim Devuelve As String = ""
        Dim NFL As New NSFile
        ' With no table location given, the SIICG table of the current company is used.
        If RUTASIICG = "" Then RUTASIICG = EmpName
        Try
            OpenTable(NFL, RUTASIICG, "SIICG") 'ERP
            NFL.Filter("CAMPO =" & CAMPO)
            NFL.MoveFirst()
            If NFL.RecordCount = 0 Then
                NFL.AddNew()
                NFL.KField(1, 0) = CAMPO
                NFL.KField(2, 0) = Val(ConMemo)
                If Val(ConMemo) = 0 Then '                           CAMPO MEMO
                    NFL.KField(3, 0) = VALOR
                Else
                    NFL.KField(4, 0) = VALOR
                End If
                If Trim(FECHA) = "" Then
                    ' Dates are stored as dd/MM/yyyy text; a FECHA that IsDate rejects also falls
                    ' back to today.
                    NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                Else
                    If IsDate(FECHA) Then
                        NFL.KField(5, 0) = FECHA
                    Else
                        NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                    End If
                End If
                NFL.Update()
                Devuelve = Trim(VALOR)
            Else
                ' With exactly one match, the stored flag in field 2, not the ConMemo argument,
                ' picks which field is returned.
                If NFL.RecordCount = 1 Then
                    If Val(NFL.KField(2, 0)) = 0 Then '                           CAMPO MEMO
                        Devuelve = Trim(NFL.KField(3, 0))
                    Else
                        Devuelve = Trim(NFL.KField(4, 0))
                    End If
                Else 'IN THIS CASE WE GET THE MOST RECENT
                    ' With several matches, rows are walked in FECHA order. Every row except the
                    ' last has its CAMPO renamed to "ANULADO" so later filters no longer find it,
                    ' and the last row's value is returned. For example, with 3 rows the first two
                    ' are renamed and the third supplies the result.
                    Dim Sc2 As Long = NFL.RecordCount
                    NFL.Sort("FECHA")
                    NFL.MoveFirst()
                    While Not NFL.Eof
                        Sc = Sc + 1
                        If Sc2 <> Sc Then ' NOT LAST ONE
                            NFL.Edit()
                            NFL.KField(1, 0) = "ANULADO"
                            NFL.Update()
                        Else 'LAST ONE
                            If Val(NFL.KField(2, 0)) = 0 Then '                           CAMPO MEMO
                                Devuelve = Trim(NFL.KField(3, 0))
                            Else
                                Devuelve = Trim(NFL.KField(4, 0))
                            End If
                        End If
                        NFL.MoveNext()
                    End While
                End If
            End If
        Catch ex As Exception
        Finally
            ' Errors are swallowed above, so the caller gets "" or any value already read; the
            ' table is closed on every path.
            NFL.CloseDB()
        End Try
        Return Devuelve
    End Function

    ''' <summary>
    ''' Unlike ReadConfigSII, any error is rethrown to the caller after the table is closed.
    ''' </summary>
    Public Sub WriteConfigSII(CAMPO As String, ConMemo As String, VALOR As String, Optional FECHA As String = "", Optional RUTASIICG As String = "")
        Dim NFL As New NSFile
        If RUTASIICG = "" Then RUTASIICG = EmpName
        Try
            OpenTable(NFL, RUTASIICG, "SIICG") 'ERP
            NFL.Filter("CAMPO =" & CAMPO)
            NFL.MoveFirst()
            If NFL.RecordCount = 0 Then
                NFL.AddNew()
                NFL.KField(1, 0) = CAMPO
                NFL.KField(2, 0) = Val(ConMemo)
                If Val(ConMemo) = 0 Then '                           CAMPO MEMO
                    NFL.KField(3, 0) = VALOR
                Else
                    NFL.KField(4, 0) = VALOR
                End If
                If Trim(FECHA) = "" Then
                    NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                Else
                    If IsDate(FECHA) Then
                        NFL.KField(5, 0) = FECHA
                    Else
                        NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                    End If
                End If
                NFL.Update()
            Else
                ' A single existing row is updated in place: its flag, value and date are
                ' replaced, and the value is written to field 3 or 4 according to the new ConMemo.
                If NFL.RecordCount = 1 Then
                    NFL.Edit()
                    NFL.KField(2, 0) = Val(ConMemo)
                    If Val(ConMemo) = 0 Then '                           CAMPO MEMO
                        NFL.KField(3, 0) = VALOR
                    Else
                        NFL.KField(4, 0) = VALOR
                    End If
                    ' Here an empty or invalid FECHA falls back to today's date.
                    If IsDate(FECHA) Then
                        NFL.KField(5, 0) = FECHA
                    Else
                        NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                    End If
                    NFL.Update()
                Else
                    ' Duplicates are collapsed as in ReadConfigSII: after sorting by FECHA,
                    ' earlier rows are renamed "ANULADO" and only the last receives the new value.
                    Dim Sc As Long : Dim Sc2 As Long = NFL.RecordCount
                    NFL.Sort("FECHA")
                    NFL.MoveFirst()
                    While Not NFL.Eof
                        Sc = Sc + 1
                        If Sc2 <> Sc Then ' NOT LAST ONE
                            NFL.Edit()
                            NFL.KField(1, 0) = "ANULADO"
                            NFL.Update()
                        Else 'LAST ONE
                            NFL.Edit()
                            NFL.KField(2, 0) = Val(ConMemo)
                            If Val(ConMemo) = 0 Then '                          CAMPO MEMO
                                NFL.KField(3, 0) = VALOR
                            Else
                                NFL.KField(4, 0) = VALOR
                            End If
                            ' In this branch an empty or invalid FECHA falls back to
                            ' today's date.
                            If IsDate(FECHA) Then
                                NFL.KField(5, 0) = FECHA
                            Else
                                NFL.KField(5, 0) = Format(Now(), "dd/MM/yyyy")
                            End If
                            NFL.Update()
                        End If
                        NFL.MoveNext()
                    End While
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            NFL.CloseDB()
        End Try
    End Sub

    ''' <summary>
    ''' Field 6 of the matching CONFIG row holds pairs such as "A=1&lt;tab&gt;CTA0=430&lt;tab&gt;".
    ''' Ejercicio and Periodo narrow the filter only when given, and "" is returned when no row or
    ''' key is found or an error occurs.
    ''' </summary>
    Public Function ReadConfigCompartidaFiscalSII(modelo As String, NifEmisor As String, Optional Ejercicio As String = "",
    Optional Periodo As String = "", Optional clave As String = "") As String
        Dim NFL As New NSFile
        ReadConfigCompartidaFiscalSII = ""
        Dim W As String = "MODELO=" & modelo & " AND TIPO LINEA = CONFIG AND NIF =" & NifEmisor
        Try
            If Ejercicio <> "" Then W = W & " AND EJERCICIO=" & Ejercicio
            If Periodo <> "" Then W = W & " AND PERIODO=" & Periodo
            ' MODEL00.NSD sits in the global data directory, so these settings are shared across
            ' companies and told apart by NIF.
            NFL.OpenFile(GlobalDataDir() & "MODEL00.NSD", System.Reflection.Assembly.GetExecutingAssembly())
            NFL.Filter(W)
            NFL.MoveFirst()
            If NFL.RecordCount <> 0 Then
                Dim P1, p2 As Integer
                Dim Memo As String
                Dim Memo1 As String
                Memo = Trim(NFL.KField(6, 0))
                ' Key matching ignores case here, while the writer below compares
                ' case-sensitively.
                If InStr(1, UCase(Memo), UCase(clave) & "=") <> 0 Then
                    ' P1 skips the tab, the key and "=". For "A=1<tab>CTA0=430<tab>" and clave
                    ' CTA0, the tab is at 4, so P1 = 4+4+2 = 10. Mid then gives "430<tab>", p2 =
                    ' 4, and the result is "430". The search needs a tab in front of the key.
                    P1 = InStr(1, UCase(Memo), vbTab & UCase(clave) & "=") + Len(clave) + 2
                    Memo1 = Mid(Memo, P1)
                    p2 = InStr(1, Memo1, vbTab)
                    ReadConfigCompartidaFiscalSII = Mid(Memo1, 1, p2 - 1)
                End If
            End If
        Catch ex As Exception
        Finally
            NFL.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Creates the CONFIG row with NIF, modelo, Ejercicio, Periodo and a first pair when none
    ''' matches; otherwise it replaces or appends one pair. Errors are swallowed.
    ''' </summary>
    Public Sub WriteConfigCompartidaFiscalSII(modelo As String, NifEmisor As String, Optional Ejercicio As String = "",
Optional Periodo As String = "", Optional clave As String = "", Optional VALOR As String = "")
        Dim NFL As New NSFile
        Dim W As String = "MODELO=" & modelo & " AND TIPO LINEA = CONFIG AND NIF =" & NifEmisor
        Try
            NFL.OpenFile(GlobalDataDir() & "MODEL00.NSD", System.Reflection.Assembly.GetExecutingAssembly())
            If Ejercicio <> "" Then W = W & " AND EJERCICIO=" & Ejercicio
            If Periodo <> "" Then W = W & " AND PERIODO=" & Periodo
            NFL.Filter(W)
            NFL.MoveFirst()
            If NFL.RecordCount = 0 Then
                NFL.AddNew()
                NFL.KField(1, 0) = "CONFIG"
                NFL.KField(2, 0) = NifEmisor
                NFL.KField(3, 0) = modelo
                NFL.KField(4, 0) = Ejercicio
                NFL.KField(5, 0) = Periodo
                NFL.KField(6, 0) = clave & "=" & VALOR & vbTab
            Else
                Dim P1, p2 As Integer
                Dim Memo As String
                Dim Memo1 As String
                Memo = Trim(NFL.KField(6, 0))
                NFL.Edit()
                ' If the key is absent, the new pair is appended with its own terminating tab,
                ' which keeps the next lookup's tab-prefixed search working.
                If InStr(1, Memo, clave & "=") <> 0 Then
                    P1 = InStr(1, Memo, vbTab & clave & "=") + Len(clave) + 2
                    Memo1 = Mid(Memo, P1)
                    p2 = InStr(1, Memo1, vbTab)
                    ' The text up to and including "=" is kept and joined to the rest from the old
                    ' value's terminating tab on. For example, "A=1<tab>B=2<tab>" with B set to 9
                    ' gives P1 = 4+1+2 = 7 and the result "A=1<tab>B=9<tab>".
                    Memo = Left(Memo, P1 - 1) & VALOR & Mid(Memo1, p2)
                Else
                    Memo = Memo & clave & "=" & VALOR & vbTab
                End If
                NFL.KField(6, 0) = Memo
            End If
            ' A single Update commits either the new row or the edited memo.
            NFL.Update()
        Catch ex As Exception
        Finally
            NFL.CloseDB()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The overloads copy the same company paths and user identity into different helper types, so
    ''' each helper works against the current company.
    ''' </summary>
    Public Sub SetHV(hv As H_varios)
        hv.DatosDir = DatosDir()
        hv.ConfigDir = ConfigDir()
        hv.Empresa = EmpName
        hv.LocalIp = LocalIp
        hv.User = Usuario
        hv.MaxLines = MaxLineas()
        hv.VBADir = VBADir()
    End Sub
    Public Sub SetHV(hv As GridCtrl)
        hv.DatosDir = DatosDir()
        hv.ConfigDir = ConfigDir()
        hv.Empresa = EmpName
        hv.LocalIp = LocalIp
        hv.User = Usuario
        hv.MaxLines = MaxLineas()
        hv.VBADir = VBADir()
    End Sub
    Public Sub SetHV(hv As ExcelVBA)
        hv.DatosDir = DatosDir()
        hv.Empresa = EmpName
        hv.VBADir = VBADir()
        hv.AppPath = AppPath
        ' The temp folder is derived by lowercasing the config path and replacing every "config"
        ' with "temp", for example "C:\App\Config\" becomes "c:\app\temp\". It is created when
        ' missing.
        hv.Tempdir = ConfigDir().ToLower.Replace("config", "temp")
        If Not Directory.Exists(hv.Tempdir) Then Directory.CreateDirectory(hv.Tempdir)
    End Sub

    ''' <summary>
    ''' Creates the folder if needed and deletes every file not accessed in the last 10 minutes. Any
    ''' error ends the sweep silently, and the return value is always "".
    ''' </summary>
    Public Function CleanUpDir(Directorio As String) As String
        Try
            If Not System.IO.Directory.Exists(Directorio) Then System.IO.Directory.CreateDirectory(Directorio)
            Dim di As New IO.DirectoryInfo(Directorio)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                ' For example, a file last accessed at 10:00 is deleted when the sweep runs at
                ' 10:15, while one accessed at 10:08 is kept.
                If fi.LastAccessTime < Now.Subtract(TimeSpan.FromMinutes(10)) Then
                    fi.Delete()
                End If
            Next

        Catch ex As Exception
            'Do nothing
        End Try
        Return ""
    End Function

End Class
