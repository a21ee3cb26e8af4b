' Writes field values and whole records into a fixed-length random-access file, converts dates
' between text forms, and builds sorted key lists and paged index files from the records. Each Put
' method finds its byte position from the record number, REGLEN and the field offset O(Field).
' Each one retries the failing statement through its error handler. GetDatos reads every live
' record into a sorted array of keys, each suffixed with a sequence number. AddUp places keys into
' one page buffer per level and pushes the first key of each new page up to the parent level.
' AddLast then writes the pages still held in memory, and GetNodeLevels and GetDigitos size the
' tree and the numeric suffix.
Partial Public Class NSFile


    Private Const FOF_ALLOWUNDO As Integer = 64

    ''' <summary>
    ''' Chooses the conversion by input length and returns "ERROR" for unhandled lengths. For
    ''' "05/03/2024", year digit "2" (Asc 50) plus 17 gives "C", so the result is "C40305"; a
    ''' six-character input goes the other way, so "C40305" becomes "05/03/2024".
    ''' </summary>
    Private Function LFECHA(fh As String) As String
        Dim lfch As String = ""
        Select Case Len(fh)
            Case 10
                Select Case Mid(fh, 7, 2)
                    Case "19" : lfch = Right(fh, 2) & Mid(fh, 4, 2) & Mid(fh, 1, 2)
                    Case "20" : lfch = Chr(Asc(Mid(fh, 9, 1)) + 17) & Mid(fh, 10, 1) & Mid(fh, 4, 2) & Mid(fh, 1, 2)
                End Select
            ' Takes the two century digits from DateString, which has the form MM-dd-yyyy, so the
            ' current century fills the gap.
            Case 9 : lfch = Mid(fh, 4, 2) & "/" & Mid(fh, 1, 2) & "/" & Mid(DateString, 7, 2) & Mid(fh, 7, 2)
            Case 8 : lfch = Right(fh, 2) & Mid(fh, 4, 2) & Left(fh, 2)
            ' Handles a one-digit day: "5/03/24" becomes "240305" by padding the day with "0".
            Case 7 : lfch = Right(fh, 2) & Mid(fh, 3, 2) & "0" & Left(fh, 1)
            Case 6
                If Asc(Left(fh, 1)) > 64 Then
                    lfch = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/20" & Chr(Asc(Left(fh, 1)) - 17) & Mid(fh, 2, 1)
                Else
                    ' Unlettered years below 60 map to 20yy and the rest to 19yy; CInt raises if
                    ' the first two characters are not numeric.
                    Dim i As Integer = CInt(Left(fh, 2))
                    If i < 60 Then lfch = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/20" & Left(fh, 2) Else lfch = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/19" & Left(fh, 2)
                End If
            Case Else : lfch = "ERROR"
        End Select

        Return lfch
    End Function
    ''' <summary>
    ''' Produces the same compact form as LFECHA but decodes to a two-digit year. Date text of other
    ''' lengths is parsed with IsDate, reformatted as dd/MM/yy and passed back in through the
    ''' length-8 branch.
    ''' </summary>
    Private Function CFECHA(ByVal fh As String) As String
        Select Case Len(fh)
            Case 8
                ' This is a string comparison, so "24" < "60" selects the lettered form:
                ' "05/03/24" gives "C40305", while "05/03/75" gives "750305".
                If Right(fh, 2) < "60" Then
                    CFECHA = Chr(Asc(Mid(fh, 7, 1)) + 17) & Right(fh, 1) & Mid(fh, 4, 2) & Left(fh, 2)
                Else
                    CFECHA = Right(fh, 2) & Mid(fh, 4, 2) & Left(fh, 2)
                End If
            Case 6
                If InStr(fh, "/") > 0 Then
                    If IsDate(fh) Then
                        Dim f As Date = CDate(fh)
                        Dim W As String = Format(f, "dd/MM/yy")
                        CFECHA = CFECHA(W)
                    Else
                        CFECHA = "ERROR"
                    End If
                Else
                    ' A record whose first character is a null char gives the placeholder
                    ' "00/00/00" instead of being decoded.
                    If Asc(fh) = 0 Then
                        CFECHA = "00/00/00"
                    ElseIf Asc(Left(fh, 1)) > 64 Then
                        CFECHA = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/" & Chr(Asc(Left(fh, 1)) - 17) & Mid(fh, 2, 1)
                    Else
                        CFECHA = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/" & Left(fh, 2)
                    End If
                End If
            Case Else
                If IsDate(fh) Then
                    Dim f As Date = CDate(fh)
                    Dim W As String = Format(f, "dd/MM/yy")
                    CFECHA = CFECHA(W)
                Else
                    CFECHA = "ERROR"
                End If
        End Select
    End Function
    Private Sub ins()
        text = "I\" & FI & GetInsKeys(0)
        Fabsp()
        ' When Fabsp leaves Erro nonzero, error 50221 is raised with that code and the built text,
        ' and PutIns is not reached.
        If Erro <> 0 Then Err.Raise(50221, , "Error indexados: " & Str(Erro) & " insertando registro " & text) : Exit Sub
        PutIns(NREG)
    End Sub
    ''' <summary>
    ''' Position example: record 3 with REGLEN 100 and O(Field) 10 gives byte 211, because record
    ''' and file positions are 1-based.
    ''' </summary>
    Private Sub PutDouble(ByRef NNreg As Integer, ByRef Field As Integer, ByRef DCANT As Double)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        If Double.IsNaN(DCANT) Then DCANT = 0
        ' A value whose text contains an exponent is rounded to ClNum decimals; with ClNum 4,
        ' 1.5E-07 is stored as 0.
        If DCANT.ToString.Contains("E") Then DCANT = Math.Round(DCANT, ClNum)
        FilePut(FI, DCANT, POSITION)
        Exit Sub
