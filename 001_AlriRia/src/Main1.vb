Imports System.Threading
Imports System.Xml
Imports NSFiles = NSFileControl4
Imports System.IO
Imports AlriRia.MainMenu.SharedSubs
Imports nsenums
Module Main1
    ''' <summary>
    ''' XML declaration ending in CR+LF, so whatever is appended after it starts on its own line.
    ''' </summary>
    Public Const XMLHeader As String = "<?xml version=""1.0"" standalone=""yes"" ?>" + vbCrLf
    ''' <summary>
    ''' Rejects a date before the period start or after the period end; a date equal to either bound
    ''' passes. The date and both bounds go through CFECHA first, and the results are compared as
    ''' strings, so the order is that of the CFECHA keys. Each call reads the company file through
    ''' both GetFInicio and FechaFin.
    ''' </summary>
    Public Function IsGoodDate(ByVal Fecha As String, ByVal Empresa As String, ByVal DatosDir As String) As Boolean
        If CFECHA(Fecha) < CFECHA(GetFInicio(DatosDir, Empresa)) Then
            IsGoodDate = False
        ElseIf CFECHA(Fecha) > CFECHA(FechaFin(DatosDir, Empresa)) Then
            IsGoodDate = False
        Else
            IsGoodDate = True
        End If
    End Function

    ''' <summary>
    ''' Builds the first day of the period as "01/" month "/" year from the two-character APERTURA
    ''' and AÑO header fields. The test compares strings, so "00", a blank field or the "" that
    ''' GetTotal returns on error all fall back to January. For example, APERTURA "04" with AÑO "23"
    ''' gives "01/04/23".
    ''' </summary>
    Public Function GetFInicio(ByVal DatosDir As String, ByVal Empresa As String) As String
        Dim Apertura As String
        Apertura = GetTotal("Apertura", DatosDir, Empresa)
        If Apertura >= "01" Then
            GetFInicio = "01/" & Apertura & "/" & GetTotal("Año", DatosDir, Empresa)
        Else
            GetFInicio = "01/01/" & GetTotal("Año", DatosDir, Empresa)
        End If
    End Function

    ''' <summary>
    ''' Builds the last day of the period. When the opening month is after January, the period ends
    ''' in the month before it, one year later: APERTURA "04" and AÑO "23" give MesAnt "03", AñoSig
    ''' "24" and getlastday(3, 24) as the day. With "01", "00" or a blank field it is 31 December of
    ''' AÑO.
    ''' </summary>
    Public Function FechaFin(ByVal DatosDir As String, ByVal Empresa As String) As String
        Dim UltMes As String
        Dim UltAño As String
        Dim Apertura As String
        UltAño = GetTotal("Año", DatosDir, Empresa)
        Apertura = GetTotal("Apertura", DatosDir, Empresa)
        ' This test is strictly greater than "01", while GetFInicio uses ">=". An opening month of
        ' "01" therefore runs from 1 January to 31 December of the same year. The string test also
        ' keeps a blank APERTURA away from CInt.
        If Apertura > "01" Then
            Dim MesAnt As String
            Dim AñoSig As String
            ' Format with "00" puts back the leading zero that CInt drops: "10" becomes 9 and then
            ' "09".
            MesAnt = Format(CInt(Apertura) - 1, "00")
            AñoSig = Format(CInt(UltAño) + 1, "00")
            FechaFin = getlastday(CInt(MesAnt), CInt(AñoSig)) & "/" & MesAnt & "/" & AñoSig
        Else
            FechaFin = "31/12/" & UltAño
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the account totals of PlanC from the ledger entries. Entries are read in account
    ''' order and summed into Transac by side and period. Each time the account changes,
    ''' RecalUpdatePlan receives the group just finished. ActualizaMayores then rolls the detail
    ''' accounts up into their parents, and the overall sums go to the CARGOSA and ABONOSA header
    ''' fields. Bad period data raises error 50555 instead of returning the "MSG" text.
    ''' </summary>
    Public Function Recalculo2(ByVal Empresa As String, ByVal Canal As String, ByVal CtaAnalitica As String, ByVal DatosDir As String) As String
        ' Grand totals over every entry read: index 0 holds entries whose field 5 is "1", index 1
        ' holds the rest.
        Dim MaxMes(1) As Double
        Dim Importe As Double
        Dim tPosic As Integer
        Dim i As Integer
        Dim Plan As NSFiles.NSFile
        Dim Extra As NSFiles.NSFile
        Plan = New NSFiles.NSFile("", "", False)
        OpenTable(Plan, Empresa, "PlanC", DatosDir)
        ' ZeroPlan runs on Plan before any group is passed to RecalUpdatePlan.
        ZeroPlan(Plan)
        Extra = New NSFiles.NSFile("", "", False)
        ' A non-blank Canal takes precedence over CtaAnalitica, and with both blank every EXTRA
        ' entry is used. Each branch sorts on the account field so that all entries of one account
        ' arrive together. The change-of-account test below depends on that order.
        If Trim(Canal) > "" Then
            OpenTable(Extra, Empresa, "EXTRA", DatosDir)
            ' The filter value is appended as given, without quotes.
            Extra.Filter("Canal = " & Canal)
            Extra.Sort("Cuenta")
        ElseIf Trim(CtaAnalitica) > "" Then
            OpenTable(Extra, Empresa, "ANALI", DatosDir)
            Extra.Filter("Cuenta Analítica = " & CtaAnalitica)
            Extra.Sort("Cuenta Contable")
        Else
            OpenTable(Extra, Empresa, "EXTRA", DatosDir)
            Extra.Sort("Cuenta")
        End If
        ' Row 0 holds the side whose field 5 is "1" and row 1 the other side. Columns 0 to 14 are
        ' periods numbered as MES names them: 0 opening, 1 to 12 months, 13 and 14 the closing
        ' periods.
        Dim Transac(1, 14) As Double
        Dim CuentaAnt As String
        With Extra
            .MoveFirst()
            ' Seeding with the first entry's account keeps the first comparison from flushing an
            ' empty group.
            CuentaAnt = .KField(2)
            Do While Not .EOF
                ' A change in field 2 means the previous account is complete, so its sums go to
                ' RecalUpdatePlan before any entry of the new account is added.
                If CuentaAnt <> .KField(2) Then
                    RecalUpdatePlan(Plan, Transac, CuentaAnt)
                    CuentaAnt = .KField(2)
                End If
                ' Field 8 marks special periods: "A" goes to column 0, "B" to column 13 and "C" to
                ' column 14. Any other value takes the month from characters 4 and 5 of field 1,
                ' so a dd/mm/… text with month "03" goes to column 3.
                Select Case .KField(8)
                    Case "A"
                        tPosic = 0
                    Case "B"
                        tPosic = 13
                    Case "C"
                        tPosic = 14
                    Case Else
                        Try
                            tPosic = CInt(Mid(.KField(1), 4, 2))
                        Catch vError As Exception
                            ' When those two characters are not numeric, both tables are closed
                            ' before error 50555 is raised. The header totals at the end are then
                            ' not written.
                            Extra.CloseDB()
                            Plan.CloseDB()
                            Err.Raise(50555, , "Hay apuntes erroneos...efectuar una auditoria")
                        End Try
                End Select
                ' CDbl follows the current culture's decimal separator. A non-numeric amount
                ' throws here, outside the Try.
                Importe = CDbl(.KField(6))
                If .KField(5) = "1" Then
                    Transac(0, tPosic) = Transac(0, tPosic) + Importe
                    MaxMes(0) += Importe
                Else
                    MaxMes(1) += Importe
                    Transac(1, tPosic) = Transac(1, tPosic) + Importe
                End If
                .MoveNext(True)
            Loop
        End With

        'pasamos el último apunte 
        RecalUpdatePlan(Plan, Transac, CuentaAnt)
        Extra.CloseDB()

        For i = 0 To 14
            Transac(0, i) = 0
            Transac(1, i) = 0
        Next
        'recalculamos las cuentas padre
        Dim Plan2 As New NSFiles.NSFile("", "", False)

        'Poner sólo Plan, Presu o Activo IFRS
        OpenTable(Plan2, Empresa, "Planc", DatosDir)

        Dim Niveles As String

        ' NIVEL holds up to five digits, each the code length of one account level, which
        ' ActualizaMayores parses.
        Niveles = GetTotal("NIVEL", DatosDir, Empresa).Trim

        ' Plan is walked again from its start, while Plan2, a second handle on the same table, is
        ' passed to PutMayor for the parent-account writes.
        ActualizaMayores(Plan, Plan2, Niveles)
        Plan2.CloseDB()

        Plan.CloseDB()

        ' PutTotal adds ".nst" to DatosDir & Empresa. These two keys have fixed header offsets, so
        ' the sums are stored as 8-byte doubles.
        PutTotal("CARGOSA", CStr(MaxMes(0)), DatosDir & Empresa)
        PutTotal("ABONOSA", CStr(MaxMes(1)), DatosDir & Empresa)
        Return "MSG El Recálculo se completó con éxito"
    End Function
    ''' <summary>
    ''' Rolls detail totals up into parent accounts, reading the plan in key order. A record whose
    ''' level digit is above 0 is a parent: PutMayor receives the totals gathered for the previous
    ''' parent at that level, and the new code takes its place. A level-0 record is a detail
    ''' account. Its 15 period values from fields 12 and 13 are added to every level whose current
    ''' parent code is the detail code's prefix of that level's length. After the last record, every
    ''' level is flushed once more.
    ''' </summary>
    Public Sub ActualizaMayores(ByVal plan As NSFiles.NSFile, ByVal plan2 As NSFiles.NSFile, ByVal NivelesS As String)
        Dim j As Integer
        Dim X As Integer
        Dim MesD(14) As Double
        Dim Transac(14) As Double

        Dim i As Integer

        Dim CuentaActual As String
        Dim CtaNivel(8) As String
        ' Accumulators indexed by level (1 to 8) and period (0 to 14): Niveles takes field 12 and
        ' NivelesD takes field 13. CtaNivel holds the current parent code for each level.
        Dim Niveles(8, 15) As Double
        Dim NivelesD(8, 15) As Double
        Dim MaxNivel As Integer
        Dim aEstrucCtas(5) As Integer
        Dim MaxEstruc As Integer = 5

        MaxNivel = 8

        ' Parses NivelesS one digit per level, and the first zero or missing digit ends the
        ' structure. For "1234", levels 1 to 4 get lengths 1 to 4. Mid past the end returns "",
        ' which Val turns into 0, so MaxEstruc becomes 4. With all five digits set, MaxEstruc
        ' keeps its initial 5.
        For i = 1 To 5
            aEstrucCtas(i) = Val(Mid(NivelesS, i, 1))
            If aEstrucCtas(i) = 0 Then
                MaxEstruc = i - 1
                Exit For
            End If
        Next

        plan.MoveFirst()
        Dim Nivel As Integer
        While Not plan.EOF
            CuentaActual = plan.KField(1)
            ' The level is the digit in field 3, taken through its character code, so "3" gives 3.
            ' A blank gives a negative number, and neither case handles it, so the record is
            ' skipped.
            Nivel = Asc(plan.KField(3)) - 48
            Select Case Nivel
                Case Is > 0
                    ' PutMayor receives the previous parent code at this level, which is Nothing
                    ' the first time the level is seen.
                    PutMayor(Nivel, CtaNivel(Nivel), plan2, Niveles, NivelesD)
                    CtaNivel(Nivel) = Trim(CuentaActual)
                Case 0
                    ' Fields 12 and 13 are read per period through the second argument.
                    For j = 0 To 14
                        Transac(j) = plan.KField(12, j)
                        MesD(j) = plan.KField(13, j)
                    Next
                    For X = 1 To MaxEstruc
                        ' A level with no parent seen yet has an empty code and receives nothing.
                        If Len(CtaNivel(X)) Then
                            ' Example: level 3 has length 3 and its current parent is "572". A
                            ' detail "5720001" matches on "572" and its periods are added to level
                            ' 3, while "5730001" would not match.
                            If CtaNivel(X) = Mid(CuentaActual, 1, aEstrucCtas(X)) Then
                                For i = 0 To 14
                                    Niveles(X, i) = Niveles(X, i) + Transac(i)
                                    NivelesD(X, i) = NivelesD(X, i) + MesD(i)
                                Next
                            End If
                        End If
                    Next
            End Select

            plan.MoveNext(True)
        End While

        'meter a piñon el último grupo
        For Nivel = 1 To MaxNivel
            ' MaxNivel is 8, so all eight level slots are flushed, including any beyond the parsed
            ' structure.
            PutMayor(Nivel, CtaNivel(Nivel), plan2, Niveles, NivelesD)
        Next
    End Sub


    ''' <summary>
    ''' Writes one value into the company file. Keys that GetTvalues knows are written in place into
    ''' the fixed header, at their byte offset and length. Any other key goes through PUT_TOTAL into
    ''' the key=value text after the header. Empresa must be a path, and ".nst" is added unless it
    ''' already ends in "NST" in any case. An empty name or missing file raises error 50500. A later
    ''' failure is returned as the exception text, and "" means success.
    ''' </summary>
    Public Function PutTotal(ByVal Clave As String, ByVal Valor As String, ByVal Empresa As String) As String
        If (Empresa = "") Then
            Err.Raise(50500, , "El nombre de la empresa no está asignada")
        End If
        If Not Empresa.ToUpper.EndsWith("NST") Then
            Empresa += ".nst"
        End If
        If Not File.Exists(Empresa) Then
            Err.Raise(50500, , "La empresa no existe")
        End If
        Try
            ' The system's default code page turns the characters of the text fields into bytes.
            Dim Encoding As Text.Encoding = System.Text.Encoding.Default
            Dim Offsets As TOffsets = GetTvalues(Clave)
            ' Offset 0 is what GetTvalues leaves for names it does not list.
            If Offsets.Offset = 0 Then
                PUT_TOTAL(Clave, Valor, Empresa)
            Else
                Dim FS As New FileStream(Empresa, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim BW As New BinaryWriter(FS)
                Try
                ' Offsets count from 1, so CARGOSA at offset 50 starts at byte 49 of the stream.
                BW.Seek(Offsets.Offset - 1, SeekOrigin.Begin)
                Dim aA() As Byte
                Select Case Offsets.Type
                    Case NSVars.Fecha
                        ' The date is converted by CFECHA and written at whatever length CFECHA
                        ' returns.
                        aA = Encoding.GetBytes(CFECHA(Valor))
                        BW.Write(aA)

                    Case NSVars.Password
                        aA = Encoding.GetBytes(PutPass(Valor))
                        BW.Write(aA)

                    Case NSVars.Ascii
                        ' The value is padded with spaces and then cut, so exactly Length bytes
                        ' are written: "1234" into the 5-byte NIVEL becomes "1234 ".
                        aA = Encoding.GetBytes(Left(Valor.PadRight(Offsets.Length), Offsets.Length))
                        BW.Write(aA)

                    Case NSVars.RellenoCeros
                        ' The mask is Length zeros, so "4" into a 2-byte field becomes "04". A
                        ' non-numeric value makes CInt throw, and the message is returned.
                        Dim Transf As String = New String("0"c, Offsets.Length)
                        Valor = Format(CInt(Valor), Transf)
                        aA = Encoding.GetBytes(Valor)
                        BW.Write(aA)

                    Case NSVars.NSByte
                        ' BinaryWriter stores numbers in little-endian binary: 1 byte for a Byte,
                        ' 4 for a Single and 8 for a Double.
                        BW.Write(CByte(Valor))

                    Case NSVars.NSSingle
                        BW.Write(CSng(Valor))

                    Case NSVars.NSDouble
                        BW.Write(CDbl(Valor))

                    Case NSVars.NSInteger
                        ' A 2-byte field takes a Short; the 4-byte counters keep the whole Integer.
                        If Offsets.Length = 2 Then BW.Write(CShort(Valor)) Else BW.Write(CInt(Valor))

                    Case NSVars.NSShort
                        BW.Write(CShort(Valor))

                End Select
                Finally
                    ' Closing the FileStream writes its buffered bytes to disk; the writer is not
                    ' used after this.
                    FS.Close()
                End Try
            End If
        Catch ex As Exception
            ' Failures come back as text instead of being raised, so a caller has to test for a
            ' non-empty result.
            Return ex.ToString()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Maintains the key=value list stored after the first 1024 bytes of the company file. The
    ''' whole list is read in. The first line whose key matches, ignoring case, is replaced, and
    ''' later lines with the same key are dropped. A key that is not found is appended at the end.
    ''' The list is then written back from the same position and closed with Chr(26). Nothing
    ''' happens when Empresa is empty.
    ''' </summary>
    Public Sub PUT_TOTAL(ByVal Clave1 As String, _
                         ByVal Variable As String, _
              Optional ByRef Empresa As String = "")
        Dim Tempstr As String
        Dim Desc As String
        Dim nFile As Integer
        Dim Resp As String
        Dim i As Integer


        If Empresa <> "" Then

            nFile = FreeFile()
            FileOpen(nFile, Empresa, OpenMode.Binary, , OpenShare.Shared)

            ' Line breaks in the value become "#" so the value stays on one line; GET_TOTAL turns
            ' "#" back into CR+LF.
            Variable = Replace(Variable, vbCrLf, "#")

            ' The lock covers the whole file from the read until the rewrite is finished.
            Lock(nFile)
            ' A file shorter than 1025 bytes is padded at its end with spaces up to that length,
            ' so the text section has a start position. FilePut positions count from 1, hence LOF
            ' + 1.
            If LOF(nFile) < 1025 Then
                Resp = Space(1025 - CInt(LOF(nFile)))
                FilePut(nFile, Resp, LOF(nFile) + 1, False)
            End If
            ' Inicio el puntero especificamente (Bug 90126)
            Seek(nFile, 1025)
            Dim nToLine As Integer
            Dim Existe As Boolean = False
            Dim Vector(0) As String

            While Not EOF(nFile)
                Desc = LineInput(nFile)
                ' Empty lines, and lines whose first character is a control code, are left out of
                ' the rewritten list.
                If Len(Desc) = 0 Then Continue While
                ' The Chr(26) end marker ends the read, so text left after it is not copied back.
                If Asc(Desc) = 26 Then Exit While
                If Asc(Desc) < 32 Then Continue While
                ' The array grows one slot ahead of each possible assignment; the first slot
                ' already exists from the declaration.
                ReDim Preserve Vector(nToLine)

                ' The key must be followed directly by "=", so key "MES" does not match a line
                ' "MESX=…".
                If Left(UCase(Desc), Len(Clave1) + 1) = UCase(Clave1) & "=" Then
                    If Not Existe Then
                        Vector(nToLine) = Clave1 & "=" & Variable
                        nToLine += 1
                        'dejar de escuchar para que el otro total que habrá que insertar también pueda escribir
                        Existe = True
                    End If
                Else
                    Vector(nToLine) = Desc
                    nToLine += 1
                End If
            End While
            ' Example: a list "A=1", "B=2" given PUT_TOTAL("C", "3") becomes "A=1", "B=2", "C=3".
            If Not Existe Then

                ReDim Preserve Vector(nToLine)
                Vector(nToLine) = Clave1 & "=" & Variable
            End If


            ' Returns to the start of the text section so the rebuilt list overwrites the old one
            ' in place.
            Seek(nFile, 1025)

            For i = 0 To UBound(Vector)
                Tempstr = Vector(i) & vbCrLf
                FilePut(nFile, Tempstr, )
            Next
            ' This Chr(26) is the marker that the read loop above stops at.
            FilePut(nFile, Chr(26))
            Unlock(nFile)
            FileClose(nFile)
        End If
    End Sub
    ''' <summary>
    ''' Replaces each ";" with a space, one at a time, so the length never changes: "a;b;" becomes
    ''' "a b ".
    ''' </summary>
    Public Function CleanSemicolons(ByVal Texto As String) As String
        While InStr(Texto, ";") > 0
            Mid(Texto, InStr(Texto, ";")) = " "
        End While
        Return Texto

    End Function
    ''' <summary>
    ''' Trims the text and then removes one outer pair of parentheses, only when both ends carry
    ''' one. "((x))" becomes "(x)", "()" becomes "", and "(x" comes back trimmed but otherwise
    ''' unchanged.
    ''' </summary>
    Public Function CleanParens(ByVal Texto As String) As String
        Texto = Trim(Texto)
        If Texto.StartsWith("(") And Texto.EndsWith(")") Then
            Texto = Texto.Substring(1)
            Texto = Texto.Substring(0, Texto.Length - 1)
        End If
        Return Texto
    End Function
    ''' <summary>
    ''' Limpia la cadena de entrada de cadenas ilegales
    ''' </summary>
    Public Function FixName(ByVal Name As String) As String
        Dim i As Integer
        Dim Tmp As String
        Tmp = ""
        ' Drops "/", "\", "?", "*", ".", "," and spaces, then adds ".htm": "Cta 1/2.txt" becomes
        ' "Cta12txt.htm".
        For i = 1 To Len(Trim(Name))
            Select Case Mid(Name, i, 1)
                Case "/", "\", "?", "*", ".", ",", " "
                Case Else
                    Tmp = Tmp & Mid(Name, i, 1)
            End Select
        Next i
        Return Tmp & ".htm"
    End Function

    ''' <summary>
    ''' Devuelve los totales de debe, haber y saldo para un rango de fechas
    ''' </summary>
    ''' <returns>
    ''' Devuelve el siguiente array:
    ''' 0: Debe
    ''' 1: Haber
    ''' 2: Saldo 
    ''' Si el saldo es deudor (positivo) 2 contiene el saldo y 3 es nulo, si es acreedor, 2 será nulo y 3 contendrá el saldo con signo negativo.
    ''' </returns>
    Public Function GetDHS(ByVal nsf As NSFiles.NSFile, ByVal DesdeMes As Integer, _
                                ByVal HastaMes As Integer, _
                                ByVal Apertura As String) As Double()
        ' The opening month is converted with CInt, so a non-numeric string throws before any
        ' summing.
        Return GetDHS(nsf, DesdeMes, HastaMes, CInt(Apertura))
    End Function
    ''' <summary>
    ''' Sums periods DesdeMes to HastaMes of the current record, allowing for a period that starts
    ''' in month Apertura. For the "PRESU" table only field 3 is read, the range is shifted down by
    ''' one and clamped to 0–11, and index 1 stays 0. For other tables, fields 12 and 13 are summed
    ''' into indices 0 and 1. Index 2 or 3 then takes the balance, and every value is rounded to two
    ''' decimals with RoundD.
    ''' </summary>
    Public Function GetDHS(ByVal nsf As NSFiles.NSFile, ByVal DesdeMes As Integer, _
                            ByVal HastaMes As Integer, _
                            ByVal Apertura As Integer) As Double()

        Dim Resultado(3) As Double
        Dim i As Integer
        Dim EsPresu As Boolean = nsf.TableName.ToUpper() = "PRESU"
        Dim mCampoHaber As Integer = 12
        If EsPresu Then
            mCampoHaber = 3
            DesdeMes -= 1
            If DesdeMes < 0 Then DesdeMes = 0
            HastaMes -= 1
            If HastaMes > 11 Then HastaMes = 11
        End If
        For i = 0 To 3
            Resultado(i) = 0
        Next
        ' A single period, or a period that starts in January, is summed as a plain range.
        If DesdeMes = HastaMes Or Apertura = 1 Then
            For i = DesdeMes To HastaMes
                Resultado(0) = Resultado(0) + CDbl(nsf.KField(mCampoHaber, i))
                If Not EsPresu Then Resultado(1) = Resultado(1) + CDbl(nsf.KField(13, i))
            Next
        Else
            ' When the period spans two calendar years, period 0 is added on its own and the
            ' months then start at Apertura. Example: Apertura 4, DesdeMes 0 and HastaMes 3 add
            ' period 0, then months 4 to 12, then 1 to 3 — all twelve months.
            If DesdeMes = 0 Then
                Resultado(0) = Resultado(0) + CDbl(nsf.KField(mCampoHaber, 0))
                If Not EsPresu Then Resultado(1) = Resultado(1) + CDbl(nsf.KField(13, 0))
                DesdeMes = Apertura
            End If

            ' When HastaMes is not above DesdeMes, the range crosses December and wraps: DesdeMes
            ' to 12, then 1 to HastaMes.
            If HastaMes > DesdeMes Then
                For i = DesdeMes To HastaMes
                    Resultado(0) = Resultado(0) + CDbl(nsf.KField(mCampoHaber, i))
                    If Not EsPresu Then Resultado(1) = Resultado(1) + CDbl(nsf.KField(13, i))
                Next
            Else
                For i = DesdeMes To 12
                    Resultado(0) = Resultado(0) + CDbl(nsf.KField(mCampoHaber, i))
                    If Not EsPresu Then Resultado(1) = Resultado(1) + CDbl(nsf.KField(13, i))
                Next
                For i = 1 To HastaMes
                    Resultado(0) = Resultado(0) + CDbl(nsf.KField(mCampoHaber, i))
                    If Not EsPresu Then Resultado(1) = Resultado(1) + CDbl(nsf.KField(13, i))
                Next
            End If
        End If
        ' The balance is the sum of indices 0 and 1, not their difference. A positive sum goes to
        ' index 2, and a zero or negative sum to index 3.
        If Resultado(0) + Resultado(1) > 0 Then
            Resultado(2) = Resultado(0) + Resultado(1)
        Else
            Resultado(3) = Resultado(0) + Resultado(1)
        End If
        For i = 0 To 3
            Resultado(i) = RoundD(Resultado(i), 2)
        Next
        Return Resultado
    End Function
    ''' <summary>
    ''' Convierte una cadena de texto en una matriz de dos dimensiones
    ''' </summary>
    ''' <param name="txt">tabla en formato de texto</param>
    ''' <param name="Separador">cadena que indica las columnas</param>
    Public Function Tab2Array(ByVal txt As String, Optional ByVal Separador As String = vbTab) As String(,)
        Dim arrayLine() As String = Nothing
        Dim arrayDataQuotes() As String = Nothing
        Dim arrayData(,) As String = Nothing
        Dim iRow As Integer
        Dim iRows As Integer
        Dim iColumn As Integer
        Dim iColumns As Integer
        Try

            'convertir entities in valid Chars
            If InStr(txt, vbCr) = 0 And InStr(txt, vbLf) > 0 Then
                ' Text whose line ends are only LF has them turned into CR. Otherwise LF is
                ' removed, so CR+LF also becomes a single CR. Either way, rows split on CR alone.
                txt = txt.Replace(ControlChars.Lf, ControlChars.Cr)
            Else
                txt = txt.Replace(vbLf, "")
            End If
            ' "%09" is the URL-encoded form of a tab.
            txt = txt.Replace("%09", vbTab)
            'split text into rows using carridge return
            arrayLine = Split(txt, vbCr)

            ' Finds the last non-empty line so that trailing blank lines add no rows. When every
            ' line is empty, iRows ends at 0.
            For iRow = UBound(arrayLine, 1) To 0 Step -1
                iRows = iRow
                If arrayLine(iRow) <> "" Then
                    Exit For
                End If
            Next

            'determine maximum number of columns by finding rows with most tabs
            Dim iCount As Integer
            Dim iThisTab As Integer
            ' The column count is the highest number of separators in any row, so a row with n
            ' separators fills cells 0 to n, and the array runs to iColumns.
            For iRow = 0 To iRows
                iCount = 0
                iThisTab = InStr(1, arrayLine(iRow), Separador)
                Do While iThisTab <> 0
                    iCount = iCount + 1
                    iThisTab = InStr(iThisTab + 1, arrayLine(iRow), Separador)
                    If iThisTab = 0 Then
                        Exit Do
                    End If
                Loop
                If iColumns < iCount Then
                    iColumns = iCount
                End If
            Next

            'redim array data
            ReDim arrayData(iRows, iColumns)

            'loop through lines splitting into tabs

            For iRow = 0 To iRows
                'test for quoted field with comma Separador
                If Separador = "," AndAlso arrayLine(iRow).Contains("""") Then
                    ' Comma-separated rows that contain a quote go through SpecialSplit, which
                    ' keeps commas inside quoted fields.
                    arrayDataQuotes = SpecialSplit(arrayLine(iRow))
                    For iColumn = 0 To iColumns
                        ' Rows with fewer cells than the widest row are padded with "". Example:
                        ' "a" TAB "b" CR "c" gives a 2×2 array holding "a","b" and "c","".
                        If iColumn > UBound(arrayDataQuotes, 1) Then
                            arrayData(iRow, iColumn) = ""
                        Else
                            arrayData(iRow, iColumn) = CleanQuotes(arrayDataQuotes(iColumn))
                        End If
                    Next
                Else
                    arrayDataQuotes = Split(arrayLine(iRow), Separador)
                    For iColumn = 0 To iColumns
                        If iColumn > UBound(arrayDataQuotes, 1) Then
                            arrayData(iRow, iColumn) = ""
                        Else
                            arrayData(iRow, iColumn) = CleanQuotes(arrayDataQuotes(iColumn))
                        End If
                    Next
                End If
            Next

            'return the array
            Return arrayData

        Catch ex As Exception
        End Try
        ' On any exception the result is an empty array with no rows and no columns.
        Return New String(-1, -1) {}
    End Function

    ''' <summary>
    ''' Collects the fields that SpecialSplit2 finds into an array.
    ''' </summary>
    Private Function SpecialSplit(ByVal text As String) As String()
        Dim list As New List(Of String)
        SpecialSplit2(text, list)
        Return list.ToArray
    End Function
    ''' <summary>
    ''' Splits one comma-separated line recursively. A field that starts with a quote runs to the
    ''' next quote and is added without its quotes, then the text after the following comma is
    ''' processed. An unquoted field runs to the next comma. Example: the line "x,y",2 yields x,y
    ''' and 2. A trailing comma adds no empty field. An opening quote with no closing quote makes
    ''' Substring throw, and Tab2Array's handler turns that into the empty array.
    ''' </summary>
    Public Sub SpecialSplit2(ByVal text As String, ByVal Los As List(Of String))
        'Recursive split when Separador is the comma
        Dim pos As Integer
        If text.StartsWith(ControlChars.Quote) Then
            pos = text.IndexOf(ControlChars.Quote, 1) 'Find the index of the next tag
            Los.Add(text.Substring(1, pos - 1)) 'Add the text of the tag
            pos = text.IndexOf(",", pos)
            If pos <> -1 Then
                SpecialSplit2(text.Substring(pos + 1).Trim, Los) 'Recursive: Find the next tag in the rest of the text
            End If
        Else
            pos = text.IndexOf(",")
            If pos = -1 Then
                ' An empty remainder ends the recursion.
                If text = "" Then Exit Sub
                pos = text.Length
            End If
            Los.Add(text.Substring(0, pos))
            If pos <> text.Length Then SpecialSplit2(text.Substring(pos + 1).Trim, Los) 'Recursive
        End If
    End Sub
    Private Function CleanQuotes(ByVal valor As String) As String
        If valor Is Nothing Then Return ""
        ' Quotes are removed only when the value both starts and ends with one; in that case every
        ' quote inside goes too. The result is trimmed.
        If valor.StartsWith(ControlChars.Quote) And valor.EndsWith(ControlChars.Quote) Then
            valor = valor.Replace(ControlChars.Quote, "")
        End If
        Return valor.Trim
    End Function

    Public Function Present2(ByVal header As String, ByVal Empresa As String, ByVal Fecha As String, _
                                   ByVal ListHeadings As String, _
                                   ByVal Datos As String, _
                                   ByVal ColType As String, _
                                   ByVal ConfigDir As String, Optional ByVal imagen As String = "") As String
        ' Passes every argument unchanged to NSMenus.DoHTML.
        Return NSMenus.DoHTML(header, Empresa, Fecha, ListHeadings, _
              Datos, ColType, ConfigDir, imagen)
    End Function

    ''' <summary>
    ''' The default mask groups thousands and keeps two decimals, with separators taken from the
    ''' current culture. 1234567.891 gives 1,234,567.89 in a culture that groups with commas.
    ''' </summary>
    Public Function NSFormat(ByVal Importe As Double, Optional ByVal MValue As String = "###,###,##0.00") As String
        NSFormat = Format(Importe, MValue)
    End Function

    Public Function GetComun(ByVal Empresa As String, _
                          Optional ByVal DatosDir As String = "") As String
        ' Reads the first two bytes of the company file, where GetTvalues places COMUN. A name
        ' without "\" is resolved inside DatosDir with ".nst" added. A missing file raises error
        ' 50500.
        If Not Empresa.Contains("\") Then
            Empresa = DatosDir & Empresa & ".nst"
        End If
        If Not System.IO.File.Exists(Empresa) Then Err.Raise(50500, , "La empresa no existe: " & Empresa)
        ' Space(2) sizes the string so that FileGet reads exactly two characters.
        GetComun = Space(2)
        Dim nFile As Integer
        nFile = FreeFile()
        FileOpen(nFile, Empresa, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(nFile, GetComun, 1)
        ' FileClose with no argument closes every file opened through FileOpen, not only nFile.
        FileClose()
    End Function

    Public Function GetTotal(ByVal Clave As String, _
                             ByVal DatosDir As String, _
                             ByVal NombreEmpresa As String) As String
        ' Reads one value from the company file; PutTotal is the writing counterpart. The path is
        ' NombreEmpresa itself when it contains "\", otherwise it is taken inside DatosDir, with
        ' ".nst" added if missing. Header keys are read at their byte offset and converted
        ' according to their type. Other keys come from GET_TOTAL's key=value section. An empty
        ' name or missing file raises error 50500, and any other failure returns "".
        Dim Resp As String
        Resp = ""
        Dim Desc As String = ""
        If NombreEmpresa <> "" Then
            If InStr(NombreEmpresa, "\") > 0 Then
                Desc = NombreEmpresa
            Else
                Desc = DatosDir & NombreEmpresa
            End If
            If UCase(Right(Desc, 4)) <> ".NST" Then Desc = Desc & ".nst"
        Else
            Err.Raise(50500, , "El nombre de la empresa no está asignada")
        End If

        If Not System.IO.File.Exists(Desc) Then Err.Raise(50500, , "La empresa no existe")
        Try
            Dim Encoding As Text.Encoding = System.Text.Encoding.Default
            Dim Offsets As TOffsets = GetTvalues(Clave)
            Dim FS As New FileStream(Desc, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
            If Offsets.Offset = 0 Then
                Resp = GET_TOTAL(Clave, Desc)
            Else
                Dim BR As New BinaryReader(FS)
                ' Skips Offset − 1 bytes, since offsets count from 1.
                BR.ReadBytes(Offsets.Offset - 1)
                Select Case Offsets.Type
                    Case NSVars.Fecha
                        ' CFECHA turns the stored six-character key back into dd/mm/yy.
                        Resp = CFECHA(Encoding.GetString(BR.ReadBytes(Offsets.Length)))

                    Case NSVars.Ascii, NSVars.RellenoCeros
                        Resp = Encoding.GetString(BR.ReadBytes(Offsets.Length))
                        ' A field starting with a control character, such as a zero byte in an
                        ' unset field, is returned as "".
                        If Resp > "" AndAlso Asc(Resp) < 32 Then Resp = ""

                    Case NSVars.Password
                        Resp = GetPass(Encoding.GetString(BR.ReadBytes(Offsets.Length)))

                    Case NSVars.NSByte
                        ' CStr turns numbers into text, so decimals follow the current culture.
                        Resp = CStr(BR.ReadByte)

                    Case NSVars.NSSingle
                        Resp = CStr(BR.ReadSingle)

                    Case NSVars.NSDouble
                        Resp = CStr(BR.ReadDouble)

                    Case NSVars.NSInteger
                        ' A 2-byte field holds a Short; the 4-byte counters hold a whole Integer.
                        If Offsets.Length = 2 Then Resp = CStr(BR.ReadInt16) Else Resp = CStr(BR.ReadInt32)

                    ' NSShort reads nothing and leaves Resp as "".
                    Case NSVars.NSShort

                End Select
            End If
            FS.Close()
            Return Resp
        Catch Err As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Converts between display dates and sortable keys, choosing the rule by length. Eight
    ''' characters (dd/mm/yy) become a six-character year-month-day key. In that key, a year below
    ''' "60" has its first digit replaced by a letter: "2" plus 17 gives "C", so year "24" starts
    ''' "C4" and sorts after year "95", which stays "95". Six characters reverse this to dd/mm/yy.
    ''' Ten become mm/dd/yy, seven (d/mm/yy) become yymmdd with the day zero-padded, two convert a
    ''' lone year, and any other length gives "ERROR".
    ''' </summary>
    Public Function CFECHA(ByVal fh As String) As String
        Dim Tmp As String
        Dim Tmp2 As String = "/"
        Select Case Len(fh)
            Case 0
                Tmp = ""
            Case 10
                Tmp = Mid(fh, 4, 2) & Tmp2 & Mid(fh, 1, 2) & Tmp2 & Right(fh, 2)
            Case 9
                Tmp = Mid(fh, 4, 2) & Tmp2 & Mid(fh, 1, 2) & Tmp2 & _
                     Mid(System.DateTime.Today.ToString, 7, 2) & Mid(fh, 7, 2)
            Case 8
                If Right(fh, 2) < "60" Then
                    ' Characters 7 and 8 are the year, 4 and 5 the month, and 1 and 2 the day.
                    Tmp = Chr(Asc(Mid(fh, 7, 1)) + 17) & Right(fh, 1) & Mid(fh, 4, 2) & Left(fh, 2)
                Else
                    Tmp = Right(fh, 2) & Mid(fh, 4, 2) & Left(fh, 2)
                End If
            Case 7
                ' A one-digit day d gives year, month, "0" and d; this rule adds no year letter.
                Tmp = Right(fh, 2) & Mid(fh, 3, 2) & "0" & Left(fh, 1)
            Case 6

                ' A key that starts with a zero byte, as an unset header field does, gives
                ' "00/00/00".
                If Asc(fh) = 0 Then
                    Tmp = "00" & Tmp2 & "00" & Tmp2 & "00"
                Else
                    ' A first character above "@" is a year letter and moves back by 17 to its
                    ' digit; a key made only of digits is split as it stands.
                    If Asc(Left(fh, 1)) > 64 Then
                        Tmp = Right(fh, 2) & Tmp2 & Mid(fh, 3, 2) & Tmp2 & Chr(Asc(Left(fh, 1)) - 17) & Mid(fh, 2, 1)
                    Else
                        Tmp = Right(fh, 2) & Tmp2 & Mid(fh, 3, 2) & Tmp2 & Left(fh, 2)
                    End If
                End If
            Case 2
                ' Two-character input is just the year, and the same letter rule applies below
                ' "60".
                If Right(fh, 2) < "60" Then
                    Tmp = Chr(Asc(Mid(fh, 1, 1)) + 17) & Right(fh, 1)
                Else
                    Tmp = fh
                End If
            Case Else
                Tmp = "ERROR"
        End Select
        CFECHA = Tmp
    End Function

    ''' <summary>
    ''' Reverses PutPass on at most four characters. Each code below 128 moves up by &amp;H7F and
    ''' any other code moves down by it, so "A" (65) and Chr(192) map onto each other. NUL
    ''' characters and positions past the end add nothing. Empty input, input starting with a zero
    ''' byte, and all-space input give "".
    ''' </summary>
    Public Function GetPass(ByVal pass As String) As String
        Dim i As Short
        Dim A, B As String
        Dim Resp As String

        If pass = "" Then
            GetPass = ""
            Exit Function
        End If
        If Asc(pass) = 0 Then
            GetPass = ""
            Exit Function
        End If
        If LTrim(pass) = "" Then
            GetPass = ""
            Exit Function
        End If
        Resp = ""
        For i = 1 To 4
            A = Mid(pass, i, 1)
            If A <= vbNullChar Then
                B = ""
            Else
                If Asc(A) < 128 Then
                    B = Chr(Asc(A) + &H7F)
                Else
                    B = Chr(Asc(A) - &H7F)
                End If
            End If
            Resp = Resp & B
        Next i
        GetPass = Resp
    End Function

    ''' <summary>
    ''' Produces exactly four characters using the same shift as GetPass. Spaces, NUL characters and
    ''' positions past the end of a shorter password become NUL, which GetPass later drops. PutTotal
    ''' writes the result into the 4-byte password fields.
    ''' </summary>
    Public Function PutPass(ByVal Pass As String) As String
        Dim i As Integer
        Dim A, B As String
        Dim Resp As String

        Resp = ""
        For i = 1 To 4
            A = Mid(Pass, i, 1)
            If A = " " Or A <= vbNullChar Then
                B = vbNullChar
            Else
                If A < Chr(128) Then
                    B = Chr(Asc(A) + &H7F)
                Else
                    B = Chr(Asc(A) - &H7F)
                End If
            End If
            Resp = Resp & B
        Next i
        PutPass = Resp
    End Function


    ''' <summary>
    ''' Builds a collection of TypeCtrl entries, each a header field name with its type and byte
    ''' length; no offsets are stored.
    ''' </summary>
    Private Function LoadTotal() As Collection
        LoadTotal = New Collection
        With LoadTotal
            .Add(AddTipo("COMUN", NSVars.RellenoCeros, 2))
            .Add(AddTipo("ANALITICA", NSVars.NSByte, 1))
            .Add(AddTipo("CANAL", NSVars.NSByte, 1))
            .Add(AddTipo("ACREEDORPRESU", NSVars.NSByte, 1))
            .Add(AddTipo("EFECTOS1", NSVars.Ascii, 20))
            .Add(AddTipo("NIVEL", NSVars.Ascii, 5))
            .Add(AddTipo("AUX", NSVars.Ascii, 4))
            .Add(AddTipo("IVAIGIC", NSVars.Ascii, 1))
            .Add(AddTipo("CONTADORANALITICA", NSVars.Ascii, 6))
            .Add(AddTipo("APUNTES", NSVars.NSSingle, 4))
            .Add(AddTipo("PAGINAS", NSVars.NSSingle, 4))
            .Add(AddTipo("CARGOSA", NSVars.NSDouble, 8))
            .Add(AddTipo("ABONOSA", NSVars.NSDouble, 8))
            .Add(AddTipo("CARGOSD", NSVars.NSDouble, 8))
            .Add(AddTipo("ABONOSD", NSVars.NSDouble, 8))
            .Add(AddTipo("BORRADOR", NSVars.Ascii, 1))
            .Add(AddTipo("CANALACTIVO", NSVars.Ascii, 3))
            .Add(AddTipo("LINEAS", NSVars.Ascii, 2))
            .Add(AddTipo("COMPRIMIDO", NSVars.Ascii, 2))
            .Add(AddTipo("MES", NSVars.RellenoCeros, 2))
            .Add(AddTipo("AÑO", NSVars.RellenoCeros, 2))
            .Add(AddTipo("CLAVE4", NSVars.Ascii, 1))
            .Add(AddTipo("CHECK", NSVars.Ascii, 1))
            .Add(AddTipo("PASSWORD1", NSVars.Password, 4))
            .Add(AddTipo("PASSWORD2", NSVars.Password, 4))
            .Add(AddTipo("AUTOMATICO", NSVars.Ascii, 1))
            .Add(AddTipo("AVISOS", NSVars.Ascii, 1))
            .Add(AddTipo("ACTUALIZADO", NSVars.Ascii, 1))
            .Add(AddTipo("EFECTOS2", NSVars.Ascii, 20))
            .Add(AddTipo("DOCUMENTO", NSVars.Ascii, 6))
            .Add(AddTipo("MONTH_CHECK", NSVars.NSByte, 1))
            .Add(AddTipo("CUENTACANAL", NSVars.Ascii, 7))
            .Add(AddTipo("FECHALIMITE", NSVars.Fecha, 6))
            .Add(AddTipo("PRESUPUESTOANALITICO", NSVars.NSByte, 1))
            .Add(AddTipo("MOSTRAREMPRESAS", NSVars.NSByte, 1))
            .Add(AddTipo("MINUTOSDESDEULTIMACOPIA", NSVars.NSInteger, 2))
            .Add(AddTipo("CARTERAULTIMAPENULTIMA", NSVars.NSByte, 1))
            .Add(AddTipo("CANALALFA", NSVars.NSByte, 1))
            .Add(AddTipo("REFERENCIA", NSVars.NSByte, 1))
            .Add(AddTipo("CONTADOR1", NSVars.NSInteger, 4))
            .Add(AddTipo("CONTADOR2", NSVars.NSInteger, 4))
            .Add(AddTipo("CONTADOR3", NSVars.NSInteger, 4))
            .Add(AddTipo("NULL3", NSVars.Ascii, 7))
            .Add(AddTipo("ARCHIVOMONEDABASE", NSVars.NSByte, 1))
            .Add(AddTipo("NUEVAAMORT", NSVars.NSByte, 1))
            .Add(AddTipo("NUM_DIARIO", NSVars.NSByte, 1))
            .Add(AddTipo("DIAROIO_COLOR", NSVars.NSByte, 1))
            .Add(AddTipo("VERSION", NSVars.NSSingle, 4))
            .Add(AddTipo("APERTURA", NSVars.RellenoCeros, 2))
            .Add(AddTipo("NULL4", NSVars.Ascii, 330))
            .Add(AddTipo("DIRECCION", NSVars.Ascii, 35))
            .Add(AddTipo("CP", NSVars.Ascii, 5))
            .Add(AddTipo("POBLACION", NSVars.Ascii, 30))
            .Add(AddTipo("PROVINCIA", NSVars.Ascii, 30))
            .Add(AddTipo("CAPITAL_SOCIAL", NSVars.NSDouble, 8))
            .Add(AddTipo("NIF", NSVars.Ascii, 15))
            .Add(AddTipo("REF", NSVars.Ascii, 10))
            .Add(AddTipo("IVA1", NSVars.Ascii, 20))
            .Add(AddTipo("IVA2", NSVars.Ascii, 20))
            .Add(AddTipo("IVA3", NSVars.Ascii, 20))
            .Add(AddTipo("IVA4", NSVars.Ascii, 20))
            .Add(AddTipo("IVA5", NSVars.Ascii, 20))
            .Add(AddTipo("IVA6", NSVars.Ascii, 20))
        End With
    End Function
    Private Function AddTipo(ByVal Descripcion As String, ByVal Tipo As NSVars, ByVal Longitud As Integer) As TypeCtrl
        Dim t As New TypeCtrl
        t.Name = Descripcion
        t.Tipo = Tipo
        t.Longitud = Longitud
        Return t
    End Function
    ''' <summary>
    ''' Rounds the amount to two decimals for the base currency and derives the second currency with
    ''' no decimals. CambioEmu is 0, so MonedaBase is just the rounded input. Moneda2 is MonedaBase
    ''' divided by CambioMoneda2: for an input of 10 that is 10 × 166.386 = 1663.86, rounded to
    ''' 1664.
    ''' </summary>
    Public Sub CalcularMoneda(ByVal ImporteEntrada As Double, ByRef MonedaBase As Double, ByRef Moneda2 As Double)

        Dim CambioEmu As Double  'Cambio de la Moneda Emu  a Euros
        Dim CambioMoneda2 As Double
        Dim CurrDecimales(1) As Integer
        CambioEmu = 0
        CambioMoneda2 = 1 / 166.386
        CurrDecimales(0) = 2
        CurrDecimales(1) = 0

        'Asignamos la cantidad de decimales redondeando si procede
        If CambioEmu Then
            MonedaBase = RoundD(ImporteEntrada * CambioEmu, CurrDecimales(0))
        Else
            MonedaBase = RoundD(ImporteEntrada, CurrDecimales(0))
        End If
        If CambioMoneda2 = 0 Then
            Err.Raise(50100, , "No está definido el cambio de moneda")
        ElseIf CambioMoneda2 = CambioEmu Then
            Moneda2 = ImporteEntrada
        Else
            Moneda2 = RoundD(MonedaBase / CambioMoneda2, CurrDecimales(1))
        End If
    End Sub

    ''' <summary>
    ''' Rounds half away from zero. The sign is set aside, 0.5000001 is added to the scaled value,
    ''' and Int cuts it. The extra 0.0000001 lifts values stored just under the half: 2.675 × 100 is
    ''' 267.49999999999997 as a Double, which still becomes 268, so the result is 2.68. Likewise
    ''' -2.675 gives -2.68.
    ''' </summary>
    Public Function RoundD(ByVal Valor As Double, Optional ByVal NumDecimals As Integer = 2) As Double
        Dim Trabajo As Double

        If Valor < 0 Then

            Trabajo = -Valor * 10 ^ NumDecimals
            RoundD = -Int(Trabajo + 0.5000001) / 10 ^ NumDecimals
        Else
            Trabajo = Valor * 10 ^ NumDecimals
            RoundD = Int(Trabajo + 0.5000001) / 10 ^ NumDecimals
        End If
    End Function

    ''' <summary>
    ''' Scans a stream line by line for a line starting with the key. It returns the trimmed text
    ''' after that line's first "=", with "#" turned back into CR+LF. Only streams longer than 1024
    ''' bytes are read, starting at the stream's current position. The key is compared as a prefix,
    ''' with no "=" required.
    ''' </summary>
    Public Function GET_TOTALold(ByVal FS As FileStream, ByVal CLAVE1 As String) As String
        Dim SR As StreamReader
        Dim Linea As String
        If FS.Length > 1024 Then
            CLAVE1 = UCase(CLAVE1)
            SR = New StreamReader(FS)
            Do
                Linea = SR.ReadLine()
                If Left(UCase(Linea), Len(CLAVE1)) = CLAVE1 Then Return Replace(Trim(Mid(Linea, InStr(Linea, "=") + 1)), "#", vbCrLf)
            Loop While Linea IsNot Nothing
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Reads one key from the key=value section that PUT_TOTAL maintains, adding ".nst" if missing.
    ''' The section is split on CR+LF. The first line starting with the key and "=", in any case,
    ''' gives the trimmed text after its first "=", with "#" turned back into CR+LF: a line
    ''' "KEY=a#b" returns "a", CR+LF, "b". A key that is not found returns "".
    ''' </summary>
    Public Function GET_TOTAL(ByVal CLAVE1 As String, ByVal Empresa As String) As String
        Dim nFile As Integer
        nFile = FreeFile()
        If Not Empresa.ToUpper.EndsWith(".NST") Then Empresa = Empresa + ".nst"
        FileOpen(nFile, Empresa, OpenMode.Binary, , OpenShare.Shared)
        Dim Tamanyo As Long
        Dim i As Integer
        Tamanyo = LOF(nFile)

        ' A zero-length company file is deleted here and "" returned.
        If Tamanyo = 0 Then
            FileClose(nFile)
            Kill(Empresa)
            Return ""
        End If
        ' A file of 1024 bytes or fewer has no text section.
        If Tamanyo < 1025 Then
            FileClose(nFile)
            Return ""
        End If
        Dim Buffer As String
        ' Reading starts at position 1025, the first byte after the 1024-byte header.
        Buffer = Space(CInt(LOF(nFile) - 1025))
        FileGet(nFile, Buffer, 1025)
        FileClose(nFile)
        Dim Vector() As String
        Vector = Split(Buffer, vbCrLf)
        CLAVE1 = CLAVE1.ToUpper
        For i = 0 To UBound(Vector)
            If Left(Vector(i), Len(CLAVE1) + 1).ToUpper = CLAVE1 & "=" Then
                Return Trim(Mid(Vector(i), _
                                    (InStr(Vector(i), "=")) + 1)).Replace("#", vbCrLf)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns True as soon as any character is outside "0" to "9": "12a" gives True, "123" gives
    ''' False, and "" gives False.
    ''' </summary>
    Public Function IsAlfa(ByVal Texto As String) As Boolean
        Dim i As Integer
        Dim Codigo As Integer
        For i = 1 To Len(Texto)
            Codigo = Asc(Mid(Texto, i, 1))
            If Codigo < 48 OrElse Codigo > 57 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Gives every related company the same list. For each company named in Empresa's list, all
    ''' lines of that list are written to its EmpRelW1, EmpRelW2 and so on. Later slots up to
    ''' EmpRelW30 that still hold text are emptied. With three lines, each company gets EmpRelW1 to
    ''' EmpRelW3 and has EmpRelW4 to EmpRelW30 cleared. These keys are not in GetTvalues, so they
    ''' live in the key=value section.
    ''' </summary>
    Public Function CopyEmpresasRelacionadas(ByVal DatosDir As String, ByVal Empresa As String) As String
        Dim Empresas As New Collection
        Empresas = GetEmpresasRelacionadas(DatosDir, Empresa, True)
        Dim EmpresasRelacionadas As New Collection
        EmpresasRelacionadas = GetEmpresasRelacionadas(DatosDir, Empresa, False)
        Dim idx As Integer = 0
        Dim EmpresaAModificar As String = ""
        Dim Linea As String = ""
        For Each EmpresaAModificar In Empresas
            idx = 0
            For Each Linea In EmpresasRelacionadas
                idx += 1
                PutTotal("EmpRelW" & idx, Linea, DatosDir & EmpresaAModificar & ".nst")
            Next
            For i As Integer = idx + 1 To 30
                If GetTotal("EmpRelW" & i, DatosDir, EmpresaAModificar) > "" Then
                    PutTotal("EmpRelW" & i, "", DatosDir & EmpresaAModificar & ".nst")
                End If
            Next
        Next
        Return ""
    End Function
    Public Function GetEmpresasRelacionadas(ByVal DatosDir As String, ByVal Empresa As String, ByVal SoloEmpresa As Boolean) As Collection
        ' Each entry ends with "|", so the last element after the split is empty and the loop
        ' stops before it. An empty string yields no entries.
        Dim EmpRel() As String = GetEmpresasRelacionadas(DatosDir, Empresa).Split("|"c)
        Dim Campos() As String
        Dim Empresas As New Collection
        For i As Integer = 0 To EmpRel.GetUpperBound(0) - 1
            ' With SoloEmpresa, only the company name before the tab is kept; otherwise the whole
            ' line is kept.
            If SoloEmpresa Then
                Campos = EmpRel(i).Split(CChar(vbTab))
                Empresas.Add(Campos(0))
            Else
                Empresas.Add(EmpRel(i))
            End If
        Next
        Return Empresas
    End Function

    ''' <summary>
    ''' Devuelve las empresas relacionadas en el siguiente formato: Nombre_Empresa vbtab NIF_Empresa
    ''' Las empresas devueltas son separadas por el caracter "|"
    ''' </summary>
    Public Function GetEmpresasRelacionadas(ByVal DatosDir As String, ByVal Empresa As String) As String

        Dim linea As String
        Dim bufer As New Text.StringBuilder
        ' Checks slots EmpRelW1 to EmpRelW30. It skips empty slots, slots whose text contains "no
        ' existe", and slots whose company file is not in DatosDir.
        For i As Integer = 1 To 30
            linea = GetTotal("EmpRelW" & i, DatosDir, Empresa)
            If linea = "" Or linea.Contains("no existe") Then Continue For
            If Not System.IO.File.Exists(DatosDir & linea.Substring(0, linea.IndexOf(vbTab)) & ".nst") Then Continue For
            bufer.Append(linea & "|")
        Next
        Return bufer.ToString
    End Function

    ''' <summary>
    ''' Devuelve los datos de las inmov buscadas
    ''' </summary>
    ''' <returns>
    ''' conjunto de amortizaciones en formato código TAB descripción, una por línea
    ''' </returns>
    Public Function BuscarAmort(ByVal m As Menu, ByVal DatosDir As String) As String
        Dim buf As New Text.StringBuilder
        Dim File As New NSFiles.NSFile("", "", False)
        Dim Texto As String = m.GetValue(0).Trim
        ' Search text without "*" is wrapped in "*" on both sides. Empty input becomes "**", which
        ' applies no filter, so every record is listed. Each output line is field 1, TAB, field 2.
        If Not Texto.Contains("*") Then Texto = "*" + Texto + "*"
        OpenTable(File, m.Empresa, "INMO3", DatosDir)
        With File
            If Texto <> "**" Then .Filter("Descripcion like " & Texto)
            .MoveFirst()
            While Not .EOF
                buf.Append(.KField(1) & vbTab & .KField(2) & vbCrLf)
                .MoveNext(True)
            End While
            .CloseDB()
        End With
        Return buf.ToString
    End Function
    ''' <summary>
    ''' Devuelve las listas creadas por la aplicación
    ''' </summary>
    ''' <param name="ConfigDir">Path de donde se ha de coger la información</param>
    ''' <returns>Cadena con los nombres de las listas separados por comas</returns>
    Public Function GetListasExtra(ByVal ConfigDir As String) As String
        ' Lists the ".nsl" files in ConfigDir by name, without the four-character extension, each
        ' followed by a comma: "a.nsl" and "b.nsl" give "a,b,".
        Dim Res As String = ""
        Dim di As New System.IO.DirectoryInfo(ConfigDir)
        Dim lstFiles As System.IO.FileInfo()
        lstFiles = di.GetFiles("*.nsl")
        Dim fi As System.IO.FileInfo
        For Each fi In lstFiles
            Res &= fi.Name.Substring(0, fi.Name.Length - 4) & ","
        Next

        Return Res
    End Function
    ''' <summary>
    ''' Obtiene los datos de la lista pedida
    ''' </summary>
    ''' <param name="ConfigDir">Path de donde se ha de coger la información</param>
    ''' <remarks>
    ''' Las listas secundarias se meterán en el archivo Config de la siguiente forma:
    ''' Cada línea del archivo representará una lista. Y estará compuesta por los siguientes datos concatenados por Tab:
    ''' Nombre lista|Campo de unión|Campo|Header col.|Fuente|t.Fuente|Color|Alineación| ... | ...
    ''' </remarks>
    Public Function GetDataListaExtra(ByVal arch As String, ByVal ConfigDir As String) As String
        ' RutaListaExtra returns Nothing for a name outside ConfigDir, and that gives "" here, the
        ' same as a missing file.
        arch = RutaListaExtra(ConfigDir, arch)
        If arch IsNot Nothing AndAlso File.Exists(arch) Then
            Return File.ReadAllText(arch)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Crea el archivo indicado en el Config file
    ''' </summary>
    Public Function PutDataListaExtra(ByVal rdr As XmlTextReader, ByVal ConfigDir As String) As String
        ' Reads the next XML node, whose value is "name|content". The text between the first "|"
        ' and any second "|" becomes the whole file. A value without "|" throws on Cad(1), and the
        ' exception text is returned.
        Try
            rdr.Read()
            Dim Cad() As String = rdr.Value.Split("|"c)
            Dim ArchSL As String = RutaListaExtra(ConfigDir, Cad(0))
            If ArchSL Is Nothing Then Throw New ArgumentException("Nombre de lista no válido: " & Cad(0))
            If File.Exists(ArchSL) Then File.Delete(ArchSL)
            File.WriteAllText(ArchSL, Cad(1))
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Borra el archivo de la lista indicada
    ''' </summary>
    ''' <param name="rdr">Nombre de la lista a borrar</param>
    ''' <returns>
    ''' OK, o el mensaje de error
    ''' </returns>
    Public Function BorrarListaExtra(ByVal rdr As XmlTextReader, ByVal ConfigDir As String) As String
        Try
            rdr.Read()
            ' The error message names the list with its ".nsl" extension but without the folder.
            Dim ArchSL As String = rdr.Value & ".nsl"
            Dim RutaSL As String = RutaListaExtra(ConfigDir, rdr.Value)
            If RutaSL IsNot Nothing AndAlso File.Exists(RutaSL) Then
                File.Delete(RutaSL)
            Else
                Return "ERROR El archivo " & ArchSL & " no existe"
            End If
        Catch ex As Exception
            Return ex.ToString
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Builds ConfigDir &amp; Nombre &amp; ".nsl" and accepts it only if the full path lies
    ''' directly in ConfigDir's folder. Appending "_" before GetFullPath finds that folder whether
    ''' or not ConfigDir ends with a separator. With "…\cfg\" the folder is "…\cfg"; with "…\cfg" it
    ''' is "…", and "…\cfgname.nsl" sits there too, so both forms agree. Names that climb out with
    ''' "..", point into a subfolder, or make GetFullPath throw return Nothing.
    ''' </summary>
    Private Function RutaListaExtra(ByVal ConfigDir As String, ByVal Nombre As String) As String
        Dim Ruta As String = ConfigDir & Nombre & ".nsl"
        Try
            Dim Carpeta As String = Path.GetDirectoryName(Path.GetFullPath(ConfigDir & "_"))
            If Not String.Equals(Path.GetDirectoryName(Path.GetFullPath(Ruta)), Carpeta, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Ruta
    End Function

    ''' <summary>
    ''' Devuelve las cuentas necesarias para una nueva amortización
    ''' </summary>
    ''' <returns>
    ''' Código del inmovilizado y las cuentas de activo, amortización y gastos separados por pipa;
    ''' cada cuenta existente lleva su descripción tras un tabulador.
    ''' </returns>
    Public Function GetNewAmortCtas(ByVal Cuenta As String, ByVal Empresa As String, _
                                    ByVal DatosDir As String, ByVal ConDir As String, _
                                     ByVal ConfigDir As String) As String
        ' Proposes the codes for a new fixed-asset item: the item code in INMO3, plus its asset,
        ' depreciation and expense accounts in PLANC. MaxAux, the widest account length read from
        ' AUX, bounds every code. GrupoInmov is Cuenta padded with zeros to the configured
        ' subtotal length. With Contabilizar 0 the accounts come from templates; otherwise Config
        ' rules decide, including next-free lookups through GetNextCuenta.
        Dim MaxAux As Integer
        MaxAux = GetMaxAux(GetTotal("AUX", DatosDir, Empresa))
        Dim DigitosAlmacenaje As Integer = MaxAux
        Dim aCtas(10) As String
        Dim GrupoInmov As String
        Dim Codigo As String
        Dim CtaActivo As String
        Dim i, c As Integer
        Dim Resp As String = ""
        Dim Plan As NSFiles.NSFile
        Dim Inmo3 As NSFiles.NSFile
        Dim Config As New ConfigAmortX
        Dim CtaGastos As String
        Dim CtaAmortiz As String
        ' The configuration is company-specific, keyed by COMUN, only when ConDir differs from
        ' ConfigDir.
        If ConDir = ConfigDir Then
            Config = GetConfigAmort1(ConDir, ConfigDir)
        Else
            Config = GetConfigAmort1(ConDir, ConfigDir, GetComun(Empresa, DatosDir))
        End If
        ' Example: Cuenta "213" with 5 subtotal digits gives GrupoInmov "21300".
        GrupoInmov = Left(Trim(Cuenta) & "0000000000", CInt(Config.DigitosSubtotal))
        'Conseguir la primera libre
        Inmo3 = New NSFiles.NSFile("", "", False)
        OpenTable(Inmo3, Empresa, "INMO3", DatosDir)
        Plan = New NSFiles.NSFile("", "", False)
        OpenTable(Plan, Empresa, "PLANC", DatosDir)
        ' The seek key is the group followed by nines, cut to MaxAux. The record reached after the
        ' seek and one step back is taken as the group's last code. Example with group "213" and
        ' MaxAux 7: no record gives "2130001", and a last code "2130005" gives "2130006". A code
        ' from another group, or a shorter code, restarts at the group padded with zeros and
        ' ending in "1".
        If Config.CodigoAutomatico = 1 Then
            Resp = (GrupoInmov & "9999999").Substring(0, DigitosAlmacenaje)
            Inmo3.SeekKey(Resp, NSFiles.NSFile.SeekEnum.adSeekBeforeEQ)
            Inmo3.MovePrevious()
            If Inmo3.BookMark = 0 Then
                Codigo = GrupoInmov & Right("0000001", DigitosAlmacenaje - Config.DigitosSubtotal)
            Else
                Resp = Inmo3.KField(1)
                If Left(Resp, CInt(Config.DigitosSubtotal)) <> Left(GrupoInmov, CInt(Config.DigitosSubtotal)) Then
                    Codigo = Left(GrupoInmov & "0000000000", DigitosAlmacenaje)
                    Mid(Codigo, DigitosAlmacenaje, 1) = "1"
                ElseIf Len(Trim(Resp)) = DigitosAlmacenaje Then
                    ' Str puts a leading space before a positive number, which Trim removes.
                    Codigo = Trim(Str(Val(Resp) + 1))
                Else
                    Codigo = Left(GrupoInmov & "0000000000", DigitosAlmacenaje)
                    Mid(Codigo, DigitosAlmacenaje, 1) = "1"
                End If
            End If
            aCtas(1) = Codigo
        End If
        ' With templates, the asset account is the group followed by DatosCuentaActivo. In the
        ' depreciation and expense templates, each letter "A" to "K" is replaced by the group
        ' character at position 1 to 11. Template "28AB000" with group "213" gives "2821000". A
        ' letter beyond the group's length stays as it is.
        If Config.Contabilizar = 0 Then 'sólo almacenamos lo que hay
            CtaActivo = Left(Trim(GrupoInmov) & Trim(Config.DatosCuentaActivo), MaxAux)
            aCtas(8) = CtaActivo
            CtaAmortiz = Config.DatosCuentaAmortizacion
            For i = 1 To Len(Config.DatosCuentaAmortizacion)
                c = Asc(Mid(Config.DatosCuentaAmortizacion, i, 1))
                Select Case c
                    Case 65 To 75
                        Mid(CtaAmortiz, i, 1) = Mid(GrupoInmov, (c - 64))
                End Select
            Next
            aCtas(9) = Left(CtaAmortiz, MaxAux)
            CtaGastos = Config.DatosCuentaGastos
            For i = 1 To Len(Config.DatosCuentaGastos)
                c = Asc(Mid(Config.DatosCuentaGastos, i, 1))
                Select Case c
                    Case 65 To 75
                        Mid(CtaGastos, i, 1) = Mid(GrupoInmov, (c - 64))
                End Select
            Next
            aCtas(10) = Left(CtaGastos, MaxAux)
        Else  'Buscamos el primer número libre
            ' CuentaActivo 0 reuses the item code, which is set only when CodigoAutomatico is 1.
            ' Value 1 takes the next free account in the group, and 2 appends DatosCuentaActivo to
            ' the group.
            Select Case Config.CuentaActivo
                Case 0  'Misma cuenta
                    aCtas(8) = aCtas(1)
                Case 1  'Primer número libre en este grupo
                    aCtas(8) = GetNextCuenta(Plan, GrupoInmov, MaxAux)
                Case 2  'Primer número libre en este grupo + num
                    aCtas(8) = Left(GrupoInmov & Trim(Config.DatosCuentaActivo), MaxAux)
            End Select
            Select Case Config.CuentaAmortizacion
                Case 0 'mismo Código y done
                    aCtas(9) = Process(GrupoInmov, Config.DatosCuentaAmortizacion, MaxAux)
                Case 1 'primera cuenta libre
                    CtaAmortiz = Process(GrupoInmov, Config.DatosCuentaAmortizacion, MaxAux)
                    aCtas(9) = GetNextCuenta(Plan, CtaAmortiz, MaxAux)
            End Select
            Select Case Config.CuentaGastos
                Case 0 'mismo Código y done
                    aCtas(10) = Process(GrupoInmov, Config.DatosCuentaGastos, MaxAux)
                Case 1 'primera cuenta libre
                    CtaGastos = Process(GrupoInmov, Config.DatosCuentaGastos, MaxAux)
                    aCtas(10) = GetNextCuenta(Plan, CtaGastos, MaxAux)
            End Select
        End If
        If Config.Contabilizar = 1 Then
            'Asegurarnos que de que el primero no se ha usado

            Dim Secuencial As String = Right(aCtas(1), 4)

            For i = 8 To 10
                If Right(aCtas(i), 4) > Secuencial Then
                    Secuencial = Right(aCtas(i), 4)
                End If
            Next
            For i = 8 To 10

            Next

        End If
        Resp = aCtas(1)
        For i = 8 To 10
            Resp &= "|" & aCtas(i)
            ' vemos si existe
            Plan.SeekKey(aCtas(i))
            ' A BookMark above 0 after SeekKey is taken as meaning the account exists.
            If Plan.BookMark > 0 Then
                Resp &= vbTab & Plan.KField(2)
            End If
        Next
        Inmo3.CloseDB()
        Plan.CloseDB()

        Return Resp
    End Function
    ''' <summary>
    ''' Performs the same letter substitution as the templates. Afterwards, any character still
    ''' above "9", such as a letter past the source's length, becomes "0": "68ABC00" with source
    ''' "21" gives "6821000". The result is then cut to MaxAux.
    ''' </summary>
    Public Function Process(ByVal Source As String, ByVal Matrix As String, ByVal MaxAux As Integer) As String
        Dim i, c As Integer
        Dim CtaAmortiz As String = Matrix
        For i = 1 To Len(Matrix)
            c = Asc(Mid(Matrix, i, 1))
            Select Case c
                Case 65 To 75
                    Mid(CtaAmortiz, i, 1) = Mid(Source, (c - 64))
                    If Asc(Mid(CtaAmortiz, i, 1)) > 57 Then Mid(CtaAmortiz, i, 1) = "0"
            End Select
        Next
        Process = Left(CtaAmortiz, MaxAux)
    End Function
    ''' <summary>
    ''' Finds the next free account in a group. A full-length group first has its trailing zeros
    ''' removed, so "5720000" with MaxAux 7 searches group "572". The seek key is the group followed
    ''' by nines. If no record is reached, or the record does not start with the group, the first
    ''' account "5720001" is returned. Otherwise the record's code plus 1 is returned, unless that
    ''' number changes length, which again gives the first account.
    ''' </summary>
    Public Function GetNextCuenta(ByVal Plan As NSFiles.NSFile, ByVal GrupoContable As String, ByVal MaxAux As Integer) As String
        Dim CtaActivo As String
        If Len(GrupoContable) = MaxAux Then
            Do While Right(GrupoContable, 1) = "0"
                GrupoContable = Left(GrupoContable, Len(GrupoContable) - 1)
            Loop
        End If

        CtaActivo = (GrupoContable & "9999999999").Substring(0, MaxAux)
        Plan.SeekKey(CtaActivo, NSFiles.NSFile.SeekEnum.adSeekAfter)
        Dim Resp As String
        If Plan.BookMark = 0 Then
            Return GrupoContable & Right("0000001", MaxAux - Len(GrupoContable))

        ElseIf Plan.KField(1).Substring(0, Len(GrupoContable)) <> GrupoContable Then
            Return GrupoContable & Right("0000001", MaxAux - Len(GrupoContable))

        Else
            Resp = Trim(Str(Val(Plan.KField(1)) + 1))
            If Len(Resp) <> MaxAux Then
                Return GrupoContable & Right("0000001", MaxAux - Len(GrupoContable))
            Else
                Return Resp
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the text before the first tab, or the whole value when there is none.
    ''' </summary>
    Public Function fv(ByVal value As String) As String
        Return value.Split(CChar(vbTab))(0)
    End Function

    ''' <summary>
    ''' Saves a fixed-asset item from "|"-separated values, each at the position of its INMO3 field
    ''' number. Position 1 is the code and must not be blank. An existing record gets only the
    ''' fields that changed, skipping "NA"; a new record gets every field except "NA". In both cases
    ''' field 25 is recomputed by FechaFinAmort from position 21 and the text before the tab in
    ''' positions 17 and 18. Returns "OK" or the exception message.
    ''' </summary>
    Public Function GrabarAmort(ByVal Datos As String, ByVal Empresa As String, ByVal DatosDir As String) As String
        Dim vDatos() As String = Datos.Split(CChar("|"))
        Dim x As Integer
        If vDatos(1).Trim > "" Then
            Dim NsfI As New NSFiles.NSFile("", "", False)
            Try
                OpenTable(NsfI, Empresa, "INMO3", DatosDir)
                With NsfI
                    x = vDatos.GetUpperBound(0)
                    ' When editing, values beyond the table's last field are ignored.
                    If x > .FieldCount Then x = .FieldCount

                    ' Snapshot of the current values, so that unchanged fields are not rewritten.
                    Dim vDatosAnt(.FieldCount + 1) As String
                    .SeekKey(vDatos(1))
                    If .BookMark > 0 Then
                        For i As Integer = 2 To .FieldCount
                            vDatosAnt(i) = .Fields(i)
                        Next
                        .Edit()
                        For i As Integer = 2 To x
                            If vDatosAnt(i).Trim <> vDatos(i).Trim AndAlso vDatos(i) <> "NA" Then
                                UpdateFields(i, NsfI, vDatos)
                            End If
                        Next
                        .KField(25) = FechaFinAmort(vDatos(21), vDatos(17).Substring(0, vDatos(17).IndexOf(vbTab)), vDatos(18).Substring(0, vDatos(18).IndexOf(vbTab)))
                        .Update()

                    Else
                        'Es nueva
                        .AddNew()
                        For i As Integer = 1 To vDatos.GetUpperBound(0)
                            If vDatos(i) <> "NA" Then UpdateFields(i, NsfI, vDatos)
                        Next
                        .KField(25) = FechaFinAmort(vDatos(21), vDatos(17).Substring(0, vDatos(17).IndexOf(vbTab)), vDatos(18).Substring(0, vDatos(18).IndexOf(vbTab)))
                        .Update()
                    End If
                    .CloseDB()
                End With
            Catch ex As Exception
                Return ex.Message
            Finally

                NsfI.CloseDB()

            End Try
        Else
            Return "Debe asignar un código a la cuenta"
        End If
        Return "OK"
    End Function
    ''' <summary>
    ''' Adds Años years and then Meses months to FechaInicio, which CDate parses in the current
    ''' culture. It returns dd/MM/yy with the day replaced by getlastday for the resulting month and
    ''' year. Non-numeric Años or Meses make CInt throw.
    ''' </summary>
    Public Function FechaFinAmort(ByVal FechaInicio As String, ByVal Años As String, ByVal Meses As String) As String
        Dim FFin As Date

        FFin = CDate(FechaInicio).AddYears(CInt(Años))
        FFin = FFin.AddMonths(CInt(Meses))
        Dim UltimoDiaM As String = getlastday(FFin.Month, FFin.Year)
        FechaInicio = Format(FFin, "dd/MM/yy")
        Mid(FechaInicio, 1, 2) = UltimoDiaM
        Return FechaInicio
    End Function
    ''' <summary>
    ''' Converts one incoming value into the stored form of field x. Fields 4 and 15 take the number
    ''' before the tab plus 1, zero-padded and cut to the field length, so "2", TAB, … into a
    ''' 2-character field becomes "03". Fields 5, 17, 18 and 32 do the same without adding 1. Field
    ''' 19 maps 1 to "03", 2 to "12" and anything else to "01". Fields 16, 29 and 30 keep the text
    ''' before the tab, and any other field is stored as given.
    ''' </summary>
    Public Sub UpdateFields(ByVal x As Integer, ByRef amort As NSFiles.NSFile, ByVal d() As String)
        With amort
            Select Case x

                Case 16, 29, 30
                    .Fields(x) = fv(d(x))

                Case 4, 15   'Lista de Ctas
                    .Fields(x) = Right("000" & CStr(Val(fv(d(x))) + 1), .FieldLength(x))

                Case 5, 17, 18, 32
                    .Fields(x) = Right("000" & CStr(Val(fv(d(x)))), .FieldLength(x))

                Case 19 'Fecha Aut.
                    Dim Periodo As Double = Val(fv(d(x)))
                    If Periodo = 1 Then
                        .Fields(x) = "03"
                    ElseIf Periodo = 2 Then
                        .Fields(x) = "12"
                    Else
                        .Fields(x) = "01"
                    End If

                Case Else
                    .Fields(x) = d(x)
            End Select
        End With
    End Sub

    ''' <param name="Cuenta">Código de la cuenta a buscar</param>
    ''' <returns>Próxima inmov</returns>
    Public Function GetDatosAmort(ByVal Cuenta As String, ByVal Empresa As String, _
                                  ByVal Datosdir As String) As String
        ' Cuenta is "code TAB command". "FIRST" goes to the first record; otherwise the code is
        ' sought first. "-1" or "+1" then steps from it, "2" looks the item up by an accounting
        ' account through GetAmortActivo, and any other command stays on the sought record. Unless
        ' GetAmortActivo produced text, LoadFields returns the current record.
        Dim Datos() As String = Cuenta.Split(CChar(vbTab))
        Dim nsFile As New NSFiles.NSFile("", "", False)
        Dim nsPlanc As New NSFiles.NSFile("", "", False)
        Dim Resp As String = ""
        OpenTable(nsFile, Empresa, "INMO3", Datosdir)
        OpenTable(nsPlanc, Empresa, "PLANC", Datosdir)
        With nsFile
            If Datos(1) = "FIRST" Then
                .MoveFirst()
            Else
                .SeekKey(Datos(0))
                Select Case Datos(1)
                    Case "-1"
                        .MovePrevious()
                    Case "+1"
                        .MoveNext(True)
                    Case "2"
                        Resp = GetAmortActivo(nsFile, nsPlanc, Datos(0))
                End Select
            End If
        End With
        If Resp = "" Then
            Resp = LoadFields(nsFile, nsPlanc)
        End If
        nsFile.CloseDB()
        nsPlanc.CloseDB()
        Return Resp


    End Function
    Private Function GetAmortActivo(ByVal Amort As NSFiles.NSFile, ByVal Planc As NSFiles.NSFile, ByVal Cuenta As String) As String
        ' Finds items by one of their accounts, choosing the field from the account's prefix: "21"
        ' or "22" for the asset account, "28" for depreciation, "68" for expenses. One match
        ' returns its fields, none returns "NF", and several return "LIST" followed by TAB and
        ' "code description" for each.
        Dim Indice As String = ""
        If (Cuenta.StartsWith("21") Or Cuenta.StartsWith("22")) = True Then
            Indice = "Cuenta Activo"
        ElseIf Cuenta.StartsWith("28") = True Then
            Indice = "Cuenta Amortizacion"

        ElseIf Cuenta.StartsWith("68") = True Then
            Indice = "Cuenta Gastos"

        End If
        With Amort
            .Filter(Indice & " = " & Cuenta)
            .MoveFirst()
            If .RecordCount = 1 Then
                Return LoadFields(Amort, Planc)
            ElseIf .RecordCount = 0 Then
                Return "NF"
            Else
                Dim buffer As New Text.StringBuilder
                buffer.Append("LIST")
                While Not .EOF
                    buffer.Append(vbTab & .KField(1) & " " & .KField(2).Trim)
                    .MoveNext(True)
                End While
                Return buffer.ToString
            End If
        End With

    End Function

    Public Function LoadFields(ByVal amort As NSFiles.NSFile, ByVal planc As NSFiles.NSFile) As String
        ' Returns the fields of the current record, each preceded by a tab, so the result starts
        ' with a tab; with no current record it is "". Fields 6, 8, 9 and 10 are followed by "|"
        ' and their PLANC description, which is empty when not found. Field 50 is reported only as
        ' "SCAN2" or "", depending on whether it holds text.
        Dim Buf As New Text.StringBuilder
        With amort
            If .BookMark > 0 Then
                For i As Integer = 1 To .FieldCount
                    Select Case i
                        Case 6, 8, 9, 10
                            planc.SeekKey(.Fields(i))
                            If planc.BookMark > 0 Then
                                Buf.Append(vbTab & .Fields(i) & "|" & planc.KField(2))
                            Else
                                Buf.Append(vbTab & .Fields(i) & "|")
                            End If
                        Case 50
                            Buf.Append(vbTab & If(.Fields(i).Trim.Length > 0, "SCAN2", ""))

                        Case Else
                            Buf.Append(vbTab & .Fields(i))
                    End Select
                Next
            End If
        End With
        Return Buf.ToString
    End Function
    Public Function BORRARELEMENTO(ByVal Elemento As String, ByVal Empresa As String, datosdir As String) As String

        ' Deletes the INMO3 record with the given code. A code that is not found still returns
        ' "OK", and errors come back as the exception message.
        Try
            Dim nsFile As New NSFiles.NSFile("", "", False)
            OpenTable(nsFile, Empresa, "INMO3", datosdir)
            nsFile.SeekKey(Elemento)
            If nsFile.BookMark > 0 Then

                nsFile.Delete(nsFile.BookMark)
            End If
            nsFile.CloseDB()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "OK"
    End Function

    Public Function GRABAAMORTCONFIG(ByVal Values As String, _
                                      ByVal Empresa As String, _
                                      ByVal DatosDir As String, _
                                      ByVal ConfigDir As String) As String
        ' Saves the depreciation settings from a TAB-separated list. When Datos(0) is "false",
        ' they are stored per company in DatosDir as "amort" plus COMUN plus ".nsf", and
        ' ConfiguracionAmortizacion is set to "1". Otherwise they go to amort.nsf in ConfigDir,
        ' with "0". The ConfigAmortX structure is written in binary with FilePut, and the code
        ' length is saved beside it.
        Dim DirDatos As String = ""
        Dim Datos() As String = Values.Split(CChar(vbTab))
        If Datos(0) = "false" Then
            GlobalConfig("ConfiguracionAmortizacion", ConfigDir) = "1"
            DirDatos = DatosDir & "amort" & GetComun(Empresa, DatosDir) & ".nsf"
        Else
            GlobalConfig("ConfiguracionAmortizacion", ConfigDir) = "0"
            DirDatos = ConfigDir & "amort.nsf"
        End If
        GlobalConfig("TipoElementoPorEmpresa", ConfigDir) = CStr(IIf(Datos(11) = "false", "0", "1"))

        Dim Config As New ConfigAmortX
        ' Only "false" gives 0; any other text, including "true", gives 1. CByte throws on the
        ' other values unless each is a number from 0 to 255.
        Config.CodigoAutomatico = CByte(IIf(Datos(1) = "false", 0, 1))
        Config.SumaAnterior = CByte(Datos(2))
        Config.Contabilizar = CByte(Datos(3))
        Config.CuentaActivo = CByte(Datos(4))
        Config.DatosCuentaActivo = Datos(5)
        Config.CuentaAmortizacion = CByte(Datos(6))
        Config.DatosCuentaAmortizacion = Datos(7)
        Config.CuentaGastos = CByte(Datos(8))
        Config.DatosCuentaGastos = Datos(9)
        Config.DigitosSubtotal = CByte(Datos(10))
        Dim nFile As Integer
        nFile = FreeFile()
        FileOpen(nFile, DirDatos, OpenMode.Binary)
        FilePut(nFile, Config)
        FileClose(nFile)

        Dim CantDigits As Integer
        ' The code length must be 8 to 10, so a missing, non-numeric or out-of-range value becomes
        ' 10. It is written as text to a file of the same name with the extension
        ' ".CantDigitosCodigo".
        If Datos.GetUpperBound(0) < 12 OrElse _
            Not Integer.TryParse(Datos(12), CantDigits) OrElse CantDigits < 8 OrElse CantDigits > 10 Then
            CantDigits = 10
        End If
        File.WriteAllText(Path.ChangeExtension(DirDatos, ".CantDigitosCodigo"), CStr(CantDigits))
        Return ""
    End Function
    ''' <summary>
    ''' Calcula el valor máximo que puede coger una cuenta por contabilizar
    ''' </summary>
    Public Function GetMaxAux(ByVal TemAux As String) As Integer
        ' AUX holds a digit, a digit and a two-digit number, and the result is the largest of the
        ' three: "4507" gives 7 and "5610" gives 10. A part that does not compare above zero as
        ' text is skipped, so a blank AUX gives 0. A CInt failure gives 10.
        Try
            Dim aTem(2) As Integer
            If Left(TemAux, 1) > "0" Then aTem(0) = CInt(Left(TemAux, 1))
            If Mid(TemAux, 2, 1) > "0" Then aTem(1) = CInt(Mid(TemAux, 2, 1))
            If Mid(TemAux, 3, 2) > " 0" Then aTem(2) = CInt(Mid(TemAux, 3, 2))

            For i As Integer = 0 To 2
                If GetMaxAux < aTem(i) Then GetMaxAux = aTem(i)
            Next
            Return GetMaxAux
        Catch ex As Exception
        End Try
        Return 10
    End Function
    ''' <summary>
    ''' Turns a period number into its name, using the numbering of the ledger totals: 0 opening, 1
    ''' to 12 months, 13 and 14 the closing periods. Any other value gives "".
    ''' </summary>
    Public Function MES(ByVal MesVal As Integer) As String
        MES = ""
        Select Case MesVal
            Case 0
                MES = "Apertura"
            Case 1
                MES = "Enero"
            Case 2
                MES = "Febrero"
            Case 3
                MES = "Marzo"
            Case 4
                MES = "Abril"
            Case 5
                MES = "Mayo"
            Case 6
                MES = "Junio"
            Case 7
                MES = "Julio"
            Case 8
                MES = "Agosto"
            Case 9
                MES = "Septiembre"
            Case 10
                MES = "Octubre"
            Case 11
                MES = "Noviembre"
            Case 12
                MES = "Diciembre"
            Case 13
                MES = "Regularización"
            Case 14
                MES = "Cierre"
        End Select
    End Function

    ''' <summary>
    ''' Name, type and byte length of one header field, as AddTipo builds it.
    ''' </summary>
    Public Class TypeCtrl
        Public Name As String
        Public Tipo As NSVars
        Public Longitud As Integer
    End Class

    Public Structure XHeader
        Public Incluir As Boolean
        Public TipoCabecera As Integer
        Public Fuente As String
        Public TamañoFuente As Integer
        Public Color As String
        Public Align As String
    End Structure

    ''' <summary>
    ''' Offset is the 1-based byte position of a header field in the company file, or 0 for keys
    ''' kept in the key=value section. Length is the field's size in bytes. GetTotal and PutTotal
    ''' compare Type with NSVars values.
    ''' </summary>
    Public Class TOffsets
        Public Offset As Integer
        Public Length As Integer
        Public Type As Integer
    End Class
  
    ''' <summary>
    ''' Maps a key name, compared in upper case, to its place in the fixed header. A name not listed
    ''' keeps Offset 0 and is stored as a text line by PUT_TOTAL and GET_TOTAL. Some entries cover
    ''' the same bytes. NIVEL spans bytes 26 to 30, and NIVEL1 to NIVEL5 are its single characters,
    ''' so if NIVEL holds "12345", NIVEL3 reads "3". AUX and AUX1 to AUX3 share bytes in the same
    ''' way, and DOC is another name for DOCUMENTO.
    ''' </summary>
    Public Function GetTvalues(ByVal Desc As String) As TOffsets
        Dim Resp As New TOffsets
        Select Case UCase(Desc)
            Case "COMUN"
                Resp.Offset = 1
                Resp.Length = 2
                Resp.Type = 8

            Case "ANALITICA"
                Resp.Offset = 3
                Resp.Length = 1
                Resp.Type = 9

            Case "CANAL"
                Resp.Offset = 4
                Resp.Length = 1
                Resp.Type = 9

            Case "ACREEDORPRESU"
                Resp.Offset = 5
                Resp.Length = 1
                Resp.Type = 9

            Case "EFECTOS1"
                Resp.Offset = 6
                Resp.Length = 20
                Resp.Type = 0

            Case "NIVEL"
                Resp.Offset = 26

                Resp.Length = 5
                Resp.Type = 0

            Case "AUX"
                Resp.Offset = 31
                Resp.Length = 4
                Resp.Type = 0

            Case "IVAIGIC"
                Resp.Offset = 35
                Resp.Length = 1
                Resp.Type = 0

            Case "CONTADORANALITICA"
                Resp.Offset = 36
                Resp.Length = 6
                Resp.Type = 0

            Case "APUNTES"
                Resp.Offset = 42
                Resp.Length = 4
                Resp.Type = 2

            Case "PAGINAS"
                Resp.Offset = 46
                Resp.Length = 4
                Resp.Type = 2

            Case "CARGOSA"
                Resp.Offset = 50
                Resp.Length = 8
                Resp.Type = 3

            Case "ABONOSA"
                Resp.Offset = 58
                Resp.Length = 8
                Resp.Type = 3

            Case "CARGOSD"
                Resp.Offset = 66
                Resp.Length = 8
                Resp.Type = 3

            Case "ABONOSD"
                Resp.Offset = 74
                Resp.Length = 8
                Resp.Type = 3

            Case "BORRADOR"
                Resp.Offset = 82
                Resp.Length = 1
                Resp.Type = 0

            Case "CANALACTIVO"
                Resp.Offset = 83
                Resp.Length = 3
                Resp.Type = 0

            Case "LINEAS"
                Resp.Offset = 86
                Resp.Length = 2
                Resp.Type = 0

            Case "COMPRIMIDO"
                Resp.Offset = 88
                Resp.Length = 2
                Resp.Type = 0

            Case "MES"
                Resp.Offset = 90
                Resp.Length = 2
                Resp.Type = 8

            Case "AÑO"
                Resp.Offset = 92
                Resp.Length = 2
                Resp.Type = 8

            Case "CLAVE4"
                Resp.Offset = 94
                Resp.Length = 1
                Resp.Type = 0

            Case "CHECK"
                Resp.Offset = 95
                Resp.Length = 1
                Resp.Type = 0

            Case "PASSWORD1"
                Resp.Offset = 96
                Resp.Length = 4
                Resp.Type = 21

            Case "PASSWORD2"
                Resp.Offset = 100
                Resp.Length = 4
                Resp.Type = 21

            Case "AUTOMATICO"
                Resp.Offset = 104
                Resp.Length = 1
                Resp.Type = 0

            Case "AVISOS"
                Resp.Offset = 105
                Resp.Length = 1
                Resp.Type = 0

            Case "ACTUALIZADO"
                Resp.Offset = 106
                Resp.Length = 1
                Resp.Type = 0

            Case "EFECTOS2"
                Resp.Offset = 107
                Resp.Length = 20
                Resp.Type = 0

            Case "DOCUMENTO", "DOC"
                Resp.Offset = 127
                Resp.Length = 6
                Resp.Type = 0

            Case "MONTH_CHECK"
                Resp.Offset = 133
                Resp.Length = 1
                Resp.Type = 9

            Case "CUENTACANAL"
                Resp.Offset = 134
                Resp.Length = 7
                Resp.Type = 0

            Case "FECHALIMITE"
                Resp.Offset = 141
                Resp.Length = 6
                Resp.Type = 5

            Case "PRESUPUESTOANALITICO"
                Resp.Offset = 147
                Resp.Length = 1
                Resp.Type = 9

            Case "MOSTRAREMPRESAS"
                Resp.Offset = 148
                Resp.Length = 1
                Resp.Type = 9


            Case "MINUTOSDESDEULTIMACOPIA"
                Resp.Offset = 149
                Resp.Length = 2
                Resp.Type = 4

            Case "CARTERAULTIMAPENULTIMA"
                Resp.Offset = 151
                Resp.Length = 1
                Resp.Type = 9

            Case "CANALALFA"
                Resp.Offset = 152
                Resp.Length = 1
                Resp.Type = 9

            Case "REFERENCIA"
                Resp.Offset = 153
                Resp.Length = 1
                Resp.Type = 9

            Case "CONTADOR1"
                Resp.Offset = 154
                Resp.Length = 4
                Resp.Type = 4

            Case "CONTADOR2"
                Resp.Offset = 158
                Resp.Length = 4
                Resp.Type = 4

            Case "CONTADOR3"
                Resp.Offset = 162
                Resp.Length = 4
                Resp.Type = 4

            Case "CONCEPTOSPOREMPRESA"
                Resp.Offset = 166
                Resp.Length = 1
                Resp.Type = 0

            Case "PORTU"
                Resp.Offset = 167
                Resp.Length = 1
                Resp.Type = 0

            Case "CANALPOREMPRESA"
                Resp.Offset = 168
                Resp.Length = 1
                Resp.Type = 0

            Case "NULL3"
                Resp.Offset = 169
                Resp.Length = 4
                Resp.Type = 0

            Case "ARCHIVOMONEDABASE"
                Resp.Offset = 173
                Resp.Length = 1
                Resp.Type = 9 'Byte

            Case "NUEVAAMORT"
                Resp.Offset = 174
                Resp.Length = 1
                Resp.Type = 9 'Byte

            Case "NUM_DIARIO"
                Resp.Offset = 175
                Resp.Length = 1
                Resp.Type = 9 'Byte

            Case "DIAROIO_COLOR"
                Resp.Offset = 176
                Resp.Length = 1
                Resp.Type = 9 'Byte

            Case "VERSION"
                Resp.Offset = 177
                Resp.Length = 4
                Resp.Type = 2 'Single

            Case "APERTURA"
                Resp.Offset = 181
                Resp.Length = 2
                Resp.Type = 8

            Case "TABLAS"
                Resp.Offset = 183
                Resp.Length = 40
                Resp.Type = 0 'String

            Case "SHOWCENTRO"
                Resp.Offset = 223
                Resp.Length = 1
                Resp.Type = 0 'String

            Case "CENTRODECOSTOS"
                Resp.Offset = 224
                Resp.Length = 35
                Resp.Type = 0 'String

            Case "CRITERIODECAJA"
                Resp.Offset = 259
                Resp.Length = 1
                Resp.Type = 0

            Case "NULL4"
                Resp.Offset = 260
                Resp.Length = 253
                Resp.Type = 0

            Case "DIRECCION"
                Resp.Offset = 513
                Resp.Length = 35
                Resp.Type = 0 'String

            Case "CP"
                Resp.Offset = 548
                Resp.Length = 5
                Resp.Type = 0 'String

            Case "POBLACION"
                Resp.Offset = 553
                Resp.Length = 30
                Resp.Type = 0 'String

            Case "PROVINCIA"
                Resp.Offset = 583
                Resp.Length = 30
                Resp.Type = 0 'String

            Case "CAPITAL_SOCIAL"
                Resp.Offset = 613
                Resp.Length = 8
                Resp.Type = 3

            Case "NIF"
                Resp.Offset = 621
                Resp.Length = 15
                Resp.Type = 0 'String

            Case "REF"
                Resp.Offset = 636
                Resp.Length = 10
                Resp.Type = 0 'String

            Case "IVA1"
                Resp.Offset = 646
                Resp.Length = 20
                Resp.Type = 0 'String

            Case "IVA2"
                Resp.Offset = 666
                Resp.Length = 20
                Resp.Type = 0 'String

            Case "IVA3"
                Resp.Offset = 686
                Resp.Length = 20
                Resp.Type = 0 'String

            Case "IVA4"
                Resp.Offset = 706
                Resp.Length = 20
                Resp.Type = 0 'String

            Case "IVA5"
                Resp.Offset = 726
                Resp.Length = 20
                Resp.Type = 0 'String

            Case "IVA6"
                Resp.Offset = 746
                Resp.Length = 20
                Resp.Type = 0

            Case "NIVEL1"
                Resp.Offset = 26
                Resp.Length = 1
                Resp.Type = 0

            Case "NIVEL2"
                Resp.Offset = 27
                Resp.Length = 1
                Resp.Type = 0

            Case "NIVEL3"
                Resp.Offset = 28
                Resp.Length = 1
                Resp.Type = 0

            Case "NIVEL4"
                Resp.Offset = 29
                Resp.Length = 1
                Resp.Type = 0

            Case "NIVEL5"
                Resp.Offset = 30
                Resp.Length = 1
                Resp.Type = 0

            Case "AUX1"
                Resp.Offset = 31
                Resp.Length = 1
                Resp.Type = 0

            Case "AUX2"
                Resp.Offset = 32
                Resp.Length = 1
                Resp.Type = 0

            Case "AUX3"
                Resp.Offset = 33
                Resp.Length = 2
                Resp.Type = 0

            Case "RecalcularPresupuesto"
                Resp.Offset = 171
                Resp.Length = 1
                Resp.Type = 0

        End Select
        Return Resp
    End Function
End Module
