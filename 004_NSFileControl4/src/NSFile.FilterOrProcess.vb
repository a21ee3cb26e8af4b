' Turns a textual filter such as "FIELD >= value" or "FIELD LIKE pattern" into a list of matching
' record numbers. FilterOrProcess first calls FilterGetCondition to split the text into a field
' number, a condition code and a key, and then converts the key to the field's type. It then
' either walks the field's index with search_generic, get_next and GET_previous, scans every
' REGLEN-sized record of DataFStream, or hands off to DoSearch and DoSearchMem. The shared ErroIdx
' and NREG values steer the index walks, so those calls must run in the order shown. Helpers fold
' case (and accents when SinAccentos is set) so stored and searched text compare alike, and
' MergeNNregs joins two record lists without repeats.
Imports System.IO
Imports System.Text

Partial Public Class NSFile


#Region "Private Variables"
    'structures needed to read and write in .ns4 files with plain text
    'for searches and sorts
    'filter temp variables
    '************         END OF STREAMS ZONE
#End Region
    'Converte a string numa data ou numero e devolve referência a proocurar
    Private Sub FilterGetCondition(ByVal Parametros As String, ByRef KeyField As Integer, ByRef Condition As Integer, ByRef KeyValue As String)
        ' Parses the filter text into three ByRef results: KeyField from GetFieldNo on the text
        ' left of the operator, KeyValue from the text right of it, and Condition as a code (1 >=,
        ' 2 <=, 3 =, 4 >, 5 <, 6 wildcard, 7 not equal, 8 equality on an Absolute numeric field).
        ' When no operator is found, none of the three is assigned, so they keep the caller's
        ' values.
        Dim A As Integer

        ' LIKE is tested first and the two-character operators before the single ones, because
        ' ">", "<" and "=" also appear inside ">=", "<=" and "<>"; testing a single character
        ' earlier would misread those.
        If InStr(Parametros, "LIKE") > 0 Then
            Condition = 6    '  "*" como self.Parent.m_CompleteSearchChar
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "LIKE") - 1)))
            ' The value starts four characters after the position of LIKE, just past the keyword.
            ' For "NAME LIKE AB*" the field is "NAME" and the value is the trimmed "AB*", then
            ' passed through VariosIdx.CleanApostrofes.
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "LIKE") + 4)))
        ElseIf InStr(Parametros, "=>") > 0 Or InStr(Parametros, ">=") > 0 Then
            Condition = 1
            ' A is the position returned by VariosIdx.FirstPos. The field name is the trimmed text
            ' ending two characters before A, and the value starts at A + 2, past the two
            ' characters at A and A + 1.
            A = VariosIdx.FirstPos(Parametros, "=", ">")
            KeyField = GetFieldNo(Trim(Left(Parametros, A - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, A + 2)))
        ElseIf InStr(Parametros, "=<") > 0 Or InStr(Parametros, "<=") > 0 Then
            Condition = 2
            A = VariosIdx.FirstPos(Parametros, "=", "<")
            KeyField = GetFieldNo(Trim(Left(Parametros, A - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, A + 2)))
        ElseIf InStr(Parametros, "=") > 0 Then
            Condition = 3
            ' For "CODE = 12" the field is "CODE" and the value is "12" once trimmed.
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "=") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "=") + 1)))
            ' A "*" turns equality into a wildcard search only when it ends the text or follows
            ' the "=" directly. A star anywhere else stays part of an exact match. A "?" stands
            ' for any one character, as in "CUENTA =400???????".
            If InStr(Parametros, "*") > 0 Then
                If Right(Parametros, 1) = "*" Or InStr(Parametros, "=*") > 0 Or InStr(Parametros, "= *") > 0 Then
                    Condition = 6    '  "*"
                End If
            ElseIf InStr(KeyValue, "?") > 0 Then
                Condition = 6
            ElseIf Absolute Then
                Select Case D(KeyField)
                    Case 1, 2, 3, 4, 6     '5 e 7 não gravam em absoluto
                        Condition = 8      '=< ASCII
                    Case 80 To 85
                        If Absolute Then Condition = 8
                End Select
            End If
        ElseIf InStr(Parametros, "<>") > 0 Or InStr(Parametros, "><") > 0 Then
            ' Either spelling, "<>" or "><", gives condition 7; FirstPos locates it and the same
            ' two-character slicing as for >= applies.
            Condition = 7
            A = VariosIdx.FirstPos(Parametros, ">", "<")
            KeyField = GetFieldNo(Trim(Left(Parametros, A - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, A + 2)))
        ElseIf InStr(Parametros, ">") > 0 Then
            Condition = 4
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, ">") - 1)))

            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, ">") + 1)))
        ElseIf InStr(Parametros, "<") > 0 Then
            Condition = 5
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "<") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "<") + 1)))
        End If
        ' A negative KeyField leaves the value untouched and skips the type step; FilterOrProcess
        ' treats that case as a search across all fields when the condition is a wildcard.
        If KeyField < 0 Then Exit Sub
        Select Case D(KeyField)
            Case 1, 2, 3, 4, 6, 80 To 85
            Case 5
                ' For date fields (type 5) the key is converted by CorFecha, which is the form the
                ' equality search later encodes byte for byte.
                KeyValue = CorFecha(KeyValue)
            Case 65, 62

            Case Else
                ' Other text fields get the key forced to the field width CC: with CC = 5, "AB"
                ' becomes "AB   " and "ABCDEFG" becomes "ABCDE". Field 0 and wildcard patterns are
                ' left as typed, so a pattern is never cut.
                If KeyField <> 0 And Condition <> 6 Then KeyValue = KeyValue.PadRight(CC(KeyField)).Substring(0, CC(KeyField))
        End Select
    End Sub
    'Compares all with file - Variable length
    '   Use SearchRegsB for .NS fixed length (RB) format
    Private Function SearchRegs(ByVal NNregs As ArrayList, ByVal Field As Integer, ByVal Value As String) As ArrayList
        'number of existing records
        Dim NrReg As Integer = CInt(DataFStream.Length / REGLEN)
        ' The record count is the stream length divided by REGLEN, rounded by CInt. Records are
        ' numbered from 1, and every record whose field text equals Value exactly is appended to
        ' the list passed in, which is also returned.
        Dim A As Integer

        For A = 1 To NrReg
            If GetField(A, Field, True) = Value Then NNregs.Add(A)
        Next A
        Return NNregs
    End Function
    'Compares all with file - fast binary for fixed length (RB)
    Private Function SearchRegsB(ByVal NNregs As ArrayList, ByVal Field As Integer, ByVal Value As String) As ArrayList
        ' Value is encoded as given, while each stored field goes through ToUpper, so Value must
        ' already be in uppercase, accent-folded form to match. SequenceEqual also needs both byte
        ' arrays to have the same length.
        Dim BValue() As Byte = Encod.GetBytes(Value)
        Dim NrReg As Integer = CInt(DataFStream.Length / REGLEN)
        Dim A As Integer

        For A = 1 To NrReg
            If BValue.SequenceEqual(ToUpper(GetBinaryData(A, Field))) Then NNregs.Add(A)
        Next A
        Return NNregs
    End Function
    Private Function ToUpper(ByVal Txt As String) As Byte()
        ' Encodes the text with Encod and defers to the byte overload.
        Return ToUpper(Encod.GetBytes(Txt))
    End Function
    'Terá de ser a rotina mais chamada !!!
    Private Function ToUpper(B() As Byte) As Byte()
        ' Uppercases ASCII letters in place: bytes 97 to 122 drop by 32, so "a" (97) becomes "A"
        ' (65). The caller's array is changed, not copied. Any byte above 127 marks non-ASCII
        ' content, and only then is the whole buffer decoded, passed through QuitarAcentos and
        ' re-encoded into a new array.
        Dim Acento As Boolean = False

        For A As Integer = 0 To B.Length - 1
            Dim V As Byte = B(A)
            If V >= 97 AndAlso V <= 122 Then            '"a" a "z" 
                B(A) -= 32
            ElseIf V > 127 Then
                Acento = True
            End If
        Next
        If Acento Then
            Return Encod.GetBytes(QuitarAcentos(Encod.GetString(B)))
        Else
            Return B
        End If
    End Function
    Private Function QuitarAcentos(ByVal sender As String) As String
        ' With SinAccentos set, the text is uppercased and decomposed with FormKD, and combining
        ' marks are dropped: "é" becomes "E" plus an acute mark and comes out as "E". Without it
        ' only ToUpper runs, which follows the current culture.
        If SinAccentos Then
            sender = sender.ToUpper
            Dim output = New StringBuilder()

            ' FormKD also applies compatibility mappings, not only accent splitting, so the output
            ' can differ from the input by more than the removed marks.
            Dim Normalized = sender.Normalize(NormalizationForm.FormKD)
            For Each C As Char In Normalized
                Dim uc = Globalization.CharUnicodeInfo.GetUnicodeCategory(C)
                Select Case uc
                    ' Characters in these three mark categories are skipped; all other characters
                    ' are kept in order.
                    Case Globalization.UnicodeCategory.NonSpacingMark, _
                         Globalization.UnicodeCategory.SpacingCombiningMark, _
                         Globalization.UnicodeCategory.EnclosingMark
                    Case Else
                        output.Append(C)
                End Select
            Next
            Return output.ToString
        Else
            Return sender.ToUpper
        End If

    End Function
    ''' <summary>
    ''' Evaluates one filter condition and either appends matching record numbers to NNregs or
    ''' replaces NNregs with a DoSearch result, then returns the list. Because appends go to the
    ''' list object passed in, the caller sees them too. Conditions other than 7 on a field with
    ''' m_IsPrimaryIndex above 0 take the index branch; everything else is scanned record by record
    ''' or delegated.
    ''' </summary>
    Private Function FilterOrProcess(ByVal Parametros As String, ByVal NNregs As ArrayList) As ArrayList
        Dim KeyField, Condition As Integer
        Dim ShowProgress As Boolean
        Dim ProgressStep As Integer
        Dim Found As Boolean
        Dim ShortValue As Short
        Dim IntValue As Integer
        Dim SingleValue As Single
        Dim DoubleValue As Double
        Dim DateValue As Date
        Dim UseIndex As Boolean = False
        Dim A As Integer
        Dim KeyValue As String = ""
        Dim Include As Boolean

        ' The key is converted once to the field's numeric or date type, so each record comparison
        ' below is typed. A key that doesn't parse as that type makes CShort, CSng, CInt, CDbl or
        ' CDate throw. Double keys are first rounded by RoundF for the field.
        FilterGetCondition(Parametros, KeyField, Condition, KeyValue)
        If KeyField <> -1 Then
            Select Case D(KeyField)
                Case 1
                    ShortValue = CShort(KeyValue)
                Case 2, 6
                    SingleValue = CSng(KeyValue)
                Case 4
                    IntValue = CInt(KeyValue)
                Case 3, 7, 80 To 85
                    DoubleValue = RoundF(CDbl(KeyValue), KeyField)
                Case 65
                    DateValue = CDate(KeyValue)
            End Select
        End If
        ' Progress is reported only above 2000 records, so the step (1% of the count) is at least
        ' 20 and R Mod ProgressStep never divides by zero. With 5000 records the step is 50, and
        ' Progress is raised with 1 through 100.
        If DataFStream.Length / REGLEN > 2000 Then
            ShowProgress = True
            ProgressStep = CInt(DataFStream.Length / REGLEN * 0.01)
        End If
        ' A wildcard condition uses the index only when the pattern contains "*" without starting
        ' and ending with one, or when it starts with "?". So "*AB*" and "A?C" fall back to the
        ' non-index path, while "AB*" and "?BC" use the index.
        If KeyField > 0 Then
            If m_IsPrimaryIndex(KeyField) > 0 Then
                UseIndex = True
                If Condition = 6 Then
                    If KeyValue.StartsWith("*") And KeyValue.EndsWith("*") Then
                        UseIndex = False
                    ElseIf Not KeyValue.StartsWith("?") AndAlso KeyValue.IndexOf("*") = -1 Then
                        UseIndex = False
                    End If
                End If
            End If
        End If

        If UseIndex And Condition <> 7 Then
            Select Case Condition
                Case 1
                    ' Greater-or-equal: search_generic positions at the key. Error 12 steps to the
                    ' next entry, 15 and 16 stop the walk, and any other code is cleared. The loop
                    ' then adds entries forward until get_next sets ErroIdx nonzero, and ErroIdx
                    ' is cleared at the end.
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(KeyValue))
                    Select Case ErroIdx
                        Case 12
                            NREG = get_next(Nothing, Nothing)
                        Case 15, 16
                        Case Else
                            ErroIdx = 0
                    End Select
                    If NREG = 0 Then NREG = get_next(Nothing, Nothing)
                    Do While ErroIdx = 0
                        FilterCount1 = 1
                        NNregs.Add(NREG)
                        NREG = get_next(Nothing, Nothing)
                    Loop
                    ErroIdx = 0
                Case 2
                    ' Less-or-equal searches with VariosIdx.UpOne of the key and walks backwards
                    ' with GET_previous. Codes 0, 13 and 16 are kept, so 13 and 16 yield no
                    ' records; any other code is cleared so the walk starts.
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(VariosIdx.UpOne(KeyValue)))
                    Select Case ErroIdx
                        Case 0, 13, 16
                        Case Else
                            ErroIdx = 0
                    End Select
                    Do While ErroIdx = 0
                        NNregs.Add(NREG)
                        NREG = GET_previous()
                    Loop
                    ErroIdx = 0
                Case 3
                    ' Equality pads the key to index_size for the lookup and, if CheckKey rejects
                    ' the entry found, searches once more with the same key. Unless ErroIdx is 16,
                    ' a first entry whose uppercased field differs from the key is skipped.
                    ' Entries are then added while get_next, given the key bytes, returns a
                    ' positive record and AddRegs accepts it.
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(KeyValue.PadRight(index_size(m_IsPrimaryIndex(KeyField)))))
                    Dim KeyBytes() As Byte = Encod.GetBytes(KeyValue)
                    If ErroIdx = 0 Then
                        If Not CheckKey(KeyBytes, NREG, m_IsPrimaryIndex(KeyField)) Then NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(KeyValue.PadRight(index_size(m_IsPrimaryIndex(KeyField)))))
                    End If
                    If ErroIdx <> 16 Then
                        If GetField(NREG, KeyField, False).ToUpper <> KeyValue Then NREG = get_next(KeyBytes, Nothing)
                        Do While NREG > 0
                            If Not AddRegs(NNregs, NREG) Then Exit Do
                            NREG = get_next(KeyBytes, Nothing)
                        Loop
                    End If
                Case 4
                    ' Strict greater: entries are skipped until one whose accent-folded field is
                    ' above the key. After that, every further entry is added untested until
                    ' get_next sets an error. Codes 15 and 16 end the case with nothing added.
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(KeyValue))
                    Select Case ErroIdx
                        Case 15, 16
                        Case Else
                            ErroIdx = 0
                            Do While ErroIdx = 0
                                If Not Found Then
                                    If QuitarAcentos(GetField(NREG, KeyField, False)) > KeyValue Then
                                        Found = True
                                        NNregs.Add(NREG)
                                    End If
                                Else
                                    NNregs.Add(NREG)
                                End If
                                NREG = get_next(Nothing, Nothing)
                            Loop
                    End Select
                    ErroIdx = 0
                Case 5
                    ' Strict less mirrors this backwards with GET_previous; codes 13 and 16 leave
                    ' ErroIdx nonzero, so nothing is added.
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(KeyValue))
                    Select Case ErroIdx
                        Case 0, 13, 16
                        Case Else
                            ErroIdx = 0
                    End Select
                    Do While ErroIdx = 0
                        If Not Found Then
                            If QuitarAcentos(GetField(NREG, KeyField, False)) < KeyValue Then
                                Found = True
                                NNregs.Add(NREG)
                            End If
                        Else
                            NNregs.Add(NREG)
                        End If
                        NREG = GET_previous()
                    Loop
                    ErroIdx = 0
                Case 6
                    ' The key from VariosIdx.CleanCondition2 is padded to E(KeyField) before
                    ' searching. If the search fails, a blank key clears the error and starts from
                    ' the first entry, and landing on a record that matches the pattern also
                    ' clears it.
                    Dim SearchKey As String = VariosIdx.CleanCondition2(KeyValue)
                    If UseIndex Then
                        If SearchKey.Length < E(KeyField) Then SearchKey = SearchKey.PadRight(E(KeyField))
                    End If
                    NREG = search_generic(m_IsPrimaryIndex(KeyField), Encod.GetBytes(SearchKey))
                    If ErroIdx <> 0 Then
                        If SearchKey.Trim = "" Then
                            ErroIdx = 0
                            If NREG = 0 Then NREG = get_next(Nothing, Nothing)
                        End If
                        If GetField(NREG, KeyField, True) Like KeyValue Then ErroIdx = 0
                    End If
                    ' If the landing entry doesn't match, one step forward is taken. The loop then
                    ' adds entries while they match with Like, ending at the first one that
                    ' doesn't or when AddRegs returns False, so only one contiguous run of the
                    ' index is collected.
                    If Not (GetField(NREG, KeyField, True) Like KeyValue) Then NREG = get_next(Nothing, Nothing)
                    Do While ErroIdx = 0
                        If GetField(NREG, KeyField, True) Like KeyValue Then
                            If Not AddRegs(NNregs, NREG) Then Exit Do
                            NREG = get_next(Nothing, Nothing)
                        Else
                            Exit Do
                        End If
                    Loop
            End Select
        Else
            Select Case Condition
                Case 1
                    ' Sequential scans read every record with the typed getter for its field type.
                    ' Type 62 fields are never included by range conditions, and any other type
                    ' compares the field text as a string.
                    Dim NrReg As Integer = CInt(DataFStream.Length / REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = False
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) >= ShortValue Then Include = True
                            Case 2, 6
                                If GetSingle(R, KeyField) >= SingleValue Then Include = True
                            ' Cases 1, 2 and 4 count records with CInt(Length / REGLEN), which
                            ' rounds, while the later cases use Length \ REGLEN, which truncates.
                            ' They agree for a whole number of records, but a 260-byte stream with
                            ' REGLEN 100 gives 3 and 2.
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) >= DoubleValue Then Include = True
                            Case 4
                                If GetInteger(R, KeyField) >= IntValue Then Include = True
                            Case 62
                            Case 65
                                If GetDateTime(R, KeyField) >= DateValue Then Include = True
                            Case Else
                                ' Compares the raw field text against the key, which
                                ' FilterGetCondition has already padded or cut to the field width.
                                If GetField(R, KeyField, False) >= KeyValue Then Include = True
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(CInt(R / ProgressStep))
                        End If
                    Next
                Case 2
                    Dim NrReg As Integer = CInt(DataFStream.Length / REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = False
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) <= ShortValue Then Include = True
                            Case 2, 6
                                If GetSingle(R, KeyField) <= SingleValue Then Include = True
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) <= DoubleValue Then Include = True
                            Case 4
                                If GetInteger(R, KeyField) <= IntValue Then Include = True
                            Case 65
                                If GetDateTime(R, KeyField) <= DateValue Then Include = True
                            Case 62
                            Case Else
                                If GetField(R, KeyField, False) <= KeyValue Then Include = True
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(CInt(R / ProgressStep))
                        End If
                    Next
                Case 3
                    Select Case D(KeyField)
                        Case 1, 2, 3, 4, 6, 7, 80 To 85
                            ' Equality without the index goes to DoSearch with the key converted
                            ' by CorrectType; numeric types pass False as the last argument and
                            ' text passes True.
                            NNregs = DoSearch(KeyField, CorrectType(KeyField, KeyValue, True), NNregs, False)
                        Case 5
                            ' CorFecha above has already packed the date.
                            NNregs = DoSearch(KeyField, Encod.GetBytes(KeyValue), NNregs, True)
                        Case Else
                            NNregs = DoSearch(KeyField, CorrectType(KeyField, KeyValue, True), NNregs, True)
                    End Select
                Case 4
                    Dim NrReg As Integer = CInt(DataFStream.Length / REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = False
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) > ShortValue Then Include = True
                            Case 2, 6
                                If GetSingle(R, KeyField) > SingleValue Then Include = True
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) > DoubleValue Then Include = True
                            Case 4
                                If GetInteger(R, KeyField) > IntValue Then Include = True
                            Case 65
                                If GetDateTime(R, KeyField) > DateValue Then Include = True
                            Case 62
                            Case Else
                                If GetField(R, KeyField, False) > KeyValue Then Include = True
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(R \ ProgressStep)
                        End If
                    Next
                Case 5
                    Dim NrReg As Integer = CInt(DataFStream.Length \ REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = False
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) < ShortValue Then Include = True
                            Case 2, 6
                                If GetSingle(R, KeyField) < SingleValue Then Include = True
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) < DoubleValue Then Include = True
                            Case 4
                                If GetInteger(R, KeyField) < IntValue Then Include = True
                            Case 65
                                If GetDateTime(R, KeyField) < DateValue Then Include = True
                            Case 62
                            Case Else
                                If GetField(R, KeyField, False) < KeyValue Then Include = True
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(R \ ProgressStep)
                        End If
                    Next
                Case 6
                    ' KeyField -1 means no field was named. Field 0 is searched with DoSearch,
                    ' then every type 62 field is searched with DoSearchMem and merged in. NNregs2
                    ' accumulates across those fields, but MergeNNregs keeps each record once, so
                    ' re-merging earlier hits adds no repeats.
                    If KeyField = -1 Then
                        KeyField = 0
                        NNregs = DoSearch(KeyField, VariosIdx.CleanCondition(KeyValue), NNregs, True)
                        'call TRSrch for all trs fields not indexed
                        Dim NNregs2 As New ArrayList
                        For A = 1 To TP
                            If D(A) = 62 Then    'tr field
                                NNregs2 = DoSearchMem(A, VariosIdx.CleanCondition(KeyValue), NNregs2)
                                NNregs = MergeNNregs(NNregs, NNregs2)
                            End If
                        Next
                    ElseIf KeyField = 0 Then       ' serach on all (p)address
                        NNregs = DoSearch(KeyField, VariosIdx.CleanCondition(KeyValue), NNregs, True)
                    ElseIf D(KeyField) = 62 Then    ' tr field
                        ' Type 62 fields are searched by DoSearchMem rather than by reading the
                        ' file.
                        NNregs = DoSearchMem(KeyField, VariosIdx.CleanCondition(KeyValue), NNregs)
                    ElseIf KeyValue.Contains("?") Then
                        ' A pattern with "?" is matched against every record with Like, where "?"
                        ' is any one character and "*" any run of characters.
                        Dim NrReg As Integer = CInt(DataFStream.Length \ REGLEN)
                        For R As Integer = 1 To NrReg
                            Include = True
                            If GetField(R, KeyField, True) Like KeyValue Then NNregs.Add(R)
                            If ShowProgress Then
                                If R Mod ProgressStep = 0 Then RaiseEvent Progress(CInt(R / ProgressStep))
                            End If
                        Next
                    Else
                        ' Otherwise DoSearch with the cleaned key gives candidates, and each one
                        ' is kept only if its field, uppercased and trimmed, matches the full
                        ' pattern with Like.
                        NNregs = DoSearch(KeyField, VariosIdx.CleanCondition(KeyValue), NNregs, True)
                        Dim Filtered As New ArrayList
                        For Each Nreg As Integer In NNregs
                            If UCase(GetField(Nreg, KeyField, False)).Trim Like KeyValue Then Filtered.Add(Nreg)
                        Next
                        NNregs = Filtered
                    End If
                Case 7
                    ' The key and the field are compared trimmed. Records whose value equals the
                    ' key are left out, and all others are added.
                    KeyValue = Trim(KeyValue)
                    Dim NrReg As Integer = CInt(DataFStream.Length \ REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = True
                        ' Numeric and date types compare the typed key exactly, while Case Else
                        ' covers text and type 62 by trimmed string.
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) = ShortValue Then Include = False
                            Case 2, 6
                                If GetSingle(R, KeyField) = SingleValue Then Include = False
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) = DoubleValue Then Include = False
                            Case 4
                                If GetInteger(R, KeyField) = IntValue Then Include = False
                            Case 65
                                If GetDateTime(R, KeyField) = DateValue Then Include = False
                            Case Else
                                If GetField(R, KeyField, True).Trim = KeyValue Then Include = False
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(CInt(R / ProgressStep))
                        End If
                    Next
                Case 8
                    ' Condition 8 compares the typed key exactly. Types 3, 7 and 80 to 85 use the
                    ' key parsed afresh with CDbl rather than the RoundF value, and any other type
                    ' is never included.
                    Dim DoubleKey As Double = CDbl(Trim(KeyValue))
                    Dim NrReg As Integer = CInt(DataFStream.Length \ REGLEN)
                    For R As Integer = 1 To NrReg
                        Include = False
                        Select Case D(KeyField)
                            Case 1
                                If GetShort(R, KeyField) = ShortValue Then Include = True
                            Case 2, 6
                                If GetSingle(R, KeyField) = SingleValue Then Include = True
                            Case 4
                                If GetInteger(R, KeyField) = IntValue Then Include = True
                            Case 3, 7, 80 To 85
                                If GetDouble(R, KeyField) = DoubleKey Then Include = True
                        End Select
                        If Include Then NNregs.Add(R)
                        If ShowProgress Then
                            If R Mod ProgressStep = 0 Then RaiseEvent Progress(CInt(R / ProgressStep))
                        End If
                    Next
                Case 9
            End Select
        End If
        Return NNregs
    End Function

    ''Faz o Merge de duas listas não repetindo registos
    Private Function MergeNNregs(ByVal Nregs1 As ArrayList, ByVal Nregs2 As ArrayList) As ArrayList
        ' Builds the ascending union of two record lists, keeping a record found in both only
        ' once. Nregs2 is copied into a 1-based array with slot 0 unused and sorted with SortLong;
        ' Nregs1 is read as is and must already be ascending for the result to be ordered. For
        ' Nregs1 {2, 5, 9} and Nregs2 {5, 3, 12}, the sorted array holds 3, 5, 12 and the result
        ' is 2, 3, 5, 9, 12.
        Dim NQs As New NQSort
        Dim C, Nreg As Integer
        Dim NRegsArray(Nregs2.Count) As Integer
        Dim Resultado As New ArrayList

        For Each Nreg In Nregs2
            C += 1
            NRegsArray(C) = Nreg
        Next
        NRegsArray = NQs.SortLong(NRegsArray)

        C = 1
        For Each Nreg In Nregs1
            If C <= UBound(NRegsArray) Then
                ' C points at the smallest array value not yet output. A smaller list value goes
                ' out first, an equal one goes out once and C moves on, and a larger one first
                ' flushes every array value below it.
                If Nreg < NRegsArray(C) Then
                    Resultado.Add(Nreg)
                ElseIf Nreg = NRegsArray(C) Then
                    Resultado.Add(Nreg)
                    C += 1
                Else
                    ' The flush stops at the end of the array. After the list value is added, an
                    ' equal array value is skipped so it isn't added twice.
                    Do While NRegsArray(C) < Nreg
                        Resultado.Add(NRegsArray(C))
                        C += 1
                        If C > UBound(NRegsArray) Then Exit Do
                    Loop
                    Resultado.Add(Nreg)
                    If C <= UBound(NRegsArray) Then
                        If Nreg = NRegsArray(C) Then
                            C += 1
                        End If
                    End If
                End If
            Else
                ' Once the array is used up, the remaining list values are added directly.
                Resultado.Add(Nreg)
            End If
        Next
        ' Array values above the last list value are appended here. When Nregs2 is empty, UBound
        ' is 0 and nothing is added.
        Do While C <= UBound(NRegsArray)
            Resultado.Add(NRegsArray(C))
            C += 1
        Loop
        Return Resultado
    End Function

End Class
