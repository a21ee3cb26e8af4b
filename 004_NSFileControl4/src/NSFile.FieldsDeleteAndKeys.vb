' Keeps a table's record data file open through a reader and writer that share one stream, and
' reads, edits, deletes, compacts and re-keys its fixed-length records. A record N starts at byte
' (N - 1) * REGLEN, and each field's bytes follow the widths in CC, so the Fields property,
' PutIns, SetKeys and the key builders all find fields by summing those widths. An edit first goes
' into the M_Fields and M_FieldsB buffers and only reaches the file when PutIns writes them.
' GetEditKey and GetBinaryKey build the new and stored forms of each key so that ChangeKeys can
' replace only the keys that differ. Disk reads and writes that fail are handed to a
' LockRetryState, and the same step is tried again.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text

Partial Public Class NSFile
    Implements IDisposable

    '-----------------------------------------------------------------------------------


    '---------------------------------------------------------------------------

    '----------------------------------------------------------------------------

    Private Sub RepairDB2()
        ' Puts a repair on the trace log, then reopens the table with RepairOn set so the reindex
        ' runs in repair mode.
        AuditFile("RepairDB2 auto")
        Dim Intentos As Integer = 0
        RepairOn = True
        ReOpenDB()
        Try
            ' ReIndex(True) can be called at most 11 times. The counter reaches 11 on the eleventh
            ' failure, and only then does 11 > 10 end the loop. Each failed try waits 100 ms
            ' before the next one.
            Do
                If ReIndex(True) Then Exit Do
                Intentos += 1
                If Intentos > 10 Then
                    AuditFile("repairdb2 fallo después de 10 intentos")
                    Exit Do
                End If
                Threading.Thread.Sleep(100)
            Loop
        Catch ex As Exception
        Finally
            CloseDB(True)
            RepairOn = False
        End Try
    End Sub

    ''' <summary>
    ''' Each disposal runs through CleanupAttempt, so a failure in one still lets the later ones
    ''' run. Only the first error is kept, and it is passed to ReportCleanupError once all four
    ''' fields are set to Nothing.
    ''' </summary>
    Private Sub CloseDataFile()
        Dim FirstError As Exception = Nothing
        If DataBWrite IsNot Nothing Then CleanupAttempt(Sub() DataBWrite.Dispose(), FirstError)
        If DataBRead IsNot Nothing Then CleanupAttempt(Sub() DataBRead.Dispose(), FirstError)
        If DataFStream IsNot Nothing Then CleanupAttempt(Sub() DataFStream.Dispose(), FirstError)
        If LockFStream IsNot Nothing Then CleanupAttempt(Sub() LockFStream.Dispose(), FirstError)
        ' The fields are cleared even if disposal failed, so IsOpened-style checks and a later
        ' OpenDataFile start from a closed state.
        DataBWrite = Nothing
        DataBRead = Nothing
        DataFStream = Nothing
        LockFStream = Nothing
        ReportCleanupError(FirstError)
    End Sub

    ''' <summary>
    ''' Locked opens both files with FileShare.None, so the table is held exclusively. Unlocked
    ''' opens them with FileShare.ReadWrite, so other processes can use the table at the same time.
    ''' The return value is the final IsOpened.
    ''' </summary>
    Private Function OpenDataFile(ByVal Locked As Boolean) As Boolean
        Dim RetryState = New LockRetryState(DataFileName, "NSD", "OpenDataFile", AddressOf HeldLocks)
        Dim Share As FileShare
        If Locked Then
            Share = FileShare.None
        Else
            Share = FileShare.ReadWrite
        End If
        Do
            Try
                ' The lock file is opened before the data file, with the same sharing mode. An
                ' exclusive open therefore fails at the lock file when another process holds the
                ' table.
                LockFStream = New FileStream(LockFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, Share)
                DataFStream = New FileStream(DataFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, Share)
                ' The reader and writer wrap the same FileStream, so a Seek on either BaseStream
                ' moves the position both of them use.
                DataBRead = New BinaryReader(DataFStream)
                DataBWrite = New BinaryWriter(DataFStream)
                IsOpened = True
                Exit Do
            Catch ex As Exception
                Dim CleanupError As Exception = Nothing
                ' Streams that were opened before the failure are closed again, and any error from
                ' that cleanup is set aside so the original exception decides what happens next.
                CleanupAttempt(AddressOf CloseDataFile, CleanupError)
                IsOpened = False
                If Not Locked Then
                    RetryState.Retry(ex)
                Else
                    ' In exclusive mode, the two listed HResult values end the loop with IsOpened
                    ' False, so the caller gets False. Any other error is thrown again to the
                    ' caller.
                    If ex.HResult <> &H80070020 AndAlso Not (ex.HResult = &H80070021) Then Throw
                    Exit Do
                End If
            End Try
        Loop
        Return IsOpened
    End Function

    Public Property Fields(ByVal FieldName As String) As String
        Get
            ' The name is turned into a number by GetFieldNo, and the numbered overload then does
            ' the work.
            Return Fields(GetFieldNo(FieldName))
        End Get
        Set(ByVal Value As String)
            Fields(GetFieldNo(FieldName)) = Value
        End Set
    End Property

    Public Property Fields(ByVal FieldNo As Integer) As String
        Get
            Dim Ret As String
            ' When the table is not open, every field reads as an empty string.
            If Not IsOpened Then
                Ret = ""
            Else
                Select Case M_EditMode
                    Case MEditMode.adEditNone
                        ' With no edit pending, the value comes straight from the file for record
                        ' NREG. If NREG is 0, every field is empty. Field 0 returns the record
                        ' number as text, and numbers outside 1 to D.GetUpperBound(0) give "".
                        If NREG = 0 Then Return ""
                        If FieldNo = 0 Then Return CStr(NREG)
                        If FieldNo < 1 Then Return ""
                        If FieldNo > D.GetUpperBound(0) Then Return ""
                        ' The code in D(FieldNo) picks the reader for the field. Codes 1, 2/6,
                        ' 3/7/80–85 and 4 are read as binary numbers and turned into text. Code 5
                        ' is converted with CFECHA, code 62 is read with GetMemo, code 21 with
                        ' UnKripto, codes 74/75 with GetImagen and code 65 with GetDateTime. Any
                        ' other code is read as raw text with its null characters turned into
                        ' spaces.
                        Select Case D(FieldNo)
                            Case 1 : Ret = CStr(GetShort(NREG, FieldNo))
                            Case 2, 6 : Ret = CStr(GetSingle(NREG, FieldNo))
                            Case 3, 7, 80 To 85 : Ret = CStr(GetDouble(NREG, FieldNo))
                            Case 4 : Ret = CStr(GetInteger(NREG, FieldNo))
                            Case 5
                                Ret = CFECHA(GetField(NREG, FieldNo, False))
                                ' A date that is all zeros or blank comes back as an empty string,
                                ' not as a placeholder.
                                If Ret = "00/00/00" Or Ret = "  /  /  " Then Ret = ""
                            Case 62 : Ret = GetMemo(NREG, FieldNo)
                            Case 21 : Ret = UnKripto(Trim(GetField(NREG, FieldNo, False)))
                            Case 75, 74 : Ret = GetImagen(NREG, FieldNo)
                            Case 65 : Ret = CStr(GetDateTime(NREG, FieldNo))
                            Case Else : Ret = GetField(NREG, FieldNo, False).Replace(vbNullChar, " ")
                        End Select
                    Case Else
                        ' During an Edit or AddNew, the buffered value is returned, including
                        ' changes that are not yet written.
                        Ret = M_Fields(FieldNo)
                End Select
            End If
            Return Ret
        End Get
        Set(ByVal Value As String)
            ' Field numbers outside 1 to TP are ignored without any error.
            If FieldNo < 1 Then Return
            If FieldNo > TP Then Return
            Select Case M_EditMode
                Case MEditMode.adEditInProgress
                    If NREG = 0 Then
                        Err.Raise(50201, , "No hay un registro activo para editar")
                    Else
                        ' Besides buffering the value, an edit marks the field as changed and
                        ' records its number. GetEditKey uses these marks to take the new value
                        ' into account. If the field is part of an index, M_EditedIFields is set
                        ' so the keys are rebuilt.
                        M_Fields(FieldNo) = Value
                        M_FieldEdited(FieldNo) = True
                        M_EditedFields.Add(FieldNo)
                        If M_IsIndex(FieldNo) Then M_EditedIFields = True
                    End If
                Case MEditMode.adEditAdd
                    ' In AddNew mode only the value is buffered. No change tracking is needed
                    ' because every field is written by PutIns.
                    M_Fields(FieldNo) = Value
                Case Else
                    Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
            End Select
        End Set
    End Property

    Public ReadOnly Property FieldName(ByVal Number As Integer) As String
        Get
            ' Any number up to TP is looked up in FieldNames. Anything above TP gives "".
            If Number <= TP Then
                Return FieldNames(Number)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property TableName As String
        Get
            Return m_TableName
        End Get
    End Property

    Public ReadOnly Property TableDescripcion As String
        Get
            Return m_TableDescripcion
        End Get
    End Property

    ''' <summary>
    ''' Builds the JSON text by hand. Fields are listed from position 1 to TP. Numbers are formatted
    ''' with the invariant culture so the output does not depend on the machine's locale. The index
    ''' and link sections come from TableIndexesJson and TableEnlacesJson.
    ''' </summary>
    Public Function TableDetails() As String
        Dim SB As New StringBuilder
        SB.Append("{")
        SB.Append("""TableDescription"":" & JsonText(TableDescripcion) & ",")
        SB.Append("""Fields"":[")
        For i As Integer = 1 To TP
            If i > 1 Then SB.Append(",")
            SB.Append("{")
            SB.Append("""Position"":" & i.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
            SB.Append("""FieldName"":" & JsonText(FieldNames(i)) & ",")
            SB.Append("""FieldType"":" & JsonText(FieldTypeDetails(D(i))) & ",")
            SB.Append("""FieldLength"":" & E(i).ToString(Globalization.CultureInfo.InvariantCulture))
            SB.Append("}")
        Next
        SB.Append("],")
        SB.Append("""Indexes"":" & TableIndexesJson() & ",")
        SB.Append("""Enlaces"":" & TableEnlacesJson())
        SB.Append("}")
        Return SB.ToString
    End Function

    '---------------------------------------------------------------------------------


    Public Function AddToKField(ByVal Field As Integer, ByVal AddValue As Double, ByVal Offset As Integer) As Double

        ' The field number used is t(Field) + Offset.
        Return AddToField(t(Field) + Offset, AddValue)
    End Function

    Public Function AddToField(ByVal FieldN As String, ByVal AddValue As Double) As Double
        Return AddToField(GetFieldNo(FieldN), AddValue)
    End Function

    ''' <summary>
    ''' Adds AddValue to the stored value of the field directly on disk, without an Edit, and
    ''' returns the new value. When NREG is 0, nothing is written and the result is 0.
    ''' </summary>
    Public Function AddToField(ByVal FieldNo As Integer, ByVal AddValue As Double) As Double


        If NREG > 0 Then
            Dim pos As Long = GetNPos(NREG, FieldNo)
            Dim Locked As Boolean = m_DataWriteLocked
            ' The field's byte range is locked only when m_DataWriteLocked is not already set, and
            ' the Finally block unlocks only in that same case. This keeps the read, the add and
            ' the write together against other writers.
            If Locked = False Then LockStream(DataFStream, pos, CC(FieldNo))
            Try
                Select Case D(FieldNo)
                    Case 1
                        ' The sum is converted back to the stored width. A result outside the
                        ' Short range throws an OverflowException before anything is written, and
                        ' the lock is still released.
                        Dim NewShort As Short = CShort(GetShort(NREG, FieldNo) + CShort(AddValue))
                        PutShort(NREG, FieldNo, NewShort)
                        AddToField = NewShort
                    Case 4
                        Dim NewInt As Integer = GetInteger(NREG, FieldNo) + CInt(AddValue)
                        PutInteger(NREG, FieldNo, NewInt)
                        AddToField = NewInt
                    Case 2, 6
                        Dim NewSng As Single = CSng(GetSingle(NREG, FieldNo) + CSng(AddValue))
                        PutSingle(NREG, FieldNo, NewSng)
                        AddToField = NewSng
                    Case 3, 7, 80 To 85
                        AddToField = GetDouble(NREG, FieldNo) + AddValue
                        PutDouble(NREG, FieldNo, AddToField)
                    Case Else
                        ' For text fields, Val reads the leading number, and Str writes the sum
                        ' back with a leading space for values that are not negative. For example,
                        ' "12" plus 3 is stored as " 15".
                        AddToField = Val(GetField(NREG, FieldNo, False)) + AddValue
                        PutField(NREG, FieldNo, Str(AddToField))
                End Select
            Finally
                If Locked = False Then UnlockStream(DataFStream, pos, CC(FieldNo))
            End Try
        End If

    End Function

    '---------------------------------------------------------------------------------

    Public Property Position As Integer
        Get
            ' While a filter is on, the position is the index into Nregs, not the record number.
            If m_FilterOn Then
                Return FilterCount
            Else
                Return NREG
            End If
        End Get
        Set(ByVal value As Integer)
            If m_FilterOn Then
                ' A filter index past the end of Nregs sets NREG to 0 and leaves FilterCount
                ' unchanged.
                If value <= UBound(Nregs) Then
                    FilterCount = value
                    NREG = Nregs(FilterCount)
                Else
                    NREG = 0
                End If
            Else
                NREG = value
            End If
        End Set
    End Property

    '---------------------------------------------------------------------------------

    Public Sub Delete(ByVal BookMark As Integer, Optional ByVal IgnoreIndex As Boolean = False)
        Dim RetryState = New LockRetryState(DataFileName, "NSD", "Delete", AddressOf HeldLocks)
        Dim Errores As String = ""
        ErroIdx = 0
        ' IgnoreIndex only overwrites the record with the Anulado mark. The index is not updated
        ' and nothing is compacted.
        If IgnoreIndex Then
            MarkAnulado(BookMark)
        Else
            LockCount = 0
            ' BookMark -1 deletes every record in the current filter. Without a filter, it does
            ' nothing.
            If BookMark = -1 Then
                If m_FilterOn Then
                    Dim J As Integer
                    ' A filter with more than 100000 records is not deleted one by one. Each
                    ' record is marked Anulado, from the last to the first, with retries, and
                    ' Rebuild then compacts the file and rebuilds the index in a single pass.
                    If UBound(Nregs) > 100000 Then
                        Dim Hecho As Boolean
                        Dim RebuildResult As Integer
                        For J = UBound(Nregs) To 1 Step -1
                            Hecho = False
                            Do While Not Hecho
                                Try
                                    MarkAnulado(Nregs(J))
                                    Hecho = True
                                Catch ex As Exception
                                    RetryState.Retry(ex)
                                End Try
                            Loop
                        Next
                        RebuildResult = Rebuild()
                        ' When Rebuild returns 70, the table is flagged so that it must be
                        ' reindexed later.
                        If RebuildResult = 70 Then SetMustReindex(1, "Rebuild Error 70 en Delete() 1")
                    Else
                        ' Records that fail to delete do not stop the loop. Their messages are
                        ' collected, and one 50220 error is raised after the filter has been
                        ' cleared.
                        For J = UBound(Nregs) To 1 Step -1
                            Try
                                DEL(Nregs(J))
                            Catch ex As Exception
                                Errores = Errores & ex.Message & ","
                            End Try
                        Next
                        m_FilterOn = False
                        NREG = 0
                        ReDim Nregs(0)
                        If Errores > "" Then Err.Raise(50220, , "Error indexados anulando registro: " & m_TableName & " Registro " & Errores)
                    End If
                End If
            Else
                ' When the record is not current and is already Anulado, NREG is cleared and the
                ' method returns. A record that was already deleted is not deleted twice.
                If BookMark = 0 Then Return
                If NREG <> BookMark Then
                    If IsAnulado(BookMark) Then
                        NREG = 0
                        Return
                    End If
                    NREG = BookMark
                End If
                ' The special seek keys of the record are saved before deletion. A non-empty key
                ' sets MustRestorePosition so the position can be restored later.
                SavePosition = GetSpecialSeekKeys()
                If SavePosition.Key <> "" Then MustRestorePosition = True
                Try
                    DEL(BookMark)
                Catch ex As Exception
                    Err.Raise(50220, , "Error indexados anulando registro: " & m_TableName & " Registro " & CStr(BookMark))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compacts the table: records marked Anulado are dropped and the rest move down in order.
    ''' Memo blocks carry their record number, so they are written anew under the new numbers.
    ''' The index is rebuilt at the end. Returns 0, or 70 when the files cannot be written.
    ''' </summary>
    Public Function Rebuild() As Integer
        ' Whole records are kept as raw REGLEN-byte blocks. Memo contents are kept in a flat list,
        ' ordered by record and then by memo field.
        Dim Records As New List(Of Byte())
        Dim Memos As New List(Of Byte())
        Dim MemoFields As New List(Of Integer)
        For i As Integer = 1 To TP
            If D(i) = 62 Then MemoFields.Add(i)
        Next
        Dim State As WriteTransactionState = Nothing
        Try
            State = BeginWriteTransaction(True, True, True, True)
            ' For example, with five records where 2 and 4 are Anulado, the records 1, 3 and 5 are
            ' kept and written back as records 1, 2 and 3.
            For i As Integer = 1 To GetRecordCountInt()
                If Not IsAnulado(i) Then
                    DataBRead.BaseStream.Seek(CLng(i - 1) * REGLEN, SeekOrigin.Begin)
                    Records.Add(DataBRead.ReadBytes(REGLEN))
                    For Each F As Integer In MemoFields
                        ' A missing memo is stored as an empty array, so each kept record adds
                        ' exactly one entry per memo field and M stays in step when the memos are
                        ' written back.
                        Memos.Add(If(GetMemoB(i, F), New Byte() {}))
                    Next
                End If
            Next
            ' The data file is truncated and then rewritten from byte 0 with only the kept
            ' records.
            DataFStream.SetLength(0)
            DataBWrite.BaseStream.Seek(0, SeekOrigin.Begin)
            For Each R As Byte() In Records
                DataBWrite.Write(R)
            Next
            If MemoFields.Count > 0 Then
                Memo.FStream.SetLength(0)
                Dim Pos As Long = 0, M As Integer = 0
                For i As Integer = 1 To Records.Count
                    For Each F As Integer In MemoFields
                        PutMemoRebuild(Memo.Writer, Pos, i, F, Memos(M))
                        ' Each memo that is not empty takes 9 bytes plus its data, and empty memos
                        ' take no space. For example, a 20-byte memo at position 0 moves the next
                        ' memo to position 29.
                        If Memos(M).Length > 0 Then Pos += 9 + Memos(M).Length
                        M += 1
                    Next
                Next
            End If
            FlushWriteTransaction()
        Catch ex As IOException
            ' On an IOException, the Finally block still ends the write transaction, but ReIndex
            ' and the reset below do not run.
            Return 70
        Finally
            EndWriteTransaction(State)
        End Try
        ReIndex()
        ' The table starts afresh: record numbers taken before the rebuild point elsewhere now.
        NREG = 0
        m_FilterOn = False
        Return 0
    End Function

    Private Sub AuditFile(ByVal text As String)
        ' Writes the time and the table name before the text to the trace output.
        Trace.WriteLine(Now.ToLongTimeString & " ====>  " & m_TableName & ": " & text)
    End Sub

    Private Sub MarkAnulado(BookMark As Integer)
        ' Record 0 does not exist, so nothing is written.
        If BookMark = 0 Then Return
        Dim Position_File As Long = CLng(BookMark - 1) * REGLEN
        DataBWrite.BaseStream.Seek(Position_File, SeekOrigin.Begin)
        ' The Anulado mark goes at the start of the record. After it comes a block of REGLEN - 7
        ' zero bytes, because the array's upper bound is REGLEN - 8.
        DataBWrite.Write(Anulado)
        Dim Ins = New Byte(REGLEN - 8) {}
        DataBWrite.Write(Ins)
    End Sub

    Public ReadOnly Property EditMode As Integer
        Get
            Return CInt(M_EditMode)
        End Get
    End Property

    Private Function ChangeKeys() As Boolean

        Dim Ins As Byte()
        Dim ins2 As Byte()
        ' Each key from 1 to NuCla is compared. Only keys whose stored bytes differ from the
        ' edited bytes go to replace_key. The first failed replacement returns False, and the keys
        ' after it are not checked.
        ErroIdx = 0
        For j As Integer = 1 To NuCla

            Ins = GetBinaryKey(j, NREG)
            ins2 = GetEditKey(j, NREG)

            If Not Ins.SequenceEqual(ins2) Then
                If replace_key(j, NREG, Ins, ins2) = False Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    Private Function GetBinaryKey(ByVal Key As Integer,
                                  ByVal NNreg As Integer) As Byte()
        Dim RetryState = New LockRetryState(DataFileName, "NSD", "GetBinaryKey", AddressOf HeldLocks)
        Dim Pos As Long
        Dim Ins As Byte() = New Byte(index_size(Key) - 1) {}
        Dim POSINDEX As Integer = 0
        For j As Integer = 1 To CMCLAVEN(Key)
            Pos = GetNPos(NNreg, C1(Key, j)) + (C2(Key, j) - 1)
            ' A negative position returns the buffer as it is, with the segments not yet read left
            ' as zero bytes.
            If Pos < 0 Then
                Return Ins
            End If
            LockCount = 0
            Do
                Try
                    Dim LenBloq As Integer = C3(Key, j)
                    DataBRead.BaseStream.Seek(Pos, SeekOrigin.Begin)
                    Array.Copy(DataBRead.ReadBytes(LenBloq), 0, Ins, POSINDEX, LenBloq)
                    Exit Do
                Catch ex As Exception
                    RetryState.Retry(ex)
                End Try
            Loop
            POSINDEX += C3(Key, j)
        Next j
        ' The key is upper-cased so that it compares equal to the upper-cased key from GetEditKey.
        Return ToUpper(Ins)
    End Function
    ''' <summary>
    ''' Builds the same key layout as GetBinaryKey, but fields marked as edited take their bytes
    ''' from the edit buffers instead of from the file.
    ''' </summary>
    Private Function GetEditKey(ByVal Key As Integer, ByVal NNreg As Integer) As Byte()

        Dim RetryState = New LockRetryState(DataFileName, "NSD", "GetEditKey", AddressOf HeldLocks)
        Dim Ins As Byte() = New Byte(index_size(Key) - 1) {}
        Dim POSINDEX As Integer = 0

        Dim Pos As Long
        Dim J As Integer
        For Cntr1 As Integer = 1 To CMCLAVEN(Key)
            J = C1(Key, Cntr1)
            If M_FieldEdited(J) = True Then
                ' On first use, M_FieldsB gets TP + 1 empty slots so it can be indexed by field
                ' number. PutIns writes the bytes cached here instead of the M_Fields text.
                If M_FieldsB.Count < 1 Then
                    Dim E As Byte() = Nothing
                    For X As Integer = 0 To TP
                        M_FieldsB.Add(E)
                    Next
                End If
                If IsNothing(M_FieldsB(J)) Then
                    Select Case D(J)
                        Case 5
                            ' Dates are normalised with CorFecha before they are encoded, so the
                            ' key matches the stored form of the date.
                            M_FieldsB(J) = Encod.GetBytes(CorFecha(M_Fields(J)))
                        Case Else
                            M_FieldsB(J) = Encod.GetBytes(M_Fields(J))
                    End Select
                End If
                ' The cached bytes are padded or cut to CC(J) before the segment is copied, so C2
                ' and C3 address the same bytes as on disk.
                M_FieldsB(J) = PadRightB(M_FieldsB(J), CC(J))
                Array.Copy(M_FieldsB(J), C2(Key, Cntr1) - 1, Ins, POSINDEX, C3(Key, Cntr1))
            Else
                'campos numericos que no fueron entrados
                Pos = GetNPos(NNreg, J) + (C2(Key, Cntr1) - 1)
                LockCount = 0
                Do
                    Try
                        DataBRead.BaseStream.Seek(Pos, SeekOrigin.Begin)
                        Array.Copy(DataBRead.ReadBytes(C3(Key, Cntr1)), 0, Ins, POSINDEX, C3(Key, Cntr1))
                        Exit Do
                    Catch ex As Exception
                        RetryState.Retry(ex)
                    End Try
                Loop

            End If
            POSINDEX += C3(Key, Cntr1)
        Next
        Return ToUpper(Ins)
    End Function

    Private Function PadRightB(ByVal B() As Byte, ByVal Length As Integer) As Byte()
        ' Returns a byte array of exactly Length bytes. For example, 3 bytes padded to 5 get two
        ' spaces (byte 32) added at the end, and 7 bytes cut to 5 drop the last two.
        If B.Length = Length Then Return B
        If B.Length > Length Then
            ReDim Preserve B(Length - 1)
            Return B
        End If
        Dim L As Integer = B.Length
        ReDim Preserve B(Length - 1)
        For J As Integer = L To Length - 1 Step 1
            B(J) = 32 '----" "
        Next
        Return B
    End Function

    Private Function GetInsKeys(Optional ByVal Key As Integer = 0) As String()

        Dim K1, K2 As Integer
        ' Slots 0 to 10 are available, and the slot number is the key number. Key 0 builds keys 1
        ' to NuCla, and the array is then cut to end at the last key built.
        Dim Ret(10) As String

        For J As Integer = 1 To TP
            If M_IsIndex(J) Then
                Select Case D(J)
                    Case 5
                        c(J) = CorFecha(M_Fields(J))
                    Case Else
                        ' The buffered values of indexed fields are copied into c. Dates go
                        ' through CorFecha, and other values are fitted with LSet to the current
                        ' length of c(J).
                        c(J) = LSet(M_Fields(J), Len(c(J)))
                End Select
            End If
        Next J
        If Key < 11 Then
            If Key = 0 Then
                K1 = 1
                K2 = NuCla
            Else
                K1 = Key
                K2 = Key
            End If
            For K As Integer = K1 To K2
                For J As Integer = 1 To CMCLAVEN(K)
                    ' Mid$ counts from 1, so C2 is used as given.
                    Ret(K) &= Mid$(c(C1(K, J)), C2(K, J), C3(K, J))
                Next J
            Next
            ReDim Preserve Ret(K2)
        End If
        Return Ret
    End Function

    Private Sub PutIns(NNreg As Integer)
        Dim RetryState = New LockRetryState(DataFileName, "NSD", "PutIns", AddressOf HeldLocks)
        ' Writes every field of the buffered record NNreg. Field J starts at the record start plus
        ' the sum of CC for the fields before it.
        Dim Pos_File As Long = CLng(NNreg - 1) * REGLEN
        Dim Pos_bloq As Integer
        Dim HechoPut As Boolean
        LockCount = 0
        Do
            Try
                ' After an exception, the retry rewrites the whole record from its first field,
                ' not only the field that failed.
                Pos_bloq = 0
                Dim CantCampos As Integer = TP
                For J As Integer = 1 To CantCampos Step 1
                    HechoPut = False
                    DataBWrite.BaseStream.Seek(Pos_File + Pos_bloq, SeekOrigin.Begin)
                    ' Bytes already cached in M_FieldsB are written in preference to the M_Fields
                    ' text. Memo and image fields go to their own writers.
                    If M_FieldsB.Count > 0 Then
                        If Not IsNothing(M_FieldsB(J)) Then
                            Select Case D(J)
                                Case 62
                                    PutMemo(NNreg, J, M_FieldsB(J))
                                Case 74, 75
                                    PutImageB(NNreg, J, M_FieldsB(J))
                                Case Else
                                    ReDim Preserve M_FieldsB(J)(CC(J))
                                    DataBWrite.Write(M_FieldsB(J))
                            End Select
                            HechoPut = True
                        End If
                    End If
                    If HechoPut = False Then
                        Select Case D(J)
                            Case 1

                                ' Values above 32767 or below -32768 are stored as 0.
                                If Val(M_Fields(J)) > 32767 OrElse Val(M_Fields(J)) < -32768 Then
                                    DataBWrite.Write(CShort(0))
                                Else
                                    DataBWrite.Write(CShort(Val(M_Fields(J))))
                                End If
                            Case 2, 6
                                DataBWrite.Write(cCSng(M_Fields(J)))
                            Case 3, 7, 80 To 85
                                DataBWrite.Write(RoundF(cCDbl(M_Fields(J)), J))
                            Case 4
                                DataBWrite.Write(CInt(Val(M_Fields(J))))
                            Case 5
                                ' A date with 6 or 8 characters goes through CFECHA. Other lengths
                                ' are written only if they parse as a date, and otherwise six
                                ' spaces are written.
                                Select Case Len(Trim(M_Fields(J)))
                                    Case Is = 6
                                        If IsDate(M_Fields(J)) Then
                                            c(J) = CFECHA(Format(CDate(M_Fields(J)), "dd/MM/yy"))
                                        Else
                                            c(J) = CFECHA(CFECHA(M_Fields(J)))
                                        End If
                                    Case Is = 8
                                        c(J) = CFECHA(M_Fields(J))
                                    Case Else
                                        If IsDate(M_Fields(J)) Then
                                            c(J) = CFECHA(Format(CDate(M_Fields(J)), "dd/MM/yy"))
                                        Else
                                            c(J) = "      "
                                        End If
                                End Select
                                DataBWrite.Write(Encod.GetBytes(c(J)))
                            Case 62
                                If Not IsNothing(M_Fields(J)) Then
                                    PutMemo(NNreg, J, Encod.GetBytes(M_Fields(J)))
                                Else
                                    PutMemo(NNreg, J, Nothing)
                                End If
                            Case 74, 75
                                PutImage(NNreg, J, M_Fields(J))
                            Case 21
                                ' The text is refused when twice its trimmed length is more than
                                ' E(J). Otherwise it is passed through Kripto and padded or cut to
                                ' CC(J) characters.
                                If Len(Trim(M_Fields(J))) * 2 > E(J) Then
                                    Err.Raise(55555, , "Password demasiado grande")
                                End If
                                If Not IsNothing(M_Fields(J)) Then
                                    c(J) = Left(Kripto(M_Fields(J)) & Space(CC(J)), CC(J))
                                    DataBWrite.Write(Encod.GetBytes(c(J)))
                                Else
                                    c(J) = Space(CC(J))
                                    DataBWrite.Write(Encod.GetBytes(c(J)))
                                End If
                            Case 65
                                If Not IsDate(M_Fields(J)) Then
                                    PutDateTime(NREG, J, CDate("01/01/01"))
                                Else
                                    PutDateTime(NREG, J, CDate(M_Fields(J)))
                                End If
                            Case Else
                                ' Concatenating with "" turns Nothing into an empty string, so
                                ' PadRight never runs on Nothing.
                                c(J) = (M_Fields(J) & "").PadRight(CC(J))
                                DataBWrite.Write(Encod.GetBytes(c(J)))
                        End Select
                    End If
                    Pos_bloq += CC(J)
                Next
                Exit Do
            Catch ex As Exception
                RetryState.Retry(ex)
            End Try
        Loop
    End Sub



    ''' <summary>
    ''' Loads the stored text of every indexed field of record NNreg into c. Record numbers below 1
    ''' leave c unchanged.
    ''' </summary>
    Private Sub SetKeys(NNreg As Integer)
        Dim RetryState = New LockRetryState(DataFileName, "NSD", "SetKeys", AddressOf HeldLocks)
        If NNreg < 1 Then Return
        Do
            Try
                Dim ScanPos As Long = CLng(NNreg - 1) * REGLEN
                For J As Integer = 1 To TP
                    If M_IsIndex(J) Then
                        DataBRead.BaseStream.Seek(ScanPos, SeekOrigin.Begin)
                        c(J) = Encod.GetString(DataBRead.ReadBytes(CC(J)))
                    End If
                    ' ScanPos moves on by CC(J) for every field, including fields that are not
                    ' indexed, so each indexed field is read from its real offset.
                    ScanPos += CC(J)
                Next
                Exit Do
            Catch ex As Exception
                RetryState.Retry(ex)
            End Try
        Loop
    End Sub

End Class
