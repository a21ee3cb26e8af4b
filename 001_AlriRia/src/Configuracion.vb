Imports System.Text

Public Class Configuracion
    ''' <summary>
    ''' User is the key under which the ENLACE, SALIDA, LINEAS and RESTAURACOPIA GlobalConfig values
    ''' are read and written. The constructor leaves it empty, so a caller has to set it before
    ''' using those methods.
    ''' </summary>
    Public User As String = ""
    Public AppPath As String = ""
    ''' <summary>
    ''' The constructor never sets Menu. GraficosCuentas2, Informes2, GrabaConfig,
    ''' VerificarEstruturadePlan, Copias2 and ModificaAño2 all read it, so it must be assigned
    ''' before any of them runs.
    ''' </summary>
    Public Menu As Menu
    Public ID As String = ""
    Public UserName As String = ""
    Private Empresa As String = ""
    Private ConfigDir As String = ""
    Private DatosDir As String = ""
    Private GlobalDataDir As String = ""
    Private DatoscomunesDir As String = ""
    ''' <summary>
    ''' Holds what GetComun returns for the company file. It is spliced into every per-company file
    ''' name (PLANC, ENLAC and the tables fixYear edits), so all those names share one value
    ''' computed in the constructor.
    ''' </summary>
    Private comun As String = Space(2)
    Private PlanC As String = ""
    ''' <summary>
    ''' The company file path. It goes to GetComun, to GrabaConfig's PutTotal and to the year-change
    ''' GetTotal/PutTotal calls, while most other methods pass Empresa with DatosDir instead.
    ''' </summary>
    Dim Emp As String = ""
    Private GrafDir As String = ""

    ''' <summary>
    ''' Starts as DatosDir &amp; "ENLAC" &amp; comun &amp; ".NSD". READENLACES and HayEnlace
    ''' overwrite it whenever they get a non-blank path, and SAVEENLACES writes to whichever path
    ''' was set last.
    ''' </summary>
    Private FicEnlace As String = ""

    Public Sub New(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal Empresa1 As String, ByVal GlobalDatadir1 As String, Optional ByVal Datoscomunesdir1 As String = "")
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Empresa = Empresa1

        ' An Empresa containing a backslash is taken as a full path. Otherwise it is a bare name,
        ' e.g. DatosDir "C:\Datos\" with Empresa "E01" gives "C:\Datos\E01.nst".
        If Empresa1.Contains("\") Then Emp = Empresa Else Emp = DatosDir & Empresa & ".nst"
        ' comun has to be computed before the PLANC and ENLAC names below, because both are built
        ' from it.
        comun = GetComun(Emp, "")

        PlanC = DatosDir & "PLANC" & comun & ".NSD"

        GrafDir = ConfigDir & "Graficos\"

        FicEnlace = DatosDir & "ENLAC" & comun & ".NSD"
        GlobalDataDir = GlobalDatadir1
        DatoscomunesDir = Datoscomunesdir1
        If Not IO.Directory.Exists(GrafDir) Then IO.Directory.CreateDirectory(GrafDir)
    End Sub

    ''' <summary>
    ''' Dispatches a request of the form "CODE|payload". The text before the first "|" is
    ''' upper-cased and picks the handler, and the text after it becomes the handler's argument.
    ''' Unknown codes return an empty string.
    ''' </summary>
    Public Function EjecutaFunction(ByVal lafunction As String) As String


        ' Only Ldatos(1) is passed on, so anything after a second "|" is dropped. The codes that
        ' read Ldatos(1) raise IndexOutOfRangeException when the request has no "|", and this
        ' method does not catch it.
        Dim Ldatos() As String = lafunction.Split("|")
        Dim Elcodigo As String = Ldatos(0).ToUpper
        Dim resultado As String

        Select Case Elcodigo
            Case "READENLACES"
                resultado = READENLACES("")
            ' DELENLACES uses the same code path as SAVEENLACES, so a delete is the same upsert by
            ' id with whatever fields the payload carries.
            Case "SAVEENLACES", "DELENLACES"

                resultado = SAVEENLACES(Ldatos(1).ToString)
            Case "READENLAZADO"
                resultado = READENLAZADO("")
            ' Neither ENLAZADO code uses the payload. SAVEENLAZADO flips the stored flag rather
            ' than setting a given value.
            Case "SAVEENLAZADO"
                resultado = WRITEENLAZADO("")

            Case "LEETODOSEPIGRAFES"
                resultado = LeerTodosEpigrafes(Ldatos(1).ToString)

            Case "LEEEPIGRAFES"
                resultado = LeerEpigrafes(Ldatos(1).ToString)
            Case "GRABAEPIGRAFES"
                resultado = GrabaEpigrafes(Ldatos(1).ToString)
            Case "LEETABEMPRESA"
                resultado = LeertabEmpresa(Ldatos(1).ToString)

            Case "GRABATABEMPRESA"
                resultado = Graba_datos_empresa(Ldatos(1).ToString)
            Case "BORRAEPIGRAFE"
                resultado = BorrarEpigrafes(Ldatos(1).ToString)
            Case "RELLENARDATOSEMPRESA"
                resultado = Rellena_Datos_Poblacion(Ldatos(1).ToString)
            Case "MODIFICARAÑO"
                resultado = ModificaAñoEmpresa(Ldatos(1).ToString)

            Case Else
                resultado = ""
        End Select

        Return resultado
    End Function

    ''' <summary>
    ''' Always returns "", so LeerEpigrafes falls back to the raw code from field 2.
    ''' </summary>
    Private Function GetEpigrafe(ByVal Elepigrafe As String) As String

        Return ""
    End Function

    ''' <summary>
    ''' Deletes from the global datcg00 table using the integer in Losdatos, after MoveFirst on the
    ''' unfiltered file. A non-numeric argument makes CInt throw, and the caller gets "ERROR " plus
    ''' the message.
    ''' </summary>
    Public Function BorrarEpigrafes(ByVal Losdatos As String) As String
        Dim DatCG As New NSFileControl4.NSFile("", "", False)
        Dim Elnif As String = Trim(GetTotal("NIF", DatosDir, Empresa))
        Try

            DatCG.OpenFile(GlobalDataDir & "datcg00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            DatCG.MoveFirst()
            DatCG.Delete(CInt(Losdatos), False)

            Return "OK"

        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            DatCG.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Builds up to 14 tab-separated rows from the activity lines of the active NIF and company
    ''' year. Each row ends with the record bookmark. It returns "" when there is no NIF or the
    ''' table is empty, and "Error ..." on any exception.
    ''' </summary>
    Public Function LeerEpigrafes(ByVal Losdatos As String) As String

        Dim DatCG As New NSFileControl4.NSFile("", "", False)
        Dim DatGL As New NSFileControl4.NSFile("", "", False)
        Dim Elnif As String = Trim(GetTotal("NIF", DatosDir, Empresa))
        Dim Count As Integer
        Dim L As New StringBuilder
        Dim Elepigrafe As String = ""
        If Trim(Elnif) = "" Then Return ""


        Try

            DatCG.OpenFile(GlobalDataDir & "datcg00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            DatCG.MoveFirst()

            DatGL.OpenFile(GlobalDataDir & "datgl00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            DatGL.MoveFirst()
            If DatCG.RecordCount = 0 Then
                DatCG.CloseDB()
                DatGL.CloseDB()
                Return ""
            End If

            ' The year in the filter is "20" followed by the stored año value, e.g. año "24" gives
            ' "año =2024".
            DatCG.Filter("TIPO LINEA = ACTIVIDAD AND NIF =" & Trim(Elnif) & " and año =20" & GetTotal("año", DatosDir, Empresa), 0, 2000000000, "", "")
            DatCG.MoveFirst()

            ' If the current year has no activity lines, the filter falls back to the previous
            ' year: "24" becomes Val 24 - 1 = 23, so the filter asks for 2023.
            If DatCG.RecordCount = 0 Then
                DatCG.Filter("TIPO LINEA = ACTIVIDAD AND NIF =" & Trim(Elnif) & " and año =20" & Val(GetTotal("año", DatosDir, Empresa)) - 1, 0, 2000000000, "", "")
                DatCG.MoveFirst()
            End If

            ' Count numbers only the rows actually written, so skipped records leave no gaps in
            ' the numbering.
            Count = 1
            Do While Not DatCG.Eof
                ' Lines with a blank code, or with "S" in field 66, are skipped and do not take
                ' one of the 14 slots.
                If Trim(DatCG.KField(2, 0)) <> "" Then
                    If UCase(Trim(DatCG.KField(66, 0))) <> "S" Then
                        Elepigrafe = GetEpigrafe(DatCG.KField(2, 0))
                        If Elepigrafe = "" Then Elepigrafe = Trim(DatCG.KField(2, 0))
                        L.Append(Count)
                        L.Append(vbTab)
                        L.Append(Elepigrafe)
                        L.Append(vbTab)
                        ' The columns are: number, code, first character of the code, field 45,
                        ' field 5 formatted "#0.00" (1234.5 becomes "1234.50"), "S" when field 46
                        ' equals 1, an image path, and the bookmark. A non-numeric field 5 makes
                        ' CDbl throw, and the whole call returns "Error ...".
                        L.Append(Left(Elepigrafe, 1))
                        L.Append(vbTab)
                        L.Append(DatCG.KField(45, 0))
                        L.Append(vbTab)
                        L.Append(Format(CDbl(DatCG.KField(5, 0)), "#0.00"))
                        L.Append(vbTab)


                        ' Field 46 is the flag that GrabaEpigrafes resets to "0" on the other
                        ' lines of the NIF and year before it saves a new line flagged "1".
                        If Val(DatCG.KField(46, 0)) = 1 Then
                            L.Append("S")
                        Else
                            L.Append("")
                        End If
                        L.Append(vbTab)
                        L.Append("images/BT2/Rubber.png")
                        L.Append(vbTab)
                        L.Append(DatCG.BookMark)
                        L.Append(vbCrLf)

                        ' Stops after the 14th written row, so any further matching records are
                        ' not returned.
                        If Count = 14 Then Exit Do

                        Count = Count + 1
                    End If
                End If
                DatCG.MoveNext(True)
            Loop

            Return L.ToString

        Catch ex As Exception
            Return "Error " & ex.Message
        Finally
            DatCG.CloseDB()
            DatGL.CloseDB()
        End Try

    End Function


    ''' <summary>
    ''' Lists every IAE entry of the shared VSNSN00 table as "code description," items. Commas are
    ''' removed from descriptions so the comma stays an unambiguous separator, and the result ends
    ''' with a trailing comma.
    ''' </summary>
    Public Function LeerTodosEpigrafes(ByVal Losdatos As String) As String
        Dim L As New StringBuilder

        Dim Tabla As New NSFileControl4.NSFile("", "", False)

        Try

            WsElectricas.EnsureEmbeddedMasterData(DatoscomunesDir, "VSNSN00", {"nsc", "NSD"})
            Tabla.OpenFile(DatoscomunesDir & "VSNSN00.NSD", System.Reflection.Assembly.GetExecutingAssembly())
            Tabla.MoveFirst()

            Tabla.Filter("Campo1 = IAE", 0, 2000000000, "", "")
            Tabla.MoveFirst()
            Do While Not Tabla.Eof

                ' Each item is the code, a space, then the description. That is the shape
                ' GrabaEpigrafes cuts at its first space to get the code.
                L.Append(Trim(Tabla.KField(1, 0)) & " " & Trim(Tabla.KField(2, 0).Replace(",", "")))
                L.Append(",")
                Tabla.MoveNext(True)
            Loop

            Return L.ToString
        Catch ex As Exception
            Return "Error " & ex.Message
        Finally
            Tabla.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Saves the company screen from a "~"-separated payload. It uses the same positions as the
    ''' tab-separated output of LeertabEmpresa, with index 6 holding the NIF. Indexes up to 27 are
    ''' read, so a payload with fewer than 28 parts throws and the caller gets "ERROR ...".
    ''' </summary>
    Public Function Graba_datos_empresa(ByVal losdatos As String) As String
        Dim DatosDireccion As New NSFileControl4.NSFile("", "", False)
        Dim lasDirecciones() As String
        lasDirecciones = Split(losdatos, "~")
        Try
            With DatosDireccion
                .OpenFile(GlobalDataDir & "datdi00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
                .MoveFirst()
                ' Upserts the FISCAL address for the NIF: the first match is edited, or a new
                ' record is added with its NIF and address type set.
                .Filter("nif =" & lasDirecciones(6) & " and tipo direccion = FISCAL", 0, 2000000000, "", "")
                .MoveFirst()
                If .RecordCount <> 0 Then
                    .Edit()
                Else
                    .AddNew()
                    .KField(3, 0) = Trim(lasDirecciones(6))
                    .KField(2, 0) = "FISCAL"
                End If
                ' This index-to-field mapping must stay identical to the one in LeertabEmpresa.
                ' For example, payload index 11 is written to field 74, and LeertabEmpresa reads
                ' field 74 back into slot 11.
                .KField(4, 0) = Trim(lasDirecciones(1))
                .KField(6, 0) = Trim(lasDirecciones(2))
                .KField(5, 0) = Trim(lasDirecciones(3))
                .KField(7, 0) = Trim(lasDirecciones(4))
                .KField(74, 0) = Trim(lasDirecciones(11))
                .KField(28, 0) = Trim(lasDirecciones(12))
                .KField(69, 0) = Trim(lasDirecciones(13))
                .KField(29, 0) = Trim(lasDirecciones(14))
                .KField(70, 0) = Trim(lasDirecciones(15))
                .KField(71, 0) = Trim(lasDirecciones(16))
                .KField(72, 0) = Trim(lasDirecciones(17))
                .KField(30, 0) = Trim(lasDirecciones(18))
                .KField(31, 0) = Trim(lasDirecciones(19))
                .KField(32, 0) = Trim(lasDirecciones(20))
                .KField(73, 0) = Trim(lasDirecciones(21))
                .KField(10, 0) = Trim(lasDirecciones(22))
                .KField(35, 0) = Trim(lasDirecciones(23))
                .KField(11, 0) = Trim(lasDirecciones(24))
                .KField(18, 0) = Trim(lasDirecciones(25))
                .KField(33, 0) = Trim(lasDirecciones(26))
                .Update()
                .CloseDB()

                ' The same NSFile object is reopened on datgl00 after datdi00 is closed, and
                ' Finally calls CloseDB on it once more.
                .OpenFile(GlobalDataDir & "datgl00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
                .MoveFirst()
                .Filter("nif =" & lasDirecciones(6), 0, 2000000000, "", "")
                .MoveFirst()
                If .RecordCount <> 0 Then
                    .Edit()
                Else
                    .AddNew()
                    .KField(3, 0) = lasDirecciones(6)
                End If
                ' Index 27 goes to field 27. Field 2 gets index 9 only when Persona returns True
                ' for the NIF; otherwise it is cleared.
                .KField(27, 0) = Trim(lasDirecciones(27))
                If Persona(lasDirecciones(6)) = True Then
                    .KField(2, 0) = Trim(lasDirecciones(9))
                Else
                    .KField(2, 0) = ""
                End If
                .Update()
                .CloseDB()
                ' Once both tables are updated, the payload's NIF is stored with PutTotal under
                ' "NIF", the same key that the epigrafe methods pass to GetTotal.
                PutTotal("NIF", lasDirecciones(6), Empresa)
            End With
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            DatosDireccion.CloseDB()
        End Try
    End Function


    ''' <summary>
    ''' Returns 31 tab-joined slots (indexes 0–30) for the NIF given in Losdatos. Slots never set
    ''' (0, 5, 28–30, and also 10 when a FISCAL address exists) are Nothing, and Join renders them
    ''' as empty strings.
    ''' </summary>
    Public Function LeertabEmpresa(ByVal Losdatos As String) As String
        Dim DatosDireccion As New NSFileControl4.NSFile("", "", False)
        Dim Elnif As String = Trim(GetTotal("NIF", DatosDir, Empresa))
        Dim Elnif1 As String = Trim(Losdatos)
        Dim lasDirecciones(30) As String
        Try
            ' The check is made on the argument, not on the NIF obtained from GetTotal.
            If Trim(Elnif1) = "" Then
                Return "Error: No hay Nif activo"
            End If
            With DatosDireccion
                .OpenFile(GlobalDataDir & "datdi00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
                .MoveFirst()
                .Filter("nif =" & Elnif1 & " and tipo direccion = FISCAL", 0, 2000000000, "", "")
                .MoveFirst()
                lasDirecciones(6) = Elnif1
                If .RecordCount <> 0 Then
                    lasDirecciones(1) = Trim(.KField(4, 0))
                    lasDirecciones(2) = Trim(.KField(6, 0))
                    lasDirecciones(3) = Trim(.KField(5, 0))
                    lasDirecciones(4) = Trim(.KField(7, 0))
                    lasDirecciones(7) = GetTotal("REF", DatosDir, Empresa)
                    lasDirecciones(8) = GetTotal("Notas", DatosDir, Empresa)
                    ' Slot 9 holds the "~"-joined text returned by GetTituloCuentaGlobales2, and
                    ' slot 27 receives a copy of it.
                    lasDirecciones(9) = GetTituloCuentaGlobales2(lasDirecciones(6), False)
                    lasDirecciones(11) = Trim(.KField(74, 0))
                    lasDirecciones(12) = Trim(.KField(28, 0))
                    lasDirecciones(13) = Trim(.KField(69, 0))
                    lasDirecciones(14) = Trim(.KField(29, 0))
                    lasDirecciones(15) = Trim(.KField(70, 0))
                    lasDirecciones(16) = Trim(.KField(71, 0))
                    lasDirecciones(17) = Trim(.KField(72, 0))
                    lasDirecciones(18) = Trim(.KField(30, 0))
                    lasDirecciones(19) = Trim(.KField(31, 0))
                    lasDirecciones(20) = Trim(.KField(32, 0))
                    lasDirecciones(21) = Trim(.KField(73, 0))
                    lasDirecciones(22) = Trim(.KField(10, 0))
                    lasDirecciones(23) = Trim(.KField(35, 0))
                    lasDirecciones(24) = Trim(.KField(11, 0))
                    lasDirecciones(25) = Trim(.KField(18, 0))
                    lasDirecciones(26) = Trim(.KField(33, 0))
                    lasDirecciones(27) = lasDirecciones(9)
                Else
                    lasDirecciones(1) = ""
                    lasDirecciones(2) = ""
                    lasDirecciones(3) = ""
                    lasDirecciones(4) = ""
                    lasDirecciones(7) = GetTotal("REF", DatosDir, Empresa)
                    lasDirecciones(8) = GetTotal("Notas", DatosDir, Empresa)
                    lasDirecciones(9) = GetTituloCuentaGlobales2(lasDirecciones(6), False)
                    If Trim(lasDirecciones(9)) = "" Then lasDirecciones(9) = Trim(GetTotal("NombreFiscal", DatosDir, Empresa))
                    lasDirecciones(10) = GetTotal("CCAA", DatosDir, Empresa)
                    lasDirecciones(11) = GetTotal("Municipio", DatosDir, Empresa)
                    lasDirecciones(12) = ""
                    lasDirecciones(13) = ""
                    lasDirecciones(14) = ""
                    lasDirecciones(15) = ""
                    lasDirecciones(16) = ""
                    lasDirecciones(17) = ""
                    lasDirecciones(18) = ""
                    lasDirecciones(19) = ""
                    lasDirecciones(20) = ""
                    lasDirecciones(21) = ""
                    lasDirecciones(22) = ""
                    lasDirecciones(23) = ""
                    lasDirecciones(24) = ""
                    lasDirecciones(25) = ""
                    lasDirecciones(26) = ""
                    lasDirecciones(27) = lasDirecciones(9)
                End If
            End With
            Return Join(lasDirecciones, vbTab)
        Catch ex As Exception
            Return "ERROR" & ex.Message
        Finally
            DatosDireccion.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the NIF in datgl00. If field 82 is filled it returns "~" plus that field; otherwise
    ''' it returns field 2, "~", field 27 (e.g. "ANA" and "X" give "ANA~X"). It returns "" when
    ''' there is no record, and also on any exception, because the empty Catch falls through to the
    ''' final Return.
    ''' </summary>
    Public Function GetTituloCuentaGlobales2(ByVal elnif As String, Optional ByVal ConsultaHacienda As Boolean = True) As String

        Dim Tabla As New NSFileControl4.NSFile("", "", False)
        Dim Titulo As String = ""
        Try

            Tabla.OpenFile(GlobalDataDir & "datgl00.nsd", System.Reflection.Assembly.GetExecutingAssembly())

            Tabla.Filter("nif =" & Trim(elnif), 0, 2000000000, "", "")
            Tabla.MoveFirst()
            ' RecordCount is converted to Boolean here, so any nonzero count counts as found.
            If Tabla.RecordCount Then
                If Trim(Tabla.KField(82, 0)) <> "" Then
                    Titulo = "~" & Trim(Tabla.KField(82, 0))
                Else
                    Return Trim(Tabla.KField(2, 0)) & "~" & Trim(Tabla.KField(27, 0))
                End If
            End If
            Return Titulo

        Catch ex As Exception

        Finally
            Tabla.CloseDB()


        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Adds an activity line for the active NIF and year from a "~" payload. Index 0 is the code
    ''' and description, 1 goes to field 45, 2 is the amount and 3 is the flag. Without a NIF it
    ''' returns an error text and touches nothing.
    ''' </summary>
    Public Function GrabaEpigrafes(ByVal Losdatos As String) As String
        Dim Losdato() As String = Split(Losdatos, "~")
        Dim DatCG As New NSFileControl4.NSFile("", "", False)
        Dim Elnif As String = Trim(GetTotal("NIF", DatosDir, Empresa))
        If Trim(Elnif) = "" Then Return "ERROR: No se puede grabar epigrafes sin Nif"

        Try

            DatCG.OpenFile(GlobalDataDir & "datcg00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            DatCG.MoveFirst()

            ' When the new line is flagged "1", field 46 is first reset to "0" on every existing
            ' line of this NIF and year. The new line then ends up as the only one flagged.
            If Losdato(3) = "1" Then
                DatCG.Filter("TIPO LINEA = ACTIVIDAD AND NIF =" & Trim(Elnif) & " AND AÑO =20" & GetTotal("año", DatosDir, Empresa), 0, 2000000000, "", "")
                DatCG.MoveFirst()
                Do While Not DatCG.Eof
                    If Val(DatCG.KField(46, 0)) <> 0 Then
                        DatCG.Edit()
                        DatCG.KField(46, 0) = "0"
                        DatCG.Update()
                    End If
                    DatCG.MoveNext(True)
                Loop
            End If

            DatCG.Filter("TIPO LINEA = ACTIVIDAD AND NIF =" & Trim(Elnif) & " AND AÑO =20" & GetTotal("año", DatosDir, Empresa), 0, 2000000000, "", "")
            DatCG.MoveFirst()
            DatCG.AddNew()
            DatCG.KField(1, 0) = "ACTIVIDAD"
            ' Taking Mid up to the position of the first space keeps that space, e.g. "A12 Texto"
            ' gives "A12 ". When there is no space, InStr is 0 and the stored code is empty.
            DatCG.KField(2, 0) = Mid(Losdato(0), 1, InStr(Losdato(0), " "))
            DatCG.KField(3, 0) = Trim(Elnif)
            ' A non-numeric amount makes CDbl throw, and the caller gets "ERROR ..." with no
            ' record written.
            DatCG.KField(5, 0) = RoundD(CDbl(Losdato(2)), 2).ToString
            ' Field 39 stores the full year, "20" followed by the stored two-digit value.
            DatCG.KField(39, 0) = "20" & GetTotal("año", DatosDir, Empresa)
            DatCG.KField(45, 0) = Losdato(1)
            DatCG.KField(46, 0) = Losdato(3)
            DatCG.Update()

            Return "OK"

        Catch ex As Exception
            Return "ERROR " & ex.Message
        Finally
            DatCG.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Given a postal code, returns "cc~f5~f2~f3~f6~", where cc is the two-digit code that
    ''' Comunidades holds for the first two digits. A blank postal code returns "". Every exception
    ''' is swallowed and ends in "".
    ''' </summary>
    Public Function Rellena_Datos_Poblacion(ByVal Losdatos As String) As String
        Dim CodPostal As New NSFileControl4.NSFile("", "", False)
        Dim L As New StringBuilder
        Dim Elcp As String = Losdatos
        Dim Comunidades(99) As String

        Try
            ' Comunidades is indexed by postal prefix 1–52. Indexes never assigned (0 and 53–99)
            ' stay Nothing.
            Comunidades(4) = "1"
            Comunidades(11) = "1"
            Comunidades(14) = "1"
            Comunidades(18) = "1"
            Comunidades(21) = "1"
            Comunidades(23) = "1"
            Comunidades(29) = "1"
            Comunidades(41) = "1"
            Comunidades(22) = "2"
            Comunidades(44) = "2"
            Comunidades(50) = "2"
            Comunidades(33) = "3"
            Comunidades(7) = "4"
            Comunidades(35) = "5"
            Comunidades(38) = "5"
            Comunidades(39) = "6"
            Comunidades(5) = "7"
            Comunidades(9) = "7"
            Comunidades(24) = "7"
            Comunidades(34) = "7"
            Comunidades(37) = "7"
            Comunidades(40) = "7"
            Comunidades(42) = "7"
            Comunidades(47) = "7"
            Comunidades(49) = "7"
            Comunidades(2) = "8"
            Comunidades(13) = "8"
            Comunidades(16) = "8"
            Comunidades(19) = "8"
            Comunidades(45) = "8"
            Comunidades(8) = "9"
            Comunidades(17) = "9"
            Comunidades(25) = "9"
            Comunidades(43) = "9"
            Comunidades(3) = "10"
            Comunidades(12) = "10"
            Comunidades(46) = "10"
            Comunidades(6) = "11"
            Comunidades(10) = "11"
            Comunidades(15) = "12"
            Comunidades(27) = "12"
            Comunidades(32) = "12"
            Comunidades(36) = "12"
            Comunidades(28) = "13"
            Comunidades(30) = "14"
            Comunidades(31) = "15"
            Comunidades(1) = "16"
            Comunidades(48) = "16"
            Comunidades(20) = "16"
            Comunidades(26) = "17"
            Comunidades(51) = "18"
            Comunidades(52) = "19"

            WsElectricas.EnsureEmbeddedMasterData(DatoscomunesDir, "CPNSN00", {"nsc", "NSD"})
            CodPostal.OpenFile(DatoscomunesDir & "cpnsn00.nsd", System.Reflection.Assembly.GetExecutingAssembly())
            CodPostal.MoveFirst()
            If Trim(Elcp) <> "" Then
                CodPostal.Filter("cp=" & Trim(Elcp), 0, 2000000000, "", "")
                CodPostal.MoveFirst()
                ' Worked examples: "28001" gives index 28 and "13"; "07001" gives "4", padded to
                ' "04"; an unassigned prefix pads Nothing to "00". A non-numeric prefix makes CInt
                ' throw, and the method returns "".
                L.Append(Right("00" & Comunidades(CInt(Mid(Elcp, 1, 2))), 2))
                L.Append("~")
                L.Append(Trim(CodPostal.KField(5, 0)))
                L.Append("~")
                L.Append(Trim(CodPostal.KField(2, 0)))
                L.Append("~")
                L.Append(Trim(CodPostal.KField(3, 0)))
                L.Append("~")
                L.Append(Trim(CodPostal.KField(6, 0)))
                L.Append("~")
            End If
            Return L.ToString

        Catch ex As Exception

        Finally
            CodPostal.CloseDB()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads Menu values 0 and 1 as the account range and value 2 as the level to filter the PLANC
    ''' table. Each matching account becomes a "0", tab, code, tab, trimmed name line.
    ''' </summary>
    Public Function GraficosCuentas2() As String

        Dim TPlanc As New NSFileControl4.NSFile("", "", False)
        TPlanc.OpenFile(PlanC, System.Reflection.Assembly.GetExecutingAssembly())
        TPlanc.Filter("CUENTA => " & Menu.GetValue(0) & " And CUENTA <= " & Menu.GetValue(1) & " And NIVEL = " & Menu.GetValue(2), 0, 2000000000, "", "")
        TPlanc.MoveFirst()
        Dim lascuentas As New StringBuilder
        Do While Not TPlanc.Eof
            lascuentas.Append("0" & vbTab & TPlanc.KField(1, 0) & vbTab & TPlanc.KField(2, 0).Trim & vbCrLf)
            TPlanc.MoveNext(True)
        Loop
        TPlanc.CloseDB()
        Return lascuentas.ToString
    End Function


    ''' <summary>
    ''' Stores the output choice as GetOption minus one, and the line count with dots removed
    ''' ("1.000" becomes "1000"), both under User. It then calls MaxLineas and always returns "".
    ''' </summary>
    Public Function Informes2() As String
        Dim Salida As Integer = Menu.GetOption() - 1
        Dim Lineas As String = Menu.GetValue(13)

        MainMenu.SharedSubs.GlobalConfig("SALIDA", ConfigDir, User) = Salida
        MainMenu.SharedSubs.GlobalConfig("LINEAS", ConfigDir, User) = Lineas.Replace(".", "")
        MainMenu.SharedSubs.MaxLineas(User, ConfigDir, True)
        Return ""
    End Function


    ''' <summary>
    ''' For function 1005, the structure is validated first. Then every Menu item whose Clave starts
    ''' with "#" is written through PutTotal to the company file Emp under the key without the "#",
    ''' e.g. "#NIVEL" becomes "NIVEL". On failure the full ex.ToString is returned.
    ''' </summary>
    Public Function GrabaConfig() As String

        If Menu.Funct = "1005" Then
            If VerificarEstruturadePlan(0, 4) = False Then
                Return "ERROR Verifique bien la estructura !"
            End If


            ' VB's And binds tighter than Or, so this is three tests: 5 > 6, 5 > 7 and 6 > 7. Each
            ' test is ignored when its right-hand value is "0".
            If Menu.GetValue(5) > Menu.GetValue(6) And Menu.GetValue(6) <> "0" Or Menu.GetValue(5) > Menu.GetValue(7) And Menu.GetValue(7) <> "0" Or Menu.GetValue(6) > Menu.GetValue(7) And Menu.GetValue(7) <> "0" Then
                Return "ERROR Verifique bien la estructura !"
            End If
        End If


        Try
            For i = 0 To Menu.Count - 1

                If Mid(Menu.Items(i).Clave, 1, 1) = "#" Then
                    Call PutTotal(Mid(Menu.Items(i).Clave, 2), Menu.Items(i).Value, Emp)
                End If
            Next
            Return "OK"
        Catch ex As Exception
            Return "ERROR " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Checks the adjacent pairs from start to final; for (0, 4) it tests 0&gt;1, 1&gt;2, 2&gt;3
    ''' and 3&gt;4. A pair fails when the next value is not "0" and the current one is greater. A
    ''' "0" next value skips its check.
    ''' </summary>
    Private Function VerificarEstruturadePlan(start As Integer, final As Integer) As Boolean

        For i = start To final - 1
            If Menu.GetValue(i + 1) <> "0" AndAlso Menu.GetValue(i) > Menu.GetValue(i + 1) Then Return False
        Next
        Return True
    End Function


    ''' <summary>
    ''' Stores the chosen option under RESTAURACOPIA for User.
    ''' </summary>
    Public Sub Copias2()
        MainMenu.SharedSubs.GlobalConfig("RESTAURACOPIA", ConfigDir, User) = Menu.GetOption()
    End Sub


    ''' <summary>
    ''' Reads a "~" payload where index 3 is the new year and index 4 must be "1" as confirmation.
    ''' It moves the year in each listed table and then stores it as AÑO. ModificaAño2 performs the
    ''' same steps and must be kept in step with this method.
    ''' </summary>
    Public Function ModificaAñoEmpresa(ByVal LosDatos As String) As String
        Dim Losdato() As String = Split(LosDatos, "~")
        Dim nuevoaño As String
        Dim apertura As Integer
        If Losdato(4) <> "1" Then Return "ERROR:Debe marcar la casilla confirmar"
        Try

            nuevoaño = Losdato(3)
            ' apertura is converted to Integer. A non-numeric value throws, and the caller gets
            ' "ERROR:" plus the message.
            apertura = GetTotal("APERTURA", DatosDir, Emp)
            fixYear("EXTRA", nuevoaño, 1, apertura)
            fixYear("ANALI", nuevoaño, 1, apertura)
            ' The third argument is the field number that fixYear rewrites in that table.
            fixYear("IVA01", nuevoaño, 21, apertura)
            fixYear("EFECT", nuevoaño, 8, apertura)

            ' The MELEC table is adjusted only when ModuloElectricas is "1".
            If GetTotal("ModuloElectricas", DatosDir, Emp) = "1" Then
                fixYear("MELEC", nuevoaño, 8, apertura)
            End If

            fixYear("RET01", nuevoaño, 21, apertura)

            ' AÑO is written only after every table has been processed. A failure partway leaves
            ' the earlier tables already changed and AÑO unchanged.
            PutTotal("AÑO", nuevoaño, Emp)

        Catch ex As Exception
            Return "ERROR:" & ex.Message

        End Try
        Return "OK"

    End Function

    ''' <summary>
    ''' Same steps as ModificaAñoEmpresa, but the new year and the confirmation come from Menu
    ''' values 3 and 4.
    ''' </summary>
    Public Function ModificaAño2() As String
        If Menu.GetValue(4) <> "1" Then Return "ERROR:Debe marcar la casilla confirmar"
        Try

            Dim nuevoaño As String = Menu.GetValue(3)
            Dim apertura As Integer = GetTotal("APERTURA", DatosDir, Emp)
            fixYear("EXTRA", nuevoaño, 1, apertura)
            fixYear("ANALI", nuevoaño, 1, apertura)
            fixYear("IVA01", nuevoaño, 21, apertura)
            fixYear("EFECT", nuevoaño, 8, apertura)

            If GetTotal("ModuloElectricas", DatosDir, Emp) = "1" Then
                fixYear("MELEC", nuevoaño, 8, apertura)
            End If

            fixYear("RET01", nuevoaño, 21, apertura)

            PutTotal("AÑO", nuevoaño, Emp)

        Catch ex As Exception
            Return "ERROR:" & ex.Message

        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Rewrites characters 7–8 of every 8-character value of field Campo in DatosDir &amp; Tabla
    ''' &amp; comun &amp; ".nsd". With Apertura 1 each such value gets NewYear. Otherwise characters
    ''' 4–5 choose between NewYear and the following year.
    ''' </summary>
    Private Function fixYear(Tabla As String, NewYear As String, Campo As Integer, Apertura As Integer) As Boolean
        ' conti is the following year padded to two characters: "09" gives 10 and "10", while "5"
        ' gives 6 and "06".
        Dim conti As String = CInt(NewYear) + 1
        If conti.Length < 2 Then conti = "0" & conti
        Dim MTabla As New NSFileControl4.NSFile("", "", False)
        MTabla.OpenFile(DatosDir & Tabla & comun & ".nsd", System.Reflection.Assembly.GetExecutingAssembly())
        With MTabla
            .MoveFirst()
            Dim NewCad As String = ""
            If Apertura = 1 Then
                Do While Not .Eof
                    NewCad = .KField(Campo, 0)
                    If NewCad.Length = 8 Then
                        Mid(NewCad, 7, 2) = NewYear
                        MTabla.Edit()
                        .KField(Campo, 0) = NewCad
                        .Update()
                    End If
                    .MoveNext(True)
                Loop
            Else
                Do While Not .Eof
                    NewCad = .KField(Campo, 0)
                    ' Characters 4–5 are compared with Apertura. With Apertura 7 and NewYear "24",
                    ' "01/03/23" has 3 < 7 and becomes "01/03/25", while "01/09/23" becomes
                    ' "01/09/24". Values not 8 characters long, or whose characters 4–5 are not
                    ' numeric, are left unchanged.
                    If NewCad.Length = 8 AndAlso IsNumeric(NewCad.Substring(3, 2)) Then
                        If CInt(NewCad.Substring(3, 2)) < Apertura Then
                            Mid(NewCad, 7, 2) = conti
                        Else
                            Mid(NewCad, 7, 2) = NewYear
                        End If

                        .Edit()
                        .KField(Campo, 0) = NewCad
                        .Update()
                    End If
                    .MoveNext(True)
                Loop
            End If
            .CloseDB()
        End With

    End Function


    ''' <summary>
    ''' Returns the stored ENLACE value for User; the argument is ignored.
    ''' </summary>
    Public Function READENLAZADO(ByVal losdatos As String) As String

        Return MainMenu.SharedSubs.GlobalConfig("ENLACE", ConfigDir, User)
    End Function

    ''' <summary>
    ''' Toggles the flag: "1" becomes "0", and anything else, including empty, becomes "1".
    ''' </summary>
    Public Function WRITEENLAZADO(ByVal losdatos As String) As String
        Dim Enlace As String = MainMenu.SharedSubs.GlobalConfig("ENLACE", ConfigDir, User)
        Try
            If Enlace = "1" Then Enlace = "0" Else Enlace = "1"
            MainMenu.SharedSubs.GlobalConfig("ENLACE", ConfigDir, User) = Enlace

            Return "OK"
        Catch ex As Exception
            Return "ERROR"
        End Try


    End Function

    ''' <summary>
    ''' Builds the link grid as tab-separated rows: an upload image, a display text, three on/off
    ''' images, a "~" row id and a trash image. It reads from FicEnlace, or from the NSF text file
    ''' when FicEnlace yields nothing, and falls back to ten default rows.
    ''' </summary>
    Public Function READENLACES(ByVal losdatos As String) As String

        Dim Elementos As Integer
        Dim L As New StringBuilder

        Dim losEnlaces As String = ""
        Dim DatEnlace As New NSFileControl4.NSFile("", "", False)

        ' The NSF text is used only when FicEnlace does not exist or is empty. It is replaced
        ' below whenever FicEnlace exists with a nonzero length.
        If IO.File.Exists(DatosDir & "ENLAC" & comun & ".NSF") Then
            losEnlaces = IO.File.ReadAllText(DatosDir & "ENLAC" & comun & ".NSF")
        Else
            losEnlaces = ""
        End If

        If Not IO.File.Exists(DatosDir & "ENLAC" & comun & ".NSD") And Trim(losEnlaces) = "" Then
            DatEnlace.OpenFile(DatosDir & "ENLAC" & comun & ".NSD", System.Reflection.Assembly.GetExecutingAssembly())
            DatEnlace.CloseDB()
        End If
        ' A non-blank argument replaces FicEnlace for this call and for all later ones, including
        ' SAVEENLACES.
        If Trim(losdatos) <> "" Then
            FicEnlace = losdatos
        End If


        Dim Elresult As String
        If IO.File.Exists(FicEnlace) Then
            ' FileLen returns a Long that is converted to Boolean, so a zero-length file skips the
            ' read.
            If FileLen(FicEnlace) Then
                DatEnlace.OpenFile(FicEnlace, System.Reflection.Assembly.GetExecutingAssembly())
                DatEnlace.MoveFirst()

                Do While Not DatEnlace.Eof

                    ' Each record becomes "path,f2,f3,f4", with the path taken from field 5.
                    ' SAVEENLACES fills field 5 with the same value as field 1.
                    L.Append(Trim(DatEnlace.KField(5, 0)))
                    L.Append(",")
                    L.Append(DatEnlace.KField(2, 0))
                    L.Append(",")
                    L.Append(DatEnlace.KField(3, 0))
                    L.Append(",")
                    L.Append(DatEnlace.KField(4, 0))
                    L.Append(vbCrLf)
                    Elementos += 1
                    DatEnlace.MoveNext(True)
                Loop
                DatEnlace.CloseDB()
                ' Pads the text to 10 lines with ",,," so the grid shows at least 10 rows. When
                ' there are more than 10 records, all of them are kept.
                If Elementos < 10 Then
                    For i = 1 To 10 - Elementos
                        L.Append("")
                        L.Append(",")
                        L.Append("")
                        L.Append(",")
                        L.Append("")
                        L.Append(",")
                        L.Append("")
                        L.Append(vbCrLf)
                    Next
                End If
                losEnlaces = L.ToString
                L.Clear()
            End If

        End If

        Try

            Dim Lafila As String
            ' With no link data, it returns ten default rows with ids 0–9 and every flag "0".
            If Trim(losEnlaces) = "" Then
                L.Clear()
                For i = 0 To 9
                    L.Append("images/BT2/upload.png")
                    L.Append(vbTab)

                    L.Append("")
                    L.Append(vbTab)
                    L.Append("images/BT2/on_gris.png")
                    L.Append(vbTab)
                    L.Append("images/BT2/on_gris.png")
                    L.Append(vbTab)
                    L.Append("images/BT2/on_gris.png")

                    L.Append(vbTab)
                    Lafila = i & "~0~0~0"
                    L.Append(Lafila)
                    L.Append(vbTab)

                    L.Append("images/BT2/Trash.png")
                    L.Append(vbCrLf)
                Next
                Return L.ToString
            End If

            Dim Loscampos() As String
            Dim Elenlace() As String
            Dim Elprograma As String = ""
            Elresult = ""
            Elenlace = Split(losEnlaces, vbCrLf)
            ' Stops at UBound - 1 because the text ends with vbCrLf, which leaves an empty last
            ' element. Padded ",,," lines are not blank, so they still produce rows.
            For i = 0 To UBound(Elenlace) - 1
                If Trim(Elenlace(i)) <> "" Then
                    ' Each line needs at least four comma-separated fields. Fewer throw
                    ' IndexOutOfRangeException and end in the Catch below, as does a path with a
                    ' comma, which shifts the fields.
                    Loscampos = Split(Elenlace(i), ",")
                    L.Append("images/BT2/upload.png")
                    L.Append(vbTab)
                    ' After removing quotes, the path reaches m_Separate with backslashes and is
                    ' then stored with forward slashes, e.g. "C:\D\E.nst" becomes "C:/D/E.nst" in
                    ' the row id.
                    Loscampos(0) = Loscampos(0).Replace("""", "").Replace("\", "/")
                    If InStr(Loscampos(0), "/") Then Loscampos(0) = Loscampos(0).Replace("""", "").Replace("/", "\")

                    If Loscampos(0) <> "" Then
                        ' The display column shows whatever m_Separate leaves in Elresult.
                        m_Separate(Loscampos(0), Elprograma, Elresult, "")

                    Else
                        Elresult = ""
                    End If
                    Loscampos(0) = Loscampos(0).Replace("""", "").Replace("\", "/")
                    L.Append(Elresult)
                    L.Append(vbTab)

                    If Trim(Loscampos(1)) = "1" Then
                        L.Append("images/BT2/on_.png")
                    Else
                        L.Append("images/BT2/on_gris.png")
                    End If
                    L.Append(vbTab)
                    If Trim(Loscampos(2)) = "1" Then
                        L.Append("images/BT2/on_.png")
                    Else
                        L.Append("images/BT2/on_gris.png")
                    End If
                    L.Append(vbTab)
                    If Trim(Loscampos(3)) = "1" Then
                        L.Append("images/BT2/on_.png")
                    Else
                        L.Append("images/BT2/on_gris.png")
                    End If
                    L.Append(vbTab)
                    ' The row id is the line index followed by all fields joined with "~", e.g.
                    ' "2~C:/D/E.nst~1~0~0".
                    Lafila = i & "~" & Join(Loscampos, "~")
                    L.Append(Lafila)
                    L.Append(vbTab)
                    L.Append("images/BT2/Trash.png")
                    L.Append(vbCrLf)
                End If
            Next
            Return L.ToString
        Catch ex As Exception
            ' On failure the NSF file is deleted, so the next call uses FicEnlace or the defaults.
            ' The raw exception message is returned as the grid text.
            If IO.File.Exists(DatosDir & "ENLAC" & comun & ".NSF") Then IO.File.Delete(DatosDir & "ENLAC" & comun & ".NSF")
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Upserts a link record by id from a "~" payload: index 0 is the id, 1 the path, and 2–4 the
    ''' flags. A new record also gets the id in field 10.
    ''' </summary>
    Public Function SAVEENLACES(ByVal losdatos As String) As String
        Dim DatEnlace As New NSFileControl4.NSFile("", "", False)
        Dim losdato() As String = Split(losdatos, "~")

        Try
            DatEnlace.OpenFile(FicEnlace, System.Reflection.Assembly.GetExecutingAssembly())
            DatEnlace.MoveFirst()
            DatEnlace.Filter("id=" & losdato(0), 0, 2000000000, "", "")
            DatEnlace.MoveFirst()
            If DatEnlace.RecordCount = 0 Then
                DatEnlace.AddNew()
                DatEnlace.KField(10, 0) = Trim(losdato(0))
            Else
                DatEnlace.Edit()
            End If
            If Trim(losdato(1)) = "" Then
            Else
                ' A path not ending in .NST, compared case-insensitively, gets DatosDir and ".nst"
                ' added: "EMP2" becomes DatosDir & "EMP2.nst". A blank path stays blank.
                If losdato(1).ToUpper.EndsWith(".NST") = False Then
                    losdato(1) = DatosDir & losdato(1) & ".nst"
                End If
            End If
            ' The path is written to both field 1 and field 5; READENLACES and HayEnlace read it
            ' from field 5.
            DatEnlace.KField(1, 0) = Trim(losdato(1))
            DatEnlace.KField(2, 0) = Trim(losdato(2))
            DatEnlace.KField(3, 0) = Trim(losdato(3))
            DatEnlace.KField(4, 0) = Trim(losdato(4))
            DatEnlace.KField(5, 0) = Trim(losdato(1))
            DatEnlace.Update()
            Return "OK"
        Catch ex As Exception
            Return "Error: " & ex.Message
        Finally
            DatEnlace.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Reads the same records as READENLACES, but with "~" separators and no padding or image
    ''' columns. It returns "" when FicEnlace is missing or has zero length, and "~" on any
    ''' exception. A non-blank argument overrides FicEnlace here too.
    ''' </summary>
    Public Function HayEnlace(ByVal losdatos As String) As String
        Dim L As New StringBuilder
        Dim ficEnlaceNSF As String = DatosDir & "ENLAC" & comun & ".NSF"
        Dim DatEnlace As New NSFileControl4.NSFile("", "", False)
        Try

            If Trim(losdatos) <> "" Then
                FicEnlace = losdatos
            End If
            If Not IO.File.Exists(FicEnlace) Then
                ' Exit Function returns the function-name variable, so the result is "".
                HayEnlace = ""
                Exit Function
            End If

            If FileLen(FicEnlace) = 0 Then
            Else

                DatEnlace.OpenFile(FicEnlace, System.Reflection.Assembly.GetExecutingAssembly())
                DatEnlace.MoveFirst()
                Do While Not DatEnlace.Eof

                    L.Append(Trim(DatEnlace.KField(5, 0)))
                    L.Append("~")
                    L.Append(DatEnlace.KField(2, 0))
                    L.Append("~")
                    L.Append(DatEnlace.KField(3, 0))
                    L.Append("~")
                    L.Append(DatEnlace.KField(4, 0))
                    L.Append(vbCrLf)
                    DatEnlace.MoveNext(True)
                Loop
                Dim Ldatos As String = L.ToString

            End If
            Return L.ToString
        Catch ex As Exception
            Return "~"
        Finally
            DatEnlace.CloseDB()
        End Try

    End Function

End Class