Vuelta:
        ' V keeps counting across Resume retries within one call, so the error is raised again as
        ' 50224 only after more than 500 failures.
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    Private Sub PutDateTime(ByRef NNreg As Integer, ByRef Field As Integer, ByRef DDate As DateTime)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        FilePut(FI, DDate, POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    Private Sub PutField(ByRef NNreg As Integer, ByRef Field As Integer, ByRef Variable As String)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        ' LSet pads or cuts the text to the length already held in c(Field), so the buffer and the
        ' stored field keep the same width.
        c(Field) = LSet(Variable, Len(c(Field)))
        FilePut(FI, c(Field), POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    ''' <summary>
    ''' Writes every field of the record one after another from the record start, so the order of c
    ''' and D must match the field offsets.
    ''' </summary>
    Private Sub putit(ByRef NNreg As Integer)
        Dim POSITION As Integer, J As Integer
        Dim BYTECANT As Short
        Dim SINGLECANT As Single
        Dim DCant As Double
        Dim INTCant As Integer

        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1
        Seek(FI, POSITION)
        For J = 1 To TP
            ' D(J) picks the binary width of each field. A text value that fails CShort, CSng,
            ' CDbl or CInt goes to the handler, and Resume retries it until the 500 limit raises
            ' 50224.
            Select Case D(J)
                Case 1
                    BYTECANT = CShort(c(J))
                    FilePut(FI, BYTECANT)
                Case 2, 6
                    SINGLECANT = CSng(c(J))
                    FilePut(FI, SINGLECANT)
                Case 3, 7, 80 To 85
                    DCant = CDbl(c(J))
                    FilePut(FI, DCant)
                Case 4
                    INTCant = CInt(c(J))
                    FilePut(FI, INTCant)
                Case Else
                    FilePut(FI, c(J))
            End Select
        Next
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Sub
    Private Sub PutSingle(ByRef NNreg As Integer, ByRef Field As Integer, ByRef SCANT As Single)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        If Single.IsNaN(SCANT) Then SCANT = 0
        If SCANT.ToString.Contains("E") Then SCANT = Math.Round(SCANT, ClNum)
        FilePut(FI, SCANT, POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    Private Sub PutShort(ByRef NNreg As Integer, ByRef Field As Integer, ByRef ICANT As Short)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        FilePut(FI, ICANT, POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    Private Sub PutInteger(ByRef NNreg As Integer, ByRef Field As Integer, ByRef ICANT As Integer)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        FilePut(FI, ICANT, POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    Private Sub PutLong(ByRef NNreg As Integer, ByRef Field As Integer, ByRef LCANT As Long)
        Dim POSITION As Integer
        On Error GoTo Vuelta
        POSITION = (NNreg - 1) * REGLEN + 1 + O(Field)
        FilePut(FI, LCANT, POSITION)
        Exit Sub

Vuelta:
        Dim V As Integer
        V = V + 1
        If V > 500 Then Err.Raise(50224, , Err.Description)
        Resume
    End Sub
    ''' <summary>
    ''' Counts the indexes, from 1 up to 10, whose key segment lengths C3 add up to more than zero.
    ''' If index 3 sums to 0, the result is 2.
    ''' </summary>
    Private Function GetNumberOfIndexes() As Integer
        Dim KPI(10) As Integer
        Const MaxIndexes = 10
        Dim IJ As Integer, J As Integer
        GetNumberOfIndexes = MaxIndexes
        For IJ = 1 To MaxIndexes
            KPI(IJ) = 0
            For J = 1 To CMCLAVEN(IJ)
                KPI(IJ) += C3(IJ, J)
            Next
            If KPI(IJ) = 0 Then
                GetNumberOfIndexes = IJ - 1
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Skips records whose first field begins with "ANULADO". For each kept record it joins the
    ''' upper-cased key segments of index idx and adds a zero-padded counter, then sorts the keys.
    ''' </summary>
    Private Function GetDatos(ByVal idx As Integer) As String()
        Dim Nrecords As Integer = CInt(LOF(FI)) \ REGLEN
        Dim DigitCount As Integer = GetDigitos(Nrecords)
        Dim FillString As String = Left("0000000000", DigitCount)
        Const NumBytesToRead = 63000
        ' Sets the buffer size to the largest whole number of records within 63000 bytes; REGLEN
        ' 128 gives 492 records, or 62976 bytes.
        Dim MaxBytesToRead As Integer = NumBytesToRead \ REGLEN * REGLEN
        Dim ElementsInBuffer As Integer, J As Integer, Position As Integer, LenData As Integer
        Dim X As String, NumberOfElements As Integer
        Dim LOFFI As Integer = CInt(LOF(FI))
        Dim BytesReaded As Integer

        Seek(FI, 1)
        BytesReaded = 0
        Dim datos(Nrecords) As String
        Do
            If LOFFI - BytesReaded > MaxBytesToRead Then
            Else
                If LOFFI - BytesReaded = 0 Then Exit Do
                MaxBytesToRead = LOFFI - BytesReaded
            End If
            X = Space(MaxBytesToRead)
            FileGet(FI, X, BytesReaded + 1)
            BytesReaded += MaxBytesToRead
            ElementsInBuffer = MaxBytesToRead \ REGLEN
            For J = 0 To ElementsInBuffer - 1
                Position = J * REGLEN + 1
                If Mid(X, Position + O(1), 7) = "ANULADO" Then
                Else
                    For NumberOfElements = 1 To CMCLAVEN(idx)
                        datos(LenData) &= Mid(X, Position + O(C1(idx, NumberOfElements)) + C2(idx, NumberOfElements) - 1, C3(idx, NumberOfElements)).ToUpper
                    Next
                    ' The suffix counts only kept records, starting at 1. With 1234 records,
                    ' GetDigitos returns 4, so the seventh kept record ends in "0007".
                    datos(LenData) &= Format(LenData + 1, FillString)
                    LenData += 1
                End If
            Next J
        Loop
        ' Trims to the kept count; when no record is kept, the array becomes empty.
        ReDim Preserve datos(LenData - 1)
        Array.Sort(Of String)(datos)
        Return datos
    End Function
    ''' <summary>
    ''' A page holds flag byte 1, a two-byte count at bytes 2-3, and entries from byte 4 on. Each
    ''' entry is LenCla key characters followed by a four-byte position. A page counts as full at
    ''' MAX_IDXS_PER_PAGE(Idx)-1 entries, and the next key then opens a new page.
    ''' </summary>
    Private Sub AddUp(ByVal Idx As Integer, ByVal KeytoAdd As String, ByVal Level As Integer, ByVal Position As Integer, ByVal LenCla As Integer)
        Dim C7 As Integer, KpP As String = "", KinPage As Integer
        If KeysPerLevel(Level) = 0 Then
            If Len(LastKey(Level)) > 0 Then
                If LastKey(Level) = KeytoAdd Then
                    If FirstKey(Level) <> LastKey(Level) Then
                        ' Keeps equal keys together on one page. With MAX 6, a full page has slots
                        ' 0-4; if slot 3 differs from LastKey, slot 4 is moved to the new page,
                        ' the old count becomes 4 and KinPage becomes 1.
                        For C7 = MAX_IDXS_PER_PAGE(Idx) - 2 To 0 Step -1
                            If Mid(page_data(Level), C7 * (LenCla + 4) + 4, LenCla) <> LastKey(Level) Then
                                KpP = Mid(page_data(Level), (C7 + 1) * (LenCla + 4) + 4)
                                Mid(page_data(Level), 2, 2) = CVDMKD.MKI(C7 + 1)
                                KinPage = MAX_IDXS_PER_PAGE(Idx) - (C7 + 2)
                                Exit For
                            End If
                        Next
                    End If
                End If
                FilePut(Key_File, page_data(Level), PagePos(Level))
            End If
            ' Starts the new page as PageSize null chars and places any moved entries at its
            ' start.
            page_data(Level) = New String(vbNullChar, PageSize)
            If KinPage <> 0 Then
                Mid(page_data(Level), 4, Len(KpP)) = KpP
                KeysPerLevel(Level) = KinPage
            End If
            ' Non-root levels get the next page position and send this key to level Level-1 as a
            ' pointer to the new page. Level 0 always uses index_offset(Idx).
            If Level > 0 Then
                NextPagePos += PageSize
                PagePos(Level) = NextPagePos
                AddUp(Idx, KeytoAdd, Level - 1, PagePos(Level), LenCla)
                If Level <> NL Then Mid(page_data(Level), 1, 1) = Chr(1)
            Else
                PagePos(Level) = index_offset(Idx)
                If Level <> NL Then Mid(page_data(Level), 1, 1) = Chr(1)
            End If
            FirstKey(Level) = KeytoAdd
        End If
        Mid(page_data(Level), KeysPerLevel(Level) * (LenCla + 4) + 4, LenCla + 4) = KeytoAdd & CVDMKD.MKL(Position)
        KeysPerLevel(Level) += 1
        Mid(page_data(Level), 2, 2) = CVDMKD.MKI(KeysPerLevel(Level))
        ' Reaching the limit stores the key as LastKey and resets the counter, so the next call
        ' writes this page out.
        If KeysPerLevel(Level) = MAX_IDXS_PER_PAGE(Idx) - 1 Then
            LastKey(Level) = KeytoAdd
            KeysPerLevel(Level) = 0
        End If
    End Sub
    ''' <summary>
    ''' Writes each remaining page from level 0 downward. It stops at the first level whose page has
    ''' no position yet.
    ''' </summary>
    Private Sub AddLast(ByVal level As Integer)
        If level < 0 Then Exit Sub
        If PagePos(level) < 1 Then Exit Sub
        AddLast(level - 1)
        FilePut(Key_File, page_data(level), PagePos(level))
    End Sub
    ''' <summary>
    ''' Each pass replaces the count with count/KeysPerPage+1, using rounded integer storage, until
    ''' it reaches 1. With 1000 and 50, this gives 21 and then 1, two passes, and returns 1.
    ''' </summary>
    Private Function GetNodeLevels(ByVal Tregs As Integer, ByVal KeysPerPage As Integer) As Integer
        Dim NumberOfLevels As Integer, TotRes As Integer
        TotRes = Tregs
        Do
            NumberOfLevels += 1
            TotRes = (TotRes / KeysPerPage) + 1
            If TotRes = 1 Then Exit Do
        Loop
        Return NumberOfLevels - 1
    End Function
    ''' <summary>
    ''' Returns the smallest i with Num/10^i below 1; 1234 gives 4 and 0 gives 1. If no i up to
    ''' ClNum qualifies, the function returns 0.
    ''' </summary>
    Private Function GetDigitos(ByVal Num As Integer) As Integer
        Dim i As Integer
        For i = 1 To ClNum
            If (Num / 10 ^ i) < 1 Then
                Return i
            End If
        Next
    End Function
End Class
