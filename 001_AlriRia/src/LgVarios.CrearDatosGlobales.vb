' Builds and reports on a global taxpayer file, DATGL00.NSD, from each company's Datos and Planc
' tables. CrearDatosGlobales finds every company .NST file and opens that company's tables. It
' cleans each NIF with CleanNIF, fills blank NIFs into Planc, and adds one global record per NIF
' not yet present. For individuals it splits the name through Persona, dividir_nombre and
' QUITAR_ACENTOS, which share the module-level ListaNombres, myname, surname and Tipovia.
' InformeBajaNoIdentificado reads the global file back, either whole or matched against one
' company's Planc, and reports progress through WriteProgress. Most routines return an "ERROR: "
' string instead of throwing.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports NSFileControl4

Partial Module LgVarios


    ''' <summary>
    ''' Overwrites Progress.txt with "Progress,Max,Message", for example "3,200,xxx". Configdir is
    ''' joined to the file name without a separator, so it must end in one. Every exception is
    ''' swallowed, so a failed progress write never stops the caller.
    ''' </summary>
    Public Sub WriteProgress(ByVal Progress As Integer, ByVal Max As Integer, ByVal Message As String, ByVal Configdir As String)
        Try
            File.WriteAllText(Configdir + "Progress.txt", CStr(Progress) + "," + CStr(Max) + "," + Message)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns a tab-separated report, one record per line. When losdatos is "0", it lists every
    ''' global record as NIF, full name, NIF check and status. Otherwise it walks the company's
    ''' Planc accounts by NIF and lists those whose NIF exists in the global file, with account code
    ''' and description in front. Any exception, including an out-of-range status, returns "ERROR: "
    ''' plus the message, and both tables are closed in Finally.
    ''' </summary>
    Public Function InformeBajaNoIdentificado(ByVal losdatos As String, ByVal Datosdir As String, ByVal Datosglobales As String, ByVal Laempresa As String, ByVal configdir As String) As String

        Dim NSF2 As New NSFile("", "", False)

        Dim SS As New System.Text.StringBuilder
        Dim Dades_Auxiliar As New NSFile("", "", False)
        Dim Cuenta As Double
        ' Six labels, indexes 0 to 5, chosen by the value stored in field posEstado of a global
        ' record.
        Dim EstadoPersona(5) As String

        Dim Progress As Integer
        Dim Max As Integer
        ' Field 78 is where CrearDatosGlobales writes Datos field 28, so a stored "1" shows as
        ' "IDENTIFICADO".
        Const posEstado As Integer = 78

        Try
            MainMenu.SharedSubs.OpenTable(Dades_Auxiliar, Laempresa, "Planc", Datosdir)
            NSF2.OpenFile(Datosglobales & "DATGL00.NSD", System.Reflection.Assembly.GetExecutingAssembly)
            NSF2.MoveFirst()
            EstadoPersona(0) = "NO IDENTIFICADO"
            EstadoPersona(1) = "IDENTIFICADO"
            EstadoPersona(2) = "NO IDENTIFICADO"
            EstadoPersona(3) = "BAJA"
            EstadoPersona(4) = "REVOCADO"
            EstadoPersona(5) = "CAMBIO DE NIF"
            ' This branch needs only the global file; the Planc table opened above is used only by
            ' the Else branch.
            If losdatos = "0" Then

                While (NSF2.Eof = False)

                    SS.Append(NSF2.KField(3, 0))
                    SS.Append(vbTab)
                    ' The name is field 2 (given names) and field 27 (surname or company name),
                    ' trimmed so a missing part leaves no stray space.
                    SS.Append(Trim(NSF2.KField(2, 0) & " " & NSF2.KField(27, 0)))
                    SS.Append(vbTab)
                    If m_ComprobarNif(NSF2.KField(3, 0)) = True Then
                        SS.Append("Correcto")
                    Else
                        SS.Append("Incorrecto")
                    End If
                    SS.Append(vbTab)
                    ' Option Strict Off converts the field text to an integer index. A blank or
                    ' non-numeric value, or one outside 0 to 5, throws and ends the whole report
                    ' with the error string.
                    SS.Append(EstadoPersona(NSF2.KField(posEstado, 0)))
                    SS.Append(vbCrLf)
                    NSF2.MoveNext()
                End While
            Else
                ' Sorting by NIF makes the report come out in NIF order.
                Dades_Auxiliar.Sort("NIF")
                Dades_Auxiliar.MoveFirst()
                ' Max is the total account count, including accounts skipped for having no NIF, so
                ' progress always reaches the end of the table.
                Max = Dades_Auxiliar.RecordCount
                While Not Dades_Auxiliar.Eof

                    ' Field 14 of Planc holds the account's NIF, as filled by
                    ' PasarNifDatosSupletoriosAPlan or CrearDatosGlobales. Accounts without one
                    ' are skipped but still counted for progress.
                    If Trim(Dades_Auxiliar.KField(14, 0)) <> "" Then
                        NSF2.Filter("nif =" & Trim(Dades_Auxiliar.KField(14, 0)), 0, 2000000000, "", "")
                        NSF2.MoveFirst()

                        ' Only accounts whose NIF is found in the global file produce a line; the
                        ' first matching global record supplies the name and status.
                        If NSF2.RecordCount <> 0 Then
                            SS.Append(Dades_Auxiliar.KField(1, 0))
                            SS.Append(vbTab)
                            SS.Append(Trim(Dades_Auxiliar.KField(2, 0)))
                            SS.Append(vbTab)
                            SS.Append(Trim(NSF2.KField(2, 0) & " " & NSF2.KField(27, 0)))
                            SS.Append(vbTab)
                            SS.Append(NSF2.KField(3, 0))
                            SS.Append(vbTab)
                            If m_ComprobarNif(NSF2.KField(3, 0)) = True Then
                                SS.Append("Correcto")
                            Else
                                SS.Append("Incorrecto")
                            End If
                            SS.Append(vbTab)
                            ' A blank status is treated as index 0 here, unlike the whole-file
                            ' branch.
                            If NSF2.KField(posEstado, 0) = "" Then
                                SS.Append(EstadoPersona(0))
                            Else
                                SS.Append(EstadoPersona(NSF2.KField(posEstado, 0)))
                            End If
                            SS.Append(vbCrLf)
                        End If
                    End If
                    ' Progress is written before it is incremented, so with 200 accounts the file
                    ' goes from "0,200,xxx" to "199,200,xxx".
                    WriteProgress(Progress, Max, "xxx", configdir)
                    Progress = Progress + 1
                    Dades_Auxiliar.MoveNext()
                End While
            End If
        Catch Ex As Exception
            Return "ERROR: " & Ex.Message
        Finally
            NSF2.CloseDB()
            Dades_Auxiliar.CloseDB()
        End Try
        Return SS.ToString
    End Function

    Public Function CloseTable(ByVal NSF As NSFile) As Boolean
        NSF.CloseDB()
    End Function

    ''' <summary>
    ''' Lists each field of the named company table from index 1 to FieldCount-1 as name, length and
    ''' type, separated by tabs, one field per line. Fields with blank names are skipped. Any
    ''' failure returns a fixed error message, and the table is closed in Finally either way.
    ''' </summary>
    Public Function GetCamposdeTabla(ByRef LATABLA As String, ByRef LAEMPRESA As String, ByRef DATOSDIR As String) As String
        Dim nsf As New NSFile("", "", False)
        Dim SD As New System.Text.StringBuilder

        Try
            MainMenu.SharedSubs.OpenTable(nsf, LAEMPRESA, LATABLA, DATOSDIR)

            For I = 1 To nsf.FieldCount - 1
                If nsf.FieldName(I).Trim <> "" Then
                    SD.Append(nsf.FieldName(I))
                    SD.Append(vbTab)
                    SD.Append(nsf.FieldLength(I))
                    SD.Append(vbTab)
                    SD.Append(nsf.FieldType(I))
                    SD.Append(vbCrLf)
                End If
            Next
        Catch ex As Exception
            Return "ERROR: NO SE HA PODIDO LEER LA TABLA"
        Finally
            CloseTable(nsf)
        End Try
        Return SD.ToString
    End Function

    ''' <summary>
    ''' Splits a path at the last "\" and the last ".". For "C:\X\DATOS\EMP01.NST" it sets sPath
    ''' "C:\X\DATOS\", sName "EMP01" and sExt "NST", and returns the name. The path must contain a
    ''' "." after its last "\", otherwise the Substring length is negative and it throws.
    ''' </summary>
    Public Function m_Separate(ByVal Tpath As String, Optional ByRef sPath As String = "", Optional ByRef sName As String = "", Optional ByRef sExt As String = "") As String
        Dim indice0 As Integer, indice As Integer

        indice0 = Tpath.LastIndexOf("\") + 1
        indice = Tpath.LastIndexOf(".")
        sName = Tpath.Substring(indice0, indice - indice0)
        sExt = Tpath.Substring(indice + 1)
        sPath = Tpath.Substring(0, indice0)
        m_Separate = sName
    End Function

    ''' <summary>
    ''' Copies the NIF, Datos field 3, into Planc field 14 for every Datos record, adding a Planc
    ''' account when the code is not found. The NIF is copied trimmed but otherwise as stored, and
    ''' it overwrites any NIF already in Planc. Returns "Proceso Finalizado" on success or "ERROR: "
    ''' plus the message, with both tables closed in Finally.
    ''' </summary>
    Public Function PasarNifDatosSupletoriosAPlan(ByVal Datosdir As String, ByRef LAEMPRESA As String) As String
        Dim NSF As NSFile = New NSFile("", "", False), NSF_PLAN As New NSFile("", "", False)
        Dim CODIGO As String
        Dim SD As New StringBuilder
        Try
            MainMenu.SharedSubs.OpenTable(NSF, LAEMPRESA, "Datos", Datosdir)
            MainMenu.SharedSubs.OpenTable(NSF_PLAN, LAEMPRESA, "Planc", Datosdir)
            With NSF
                While .Eof = False
                    CODIGO = .KField(1).Trim
                    NSF_PLAN.SeekKey(CODIGO, NSFile.SeekEnum.adseekfirsteq)
                    ' A BookMark of 0 after SeekKey means no account matched, so a new Planc
                    ' record is added with that code.
                    If NSF_PLAN.BookMark = 0 Then
                        NSF_PLAN.AddNew()
                        NSF_PLAN.KField(1) = CODIGO
                    Else
                        NSF_PLAN.Edit()
                    End If
                    NSF_PLAN.Kfield(14) = NSF.Kfield(3).Trim
                    NSF_PLAN.Update()
                    .MoveNext()
                End While
            End With
        Catch ex As Exception
            Return "ERROR: " & ex.Message
        Finally
            NSF.CloseDB()
            NSF_PLAN.CloseDB()
        End Try
        Return "Proceso Finalizado"
    End Function




    ''' <summary>
    ''' Create a datos global file with basic information of CN customers
    ''' </summary>
    ''' <param name="Datosdir">Configuration directory</param>
    ''' <param name="Datosglobales">Where datos global file is saved</param>
    ''' <returns>"OK¬" followed by the incidents found, or an error message</returns>
    ''' <remarks></remarks>
    Public Function CrearDatosGlobales(ByVal Carpeta As String, ByVal Datosdir As String, ByVal Datosglobales As String) As String
        ' NumeroCuentas counts the Datos records visited across all companies.
        Dim NumeroCuentas As Long
        Dim NSF As NSFile = New NSFile("", "", False)
        Dim NSF1 As NSFile = New NSFile("", "", False)
        Dim NSF_PLAN As New NSFile("", "", False)
        Dim RutaTrabajo As String
        Dim LAEMPRESA As String
        Dim COLUMNAORIGEN, COLUMNADESTINO As Integer
        Dim NIF As String
        Dim Comun As String
        Dim SD As New StringBuilder
        Comun = "01"
        RutaTrabajo = ""
        Dim TEMPANO As String
        Dim losdatos() As String = Split(Carpeta, "aquivalaruta.aspx")
        Dim RutaComun As String = ""
        Dim aux_empresa As String = ""
        Dim aux_config_dir As String = Datosdir
        Dim aux_anyo As String
        Dim max_long_aux As Integer = 10
        Try
            ' Every file in the DATOS subfolder ending in .NST, in any case, is gathered into
            ' Carpeta separated by "|". The trailing "|" leaves an empty last entry, which the
            ' Trim check in the loop skips.
            Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(System.IO.Directory.GetFiles(Datosdir & "\DATOS\"))
            Dim sfile As String = ""
            Carpeta = ""
            For Each sfile In files
                If sfile.ToUpper.EndsWith(".NST") Then Carpeta &= sfile & "|"
            Next
            '
            ' List of most common names in a spanish-speaking country
            '
            ListaNombres = "JOSE,ANTONIO,JUAN,MANUEL,FRANCISCO,LUIS,JAVIER,MIGUEL,ANGEL,CARLOS,JESUS,DAVID,PEDRO,DANIEL,MARIA,ALEJANDRO,RAFAEL,FERNANDO,ALBERTO,PABLO,RAMON,JORGE,SERGIO,ENRIQUE,VICENTE,ANDRES,DIEGO,VICTOR,IGNACIO,ADRIAN,ALVARO,RAUL,EDUARDO,JOAQUIN,IVAN,OSCAR,RUBEN,SANTIAGO,ROBERTO,ALFONSO,JAIME,MARIO,GABRIEL,RICARDO,EMILIO,JULIO,SALVADOR,MARCOS,TOMAS,JULIAN,GUILLERMO,AGUSTIN,JORDI,FELIX,JOSEP,JOAN,CRISTIAN,CESAR,GONZALO,NICOLAS,MOHAMED,HUGO,DOMINGO,MARTIN,SEBASTIAN,MARC,FELIPE,ALFREDO,MARIANO,ISMAEL,SAMUEL,HECTOR,AITOR,GREGORIO,ESTEBAN,XAVIER,RODRIGO,LORENZO,ARTURO,EUGENIO,ALEX,IKER,A.,HIPOLITO,WILFREDO,ORLANDO,ZENOBIO,JONATAN,YONATAN,UBALDO,J."
            ListaNombres &= "LUCAS,CRISTOBAL,ALBERT,BORJA,VALENTIN,ALEXANDER,ADOLFO,MARCO,GERMAN,JONATHAN,ERNESTO,CHRISTIAN,ISAAC,BENITO,GUSTAVO,JOEL,AARON,ABEL,MARIA,Mª,CARMEN,ANA,ISABEL,DOLORES,PILAR,TERESA,JOSEFA,ROSA,CRISTINA,ANGELES,ANTONIA,LAURA,FRANCISCA,ELENA,MERCEDES,LUISA,MARTA,CONCEPCION,ROSARIO,LUCIA,JOSE,JUANA,PAULA,SARA,MANUELA,RAQUEL,BEATRIZ,EVA,PATRICIA,ROCIO,VICTORIA,ENARNACION,JULIA,BELEN,SILVIA,ESTHER,ESTER,ANDREA,MONTSERRAT,NURIA,ANGELA,IRENE,INMACULADA,MONICA,ALBA,SANDRA,YOLANDA,MARGARITA,SONIA,ALICIA,MAR,SUSANA,MARINA,NATALIA,AMPARO,NIEVES,GLORIA,CLAUDIA,SOLEDAD,INES,LOURDES,VERONICA,CAROLINA,LUZ,BEGOÑA,NOELIA,CONSUELO,ASUNCION,LORENA,SOFIA,MILAGROS,ALEJANDRA,ESPERANZA,CATALINA,CARLA,OLGA,FATIMA,BLANCA,EMILIA,MIRIAM,AURORA,LIDIA,MAGDALENA,NEREA,DANIELA,CLARA,CELIA,ANNA,ELISA,EUGENIA,VIRGINIA,JOSEFINA,PURIFICACION,VANESA,REMEDIOS,GEMA,TRINIDAD,ADRIANA,VICENTA,CARLOTA,DEL CARMEN"

            ' The global file stays open across every company, so a NIF added for one company
            ' blocks a second record for the same NIF from a later one.
            NSF1.OpenFile(Datosglobales & "DATGL00.NSD", System.Reflection.Assembly.GetExecutingAssembly)
            losdatos = Split(Carpeta, "|")
            For INDICE = 0 To losdatos.Length - 1

                TEMPANO = "19"

                If Trim(losdatos(INDICE)) <> "" Then
                    '
                    ' Change path to CN saving dir
                    '
                    Dim ultima_carpeta_TRABAJO As String
                    ' Passes aux_config_dir as sPath and RutaTrabajo as sName, so aux_config_dir
                    ' becomes the folder of the .NST file and RutaTrabajo its name without
                    ' extension. GetComun then uses both.
                    m_Separate(losdatos(INDICE), aux_config_dir, RutaTrabajo)
                    Comun = Main1.GetComun(Replace(RutaTrabajo, ".NST", ""), aux_config_dir)
                    ultima_carpeta_TRABAJO = losdatos(INDICE)
                    ' The same split gives aux_empresa as the company name taken from the file
                    ' name and RutaComun as the extension. The tables are then opened from that
                    ' folder.
                    m_Separate(ultima_carpeta_TRABAJO, aux_config_dir, aux_empresa, RutaComun)
                    MainMenu.SharedSubs.OpenTable(NSF, aux_empresa, "Datos", aux_config_dir)
                    MainMenu.SharedSubs.OpenTable(NSF_PLAN, aux_empresa, "Planc", aux_config_dir)
                    max_long_aux = Main1.GetMaxAux(Main1.GetTotal("AUX", aux_config_dir, aux_empresa))

                    ' When GetMaxAux gives 0, an account code length of 10 is assumed.
                    If max_long_aux = 0 Then
                        max_long_aux = 10
                    End If
                    With NSF
                        .MoveFirst()

                        While .Eof = False
                            ' These module-level values are cleared for each record so a previous
                            ' record's name parts never carry over.
                            Tipovia = ""
                            myname = ""
                            surname = ""
                            NIF = CleanNIF(.KField(3))

                            ' Only records whose trimmed account code is exactly max_long_aux
                            ' characters long and whose cleaned NIF has at least 7 characters are
                            ' processed. All other records are passed over without any incident
                            ' line.
                            If Len(Trim(.KField(1))) = max_long_aux And Len(NIF) >= 7 Then
                                If NIF.Trim = "" Then
                                    SD.Append(NSF.KField(1) & vbTab & "ElNif vacio datos supletorios Datos" & Comun & ".nsd " & vbTab & aux_empresa & vbCrLf)
                                Else
                                    If Not Comprobar_Nif(NIF) Then
                                        SD.Append(NSF.KField(1) & vbTab & NIF & " erroneo " & NSF.KField(2).Trim & " " & vbTab & aux_empresa & vbCrLf)
                                    Else


                                        ' Planc is filtered again for each record by this
                                        ' account's code, and the record count chooses the case.
                                        ' With none, the code is reported; with one, the NIF is
                                        ' filled or compared; with more, a duplicate is reported.
                                        NSF_PLAN.Filter("", 0, 2000000000, "", "")
                                        NSF_PLAN.MoveFirst()
                                        NSF_PLAN.Filter("CUENTA=" & NSF.KField(1), 0, 2000000000, "", "")
                                        NSF_PLAN.MoveFirst()

                                        Select Case NSF_PLAN.RecordCount
                                            Case 0
                                                SD.Append(NSF.KField(1) & vbTab & "La cuenta existe en supletorios, pero no en el plan contable " & vbTab & aux_empresa & vbCrLf)

                                            Case 1
                                                ' Chr(0) padding is removed before the blank test,
                                                ' so a field holding only null characters counts as
                                                ' empty. Only then are the NIF, fields 20 and 21,
                                                ' and Datos field 14 copied into Planc.
                                                If Trim(Replace(NSF_PLAN.KField(14), Chr(0), "")) = "" Then

                                                    NSF_PLAN.Edit()
                                                    NSF_PLAN.Kfield(14) = NIF.Trim
                                                    NSF_PLAN.KField(20) = NSF.KField(20)
                                                    NSF_PLAN.KField(21) = NSF.KField(21)
                                                    NSF_PLAN.Kfield(15) = NSF.Kfield(14)
                                                    NSF_PLAN.Update()
                                                ElseIf Trim(Replace(NSF_PLAN.KField(14), Chr(0), "")) <> NIF Then
                                                    SD.Append(NSF.KField(1) & vbTab & "Hay diferencias de Nif entre plan y datos supletorios: Plan: " & NSF_PLAN.KField(14).Trim & " Datos: " & NSF.KField(3) & vbTab & aux_empresa & vbCrLf)
                                                End If
                                            Case Else
                                                SD.Append(NSF.KField(1) & vbTab & "Existe más de una cuenta en el plan contable con el mismo código." & vbTab & aux_empresa & vbCrLf)
                                        End Select
                                        NSF1.Filter("NIF =" & NIF, 0, 2000000000, "", "")
                                        NSF1.MoveFirst()

                                        ' A global record is added only when no record with this
                                        ' NIF exists yet. The first company and account seen for a
                                        ' NIF supply all of its data.
                                        If NSF1.RecordCount = 0 Then


                                            NSF1.AddNew()
                                            ' When Datos field 28 is "1", that flag goes to the
                                            ' status field 78 and the whole name to field 27
                                            ' without splitting. Otherwise individuals (see
                                            ' Persona) have their name split into fields 2 and 27,
                                            ' and entities keep the full unaccented name in field
                                            ' 27.
                                            If NSF.KField(28) = "1" Then
                                                NSF1.KField(78) = NSF.KField(28)
                                                NSF1.KField(27) = NSF.KField(2)
                                            Else
                                                If Persona(NIF) Then
                                                    dividir_nombre(Trim(NSF.KField(2)))
                                                    NSF1.KField(2) = myname
                                                    NSF1.KField(27) = surname
                                                Else
                                                    NSF1.KField(27) = QUITAR_ACENTOS(NSF.KField(2))
                                                End If
                                            End If
                                            NSF1.KField(3) = NIF
                                            NSF1.KField(4) = NSF.KField(4).Trim
                                            NSF1.KField(28) = Tipovia
                                            ' When Datos field 5 is blank and the NIF is not an
                                            ' individual's, digits 2 and 3 of the NIF fill it. For
                                            ' example "B28123456" gives 28, within 1 to 52, so
                                            ' field 5 becomes "28000"; a value outside that range
                                            ' leaves it blank.
                                            If Trim(NSF.KField(5)) = "" Then
                                                If Not Persona(NIF) Then
                                                    Dim pp As Double
                                                    pp = CDbl(Val(Mid(NIF, 2, 2)))
                                                    If pp >= 1 And pp <= 52 Then
                                                        NSF1.KField(5) = Mid(NIF, 2, 2) & "000"
                                                    End If
                                                End If
                                            Else
                                                NSF1.KField(5) = NSF.KField(5)
                                            End If
                                            ' Fields 6 to 8, 10 to 14 and 16 to 19 are copied to
                                            ' the same positions. Field 9 is not copied, field 80
                                            ' receives TEMPANO, and field 15 is handled apart
                                            ' below.
                                            For COLUMNAORIGEN = 6 To 8
                                                COLUMNADESTINO = COLUMNAORIGEN

                                                NSF1.KField(COLUMNADESTINO) = NSF.KField(COLUMNAORIGEN)
                                            Next
                                            NSF1.KField(80) = TEMPANO

                                            For COLUMNAORIGEN = 10 To 14
                                                COLUMNADESTINO = COLUMNAORIGEN

                                                NSF1.KField(COLUMNADESTINO) = NSF.KField(COLUMNAORIGEN)
                                            Next

                                            ' A blank or "-" country defaults to ES
                                            Dim Pais As String
                                            Pais = Trim(NSF.KField(15))
                                            If Pais = "" Then
                                                NSF1.KField(15) = "ES"
                                            Else
                                                If Pais = "-" Then
                                                    NSF1.KField(15) = "ES"
                                                Else
                                                    NSF1.KField(15) = NSF.KField(15)
                                                End If
                                            End If

                                            For COLUMNAORIGEN = 16 To 19
                                                COLUMNADESTINO = COLUMNAORIGEN

                                                NSF1.KField(COLUMNADESTINO) = NSF.KField(COLUMNAORIGEN)
                                            Next

                                            NSF1.Update()
                                        End If
                                    End If
                                End If
                            End If

                            .MoveNext()
                            NumeroCuentas = NumeroCuentas + 1
                        End While
                    End With
                    ' Each company's tables are closed here so the next .NST file can reopen NSF
                    ' and NSF_PLAN; the global file stays open until Finally.
                    NSF_PLAN.CloseDB()
                    NSF.CloseDB()
                End If
            Next INDICE
        Catch EX As Exception
            Return "ERROR: " & EX.Message
        Finally

            NSF.CloseDB()
            NSF1.CloseDB()
            NSF_PLAN.CloseDB()
        End Try
        ' On success the result is "OK¬" followed by one tab-separated line per incident: account
        ' code, message and company name.
        Return "OK¬" & SD.ToString

    End Function
    ''' <summary>
    ''' Clean NIF and return only characters from A to Z and numbers from 0-9
    ''' </summary>
    ''' <param name="nif">NIF to be cleaned</param>
    ''' <returns>Cleaned NIF</returns>
    Public Function CleanNIF(ByVal nif As String) As String
        ' Trims and uppercases, then keeps only ASCII digits and A to Z. For example "
        ' 12.345.678-z " becomes "12345678Z"; characters such as Ñ, dots and dashes are dropped.
        Dim limpio As String = ""
        nif = UCase(Trim(nif))

        For i = 1 To Len(nif)
            Dim x As Integer
            x = Asc(Mid(nif, i, 1))
            If (x >= Asc("0") And x <= Asc("9")) Or (x >= Asc("A") And x <= Asc("Z")) Then
                limpio = limpio & Mid(nif, i, 1)
            End If
        Next
        Return limpio

    End Function
    Public Function Comprobar_Nif(ByVal Elnif As String) As Boolean
        Return True

    End Function
    ''' <summary>
    ''' Classifies a NIF by its first character. Digits and K, L, M, X, Y or Z count as an
    ''' individual and return True. Every other letter, and an empty string, returns False. For
    ''' example "X1234567L" gives True and "B28123456" gives False.
    ''' </summary>
    Public Function Persona(ByVal nif As String) As Boolean
        ' Organizaciones:
        '       Son en general personas jurídicas. En la mayoría de los casos pueden ser identificados con las siguientes letras iniciales:
        '      E: Comunidad de bienes y herencias yacentes
        '       A: Sociedades Anónimas
        '       B: Sociedades de Responsabilidad limitada
        '       C: Sociedades colectivas
        '       D: Sociedades comanditarias
        '       F: Sociedades cooperativas
        '       G: Asociaciones
        '       H: Comunidades de propietarios en régimen de propiedad horizontal
        '       J: Sociedades civiles
        '       P: Corporaciones locales (Ayuntamientos, Diputaciones, etc.)
        '       Q: Organismos públicos
        '       R: Congregaciones e instituciones religiosas
        '       S: Organos de la Administración del Estado y de las CC.AA.
        '       U: Uniones Temporales de Empresas
        '       V: Otros tipos no definidos en el resto de claves

        ' Personas físicas (mayoría de los casos):
        ' Tampoco las personas físicas son organizaciones pero, en la inmensa mayoría de los casos, su identificador fiscal se compone de nueve
        ' dígitos, el último de ellos una letra que, en los DNI españoles y de extranjeros, se calcula en función del resto. En el caso de los DNI, 
        ' además, la primera cifra marca el tramo en el que se registró en su día el DNI. Finalmente, la letra genérica N se puede utilizar si el 
        ' emisor decide no completar la serie de números, y la Y, para las emitidas por Suiza, una vez agotadas sus series numéricas.

        '       0: Extinguidas (no se utiliza desde los años sesenta del siglo 20). También se utiliza para los DNI de menores de 14 años.
        '       1: 14.000.501-15.000.000 (código anterior a mediados de los 70)
        '       2: 15.000.001-25.000.000 (hasta 1980)
        '       3: 25.000.001-35.000.000 (hasta 1988)
        '       4: 35.000.001-48.500.000 (hasta 1994)
        '       5: 48.500.001-60.000.000 (hasta 1994)
        '       6: 60.000.001-75.500.000 (hasta oct 1999)
        '       7: 75.500.001-87.000.000 (hasta dic 2000)
        '       8: 87.000.001-97.000.000 (hasta 2002)
        '       9: 97.000.001-99.999.999 (descartados)
        '       L: 000.000.000-999.999.999
        '       M: Códigos utilizados por la policía para los IP del documento único de identidad (extranjeros)
        '       K: 000.000.000-999.999.999
        '       X: Códigos utilizados por la policía para los IP del documento nacional de identidad (un solo carácter alfabético)
        '       Y: N028. 000.000-999.999
        '       Z: Suiza (sucesora de la letra Y)
        Dim l As String = UCase(Left(nif, 1))
        Select Case l
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "K", "L", "M", "X", "Y", "Z"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Splits a full name into module-level myname and surname. A name without a space goes whole
    ''' into myname, without removing accents. Otherwise parentheses become spaces, accents are
    ''' removed, and each space-separated word goes to myname when it occurs in ListaNombres, or to
    ''' surname otherwise, keeping the original order.
    ''' </summary>
    Public Sub dividir_nombre(ByVal NOMBRECOMPLETO As String)
        Dim i As Integer
        Dim A() As String
        If InStr(NOMBRECOMPLETO, " ") = 0 Then
            myname = NOMBRECOMPLETO
            surname = ""
            Exit Sub
        End If
        myname = ""
        surname = ""
        NOMBRECOMPLETO = Replace(Replace(NOMBRECOMPLETO, "(", " "), ")", " ")
        A = Split(QUITAR_ACENTOS(NOMBRECOMPLETO), " ")
        For i = 0 To UBound(A)
            ' InStr finds the word anywhere in the list, not only as a whole entry. So "SAN"
            ' matches inside "SANTIAGO", "DEL" matches inside "DEL CARMEN", and an empty word from
            ' a double space matches too and is trimmed away later. For example, "GARCIA LOPEZ
            ' JUAN" gives myname "JUAN" and surname "GARCIA LOPEZ".
            If InStr(1, ListaNombres, A(i)) <> 0 Then
                myname = myname & A(i) & " "
            Else
                surname = surname & A(i) & " "
            End If
        Next i
        myname = Trim(myname)
        surname = Trim(surname)
    End Sub
    ''' <summary>
    ''' Uppercases and trims first, so lowercase accented vowels are caught too; only acute accents
    ''' on A, E, I, O and U are replaced, and letters such as Ñ or Ü stay as they are.
    ''' </summary>
    Private Function QUITAR_ACENTOS(ByVal NOMBRECOMPLETO As String) As String
        NOMBRECOMPLETO = Trim(UCase(NOMBRECOMPLETO))
        NOMBRECOMPLETO = Replace(NOMBRECOMPLETO, "Á", "A")
        NOMBRECOMPLETO = Replace(NOMBRECOMPLETO, "É", "E")
        NOMBRECOMPLETO = Replace(NOMBRECOMPLETO, "Í", "I")
        NOMBRECOMPLETO = Replace(NOMBRECOMPLETO, "Ó", "O")
        Return Replace(NOMBRECOMPLETO, "Ú", "U")
    End Function


End Module
