' Rebuilds key indexes from the data file, finds records by key under several seek modes, writes
' edited fields back to the current record, and stores memo and image payloads in separate files.
' Reindex2 empties the key file and reads each live record's key bytes through GetKeysFromFile,
' then inserts them with ins_key. The SeekKey overloads join key parts into one string and pad it,
' then search under the key-file lock, leaving the result in NREG and any error code in ErroIdx.
' Update writes each edited field according to D(I) inside a write transaction, sending memo bytes
' to UpdateMemo/PutMemo and images to UpdateImage. CloseDB releases locks, closes every stream and
' resets the shared position, lock and filter state.
Option Explicit On
Imports System.IO
Imports System.Text
Partial Public Class NSFile
    Implements IDisposable


    ''' <summary>
    ''' Adds one key with its child position to the page buffer of a level, cascading upward: when a
    ''' level starts a new page, a new page position is chosen and the same key is added to level
    ''' Level-1 first. Entries are LenCla+4 bytes each and start at offset 3 of a 1024-byte page.
    ''' </summary>
    Private Sub AddUp(Idx As Integer, KeytoAdd() As Byte, Level As Integer, Position As Integer, LenCla As Integer)
        Dim TempKeyData() As Byte, OldNumKeys As Integer

        ' A zero count means the previous page at this level was closed by the full-page check at
        ' the end of this method, or that nothing has been added yet.
        If KeysPerLevel(Level) = 0 Then
            If LastKey(Level)(0) > 0 Then
                If System.Linq.Enumerable.SequenceEqual(LastKey(Level), KeytoAdd) Then
                    If Not (System.Linq.Enumerable.SequenceEqual(FirstKey(Level), LastKey(Level))) Then
                        ' Scans down from the entry before the last to find where the run of keys
                        ' equal to LastKey starts, so that run moves to the new page. Example:
                        ' MAX_IDXS_PER_PAGE=10, 9 entries, first mismatch at i=5: the full page
                        ' keeps 6 entries and OldNumKeys=10-7=3 entries move.
                        For i = MAX_IDXS_PER_PAGE(Idx) - 3 To 0 Step -1
                            If Not (BCompareEqual(LastKey(Level), PageData(Level), (i * (LenCla + 4) + 3))) Then
                                Dim C = (((i + 1) * (LenCla + 4)) + 3)

                                ' Copies the bytes from the first moved entry onward, so the moved
                                ' entries keep their order.
                                ReDim TempKeyData(1023 - C)
                                Array.Copy(PageData(Level), C, TempKeyData, 0, 1023 - C)
                                SetNumRecs(Level, i + 1)
                                OldNumKeys = MAX_IDXS_PER_PAGE(Idx) - (i + 2)
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' The filled page is written out only when LastKey's first byte is nonzero, after
                ' any trimming of its record count.
                PutKeyDataB(PagePos(Level), PageData(Level))
            End If

            ' A fresh zeroed buffer; moved entries go back at offset 3, so the new page starts
            ' with the duplicate run.
            ReDim PageData(Level)(1023)
            If OldNumKeys <> 0 Then
                Array.Copy(TempKeyData, 0, PageData(Level), 3, TempKeyData.Length)
                KeysPerLevel(Level) = OldNumKeys
            End If

            ' Every level above 0 gets a new page 1024 bytes past the last one, and that position
            ' is passed up as the child pointer; level 0 always sits at index_offset(Idx).
            If Level > 0 Then
                NextPagePos += 1024
                PagePos(Level) = NextPagePos
                AddUp(Idx, KeytoAdd, Level - 1, PagePos(Level), LenCla)
                If Level <> NL Then
                    PageData(Level)(0) = 1
                End If
            Else
                PagePos(Level) = index_offset(Idx)
                If Level <> NL Then
                    PageData(Level)(0) = 1
                End If
            End If
            ' FirstKey is compared with LastKey later to tell whether a full page holds only one
            ' repeated key, in which case nothing is moved.
            FirstKey(Level) = KeytoAdd
        End If

        ' Entry offset example: LenCla=10 gives 14-byte entries, so the third key (count 2) goes
        ' at 2*14+3=31.
        AddToPageData(PageData(Level), KeysPerLevel(Level) * (LenCla + 4) + 3, KeytoAdd, Position)
        KeysPerLevel(Level) += 1
        SetNumRecs(Level, KeysPerLevel(Level))

        ' A page holds MAX_IDXS_PER_PAGE(Idx)-1 keys; resetting the count makes the next call open
        ' a new page.
        If KeysPerLevel(Level) = MAX_IDXS_PER_PAGE(Idx) - 1 Then
            LastKey(Level) = KeytoAdd
            KeysPerLevel(Level) = 0
        End If
    End Sub
    ''' <summary>
    ''' Writes the pending page buffers after the last AddUp. The recursion writes lower-numbered
    ''' levels first, and a level whose PagePos is below 1 stops the walk, so levels numbered lower
    ''' than it are not written either.
    ''' </summary>
    Private Sub AddLast(level As Integer)
        If level < 0 Then
            Return
        End If
        If PagePos(level) < 1 Then
            Return
        End If
        AddLast(level - 1)
        PutKeyDataB(PagePos(level), PageData(level))
    End Sub
    ''' <summary>
    ''' Counts how many times the record count must be divided by KeysPerPage before it falls to 1,
    ''' minus one. Example: 1000 records, 50 per page: 1000/50+1=21, then 21/50+1 rounds to 1,
    ''' giving 2-1=1; 10 records give 0.
    ''' </summary>
    Private Function GetNodeLevels(Tregs As Integer, KeysPerPage As Integer) As Integer
        Dim Niveis As Integer
        Dim Num As Integer
        Num = Tregs
        Do
            Niveis += 1
            ' The Double result is rounded to the nearest Integer on assignment, so the loop ends
            ' once Num/KeysPerPage drops below about 0.5.
            Num = (Num / KeysPerPage) + 1
            If Num = 1 Then
                GetNodeLevels = Niveis - 1
                Exit Do
            End If
        Loop
    End Function
    ''' <summary>
    ''' Returns the smallest i from 1 to 10 with Num &lt; 10^i, for example 1 for 0..9 and 3 for
    ''' 123; every Integer value is below 10^10, so the loop always returns.
    ''' </summary>
    Private Function GetDigitos(Num As Integer) As Integer
        Dim i As Integer

        For i = 1 To 10
            If Num / (10 ^ i) < 1 Then
                GetDigitos = i
                Exit Function
            End If
        Next
    End Function
    ''' <summary>
    ''' Crea varios indices si hay varias
    ''' claves... pero sólo agrega un índice
    ''' </summary>
    Public Function ReIndex(Optional UseInsert As Boolean = True) As Boolean
        ' Returns Reindex2's result, which is False when the data file cannot be reopened.
        Return Reindex2()
    End Function
    ''' <summary>
    ''' Rebuilds every index from the data records. The files are closed and reopened first, the key
    ''' file is emptied, and at the end the table is closed and opened again so normal access sees
    ''' the new indexes.
    ''' </summary>
    Private Function Reindex2() As Boolean
        Dim i As Integer, J As Integer, MaxR As Integer
        Dim Keys()() As Byte

        Try
            '1) PRIMERO CIERRO EL ARCHIVO O CREO SI NO EXISTE
            CloseDB()
            OpenKeyFile(True)
            ' If the data file will not open, the table is closed without reindexing and reopened
            ' with an empty directory before reporting failure.
            If OpenDataFile(True) = False Then
                CloseDB(True)
                OpenFile(DataFileName, "")
                Return False
            End If
            ' The key file is truncated before CreateIndex so no old page survives into the
            ' rebuilt index.
            KeyFStream.SetLength(0)

            '2) CREO NUEVO INDEX SI NO EXISTE
            CreateIndex(NuCla, KeyLen, 0)
            ' Integer record count from the file size; for example, 5000 bytes with REGLEN 100
            ' gives 50. A partial record at the end is rounded to the nearest whole one.
            MaxR = DataFStream.Length / REGLEN
            ' The record count is stored as a 4-byte integer at offset 3 of the key file.
            KeyBWrite.BaseStream.Seek(3, SeekOrigin.Begin)
            KeyBWrite.Write(MaxR) 'UBOUND DEL NREG

            '4) PROCESO TODAS LAS CLAVES
            For i = 1 To MaxR
                ' Records that IsAnulado reports are skipped, so they get no key entries.
                If IsAnulado(i) = False Then
                    Keys = GetKeysFromFile(i)
                    For J = 1 To NuCla
                        ' Each record gets one entry in every index J from 1 to NuCla, pointing
                        ' back to record number i.
                        ins_key(J, Keys(J), i)
                    Next
                End If
            Next
            IsOpened = True
            CloseDB(True)
            OpenFile(DataFileName, m_TableDir)
            Return True
        Catch ex As Exception
            Dim cleanupError As Exception = Nothing
            ' Throw without an argument rethrows the original exception with its stack, after the
            ' cleanup close; cleanupError is not passed on.
            CleanupAttempt(Sub() CloseDB(True), cleanupError)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Builds the uppercased key bytes of every index for one record by reading up to five segments
    ''' from the data file and joining them in segment order.
    ''' </summary>
    Private Function GetKeysFromFile(Nreg As Integer) As Byte()()
        Dim i As Integer, J As Integer
        ' Slots 1 to NuCla are filled; slot 0 stays Nothing, and a key with no segment where C1 is
        ' above 0 also stays Nothing.
        Dim Keys(NuCla)() As Byte

        Dim Posreg As Long, B() As Byte
        Posreg = GetNPos(Nreg, 0)

        For i = 1 To NuCla
            For J = 1 To 5
                If C1(i, J) > 0 Then
                    ' The read position is the record start plus the offset taken from O and C1,
                    ' plus C2-1, and C3 bytes are read.
                    DataBRead.BaseStream.Seek(Posreg + O(C1(i, J)) + (C2(i, J) - 1), SeekOrigin.Begin)
                    B = ToUpper(DataBRead.ReadBytes(C3(i, J)))
                    If IsNothing(Keys(i)) Then
                        Keys(i) = B
                    Else
                        ' Example: a 4-byte segment followed by a 6-byte segment yields a 10-byte
                        ' key.
                        Keys(i) = Keys(i).Concat(B).ToArray
                    End If
                End If
            Next
        Next
        Return Keys
    End Function

    Private Function Reindex3() As Boolean
        Try

            Reindex3 = False


        Catch ex As Exception
            Dim cleanupError As Exception = Nothing
            CleanupAttempt(Sub() CloseDB(True), cleanupError)
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Joins the parts in list order into one key string. For date indexes, each part that parses
    ''' as a date is converted with LFECHA or CFECHA according to its length; other parts are
    ''' appended unchanged.
    ''' </summary>
    Public Function SeekKey(KeyValues As List(Of String), Optional SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
        Dim xItem As String = ""
        For Each Item As String In KeyValues
            If m_IndexIsDate(m_index) Then
                If IsDate(Item) Then
                    ' Length 10 goes through LFECHA, length 8 through CFECHA, and any other
                    ' parsable date is first turned into a short date string and then passed to
                    ' LFECHA.
                    If Len(Item) = 10 Then xItem &= LFECHA(Item) Else If Len(Item) = 8 Then xItem &= CFECHA(Item) Else xItem &= LFECHA(CDate(Item).ToShortDateString)
                Else
                    xItem &= Item
                End If
            Else
                xItem &= Item
            End If
        Next
        Return SeekKey(xItem, SeekOption)
    End Function
    ''' <summary>
    ''' Same joining rules as the list overload, applied to the array from index 0 to its upper
    ''' bound.
    ''' </summary>
    Public Function SeekKey(KeyValues() As String, Optional SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
        Dim i As Integer, xItem As String = ""
        For i = 0 To UBound(KeyValues)
            If m_IndexIsDate(m_index) Then
                If IsDate(KeyValues(i)) Then
                    If Len(KeyValues(i)) = 10 Then xItem &= LFECHA(KeyValues(i)) Else If Len(KeyValues(i)) = 8 Then xItem &= CFECHA(KeyValues(i)) Else xItem &= LFECHA(CDate(KeyValues(i)).ToShortDateString)
                Else
                    xItem &= KeyValues(i)
                End If
            Else
                xItem &= KeyValues(i)
            End If
        Next
        Return SeekKey(xItem, SeekOption)
    End Function
    ''' <summary>
    ''' Runs one search on the current index and returns the record number, or 0 when not found. It
    ''' sets NREG and clears any active filter and saved position.
    ''' </summary>
    Public Function SeekKey(KeyValues As String, Optional SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
        ' Remembers whether the key file was already locked, so only a lock taken here is
        ' released.
        Dim LockState As Boolean = m_LockOn
        Dim SA() As Byte

        Try
            ErroIdx = 0
            m_FilterOn = False
            MustRestorePosition = False
            Dim LastNreg As Integer
            Dim xKeyValues As String = ""
            ' Before and after searches use the key as given; the other modes pad it to the index
            ' key length with FixKey.
            Select Case SeekOption
                Case SeekEnum.adSeekAfter, SeekEnum.adSeekBefore
                    xKeyValues = CType(KeyValues, String)
                Case Else
                    If IsArray(KeyValues) Then
                    Else
                        xKeyValues = FixKey(KeyValues)
                    End If
            End Select
            LockKeyFile()
            Select Case SeekOption
                Case SeekEnum.adseekfirsteq
                    ' First-equal search: on an error code the result and NREG become 0 and the
                    ' code is cleared.
                    SA = ToUpper(xKeyValues)
                    NREG = search_key(m_index, SA)
                    If ErroIdx <> 0 Then
                        SeekKey = 0
                        NREG = 0
                        ErroIdx = 0
                    Else
                        SeekKey = NREG
                        ' The found record's stored key is read back and compared; on a mismatch
                        ' the search runs once more and its result is taken as it is.
                        If Not (CheckKey(SA, SeekKey, m_index)) Then
                            NREG = search_key(m_index, SA)
                            If ErroIdx <> 0 Then
                                SeekKey = 0
                                NREG = 0
                                ErroIdx = 0
                            Else
                                SeekKey = NREG
                            End If
                        End If
                    End If
                Case SeekEnum.adSeekLastEQ
                    NREG = search_key(m_index, ToUpper(xKeyValues))
                    If ErroIdx <> 0 Then
                        SeekKey = 0
                        ErroIdx = 0
                        NREG = 0
                    Else
                        ' Walks forward while the current key equals the padded search value and
                        ' returns the last match. Past the match, one step back leaves NREG on it.
                        LastNreg = NREG
                        NREG = get_next(Nothing, Nothing)
                        Do
                            ' GetOneKey is compared with xKeyValues as padded, not with its
                            ' uppercased bytes.
                            If ErroIdx <> 0 Or GetOneKey() <> xKeyValues Then
                                If ErroIdx = 0 Then NREG = GET_previous()
                                SeekKey = LastNreg
                                ErroIdx = 0
                                Exit Do
                            Else
                                LastNreg = NREG
                                NREG = get_next(Nothing, Nothing)
                            End If
                        Loop
                        SeekKey = LastNreg
                    End If
                Case SeekEnum.adSeekAfterEQ
                    NREG = search_key(m_index, ToUpper(xKeyValues))
                    ' Codes 12 and 13 count as success here; with 12 the position advances to the
                    ' next key.
                    If ErroIdx = 12 Then
                        'it's ok cause asfterslash have more than one old key with same new key
                        ErroIdx = 0
                        NREG = get_next(Nothing, Nothing)
                    End If
                    If ErroIdx = 13 Then ErroIdx = 0
                    ' For other codes the result is 0 and ErroIdx is left set.
                    If ErroIdx <> 0 Then
                        SeekKey = 0
                        NREG = 0
                    Else
                        SeekKey = NREG
                    End If
                Case SeekEnum.adSeekAfter
                    ' On an error SeekKey is never assigned, so the function returns its default
                    ' of 0.
                    NREG = search_next_after(m_index, ToUpper(xKeyValues), 999999999)
                    If ErroIdx = 0 Then
                        SeekKey = NREG
                    Else
                        ErroIdx = 0
                        NREG = 0
                    End If
                Case SeekEnum.adSeekBeforeEQ
                    NREG = search_key(m_index, ToUpper(xKeyValues))
                    ' Codes 12 and 15 count as a found position; any other code gives 0 and is
                    ' cleared.
                    If ErroIdx = 12 Then ErroIdx = 0
                    If ErroIdx = 15 Then ErroIdx = 0
                    If ErroIdx <> 0 Then
                        SeekKey = 0
                        NREG = 0
                        ErroIdx = 0
                    Else
                        SeekKey = NREG
                    End If
                Case SeekEnum.adSeekBefore
                    ' Whatever search_previous_before returns is passed through, and ErroIdx is
                    ' not cleared.
                    NREG = search_previous_before(m_index, ToUpper(xKeyValues), 9999999)
                    SeekKey = NREG
            End Select
            ' Releases the lock only if it was not held at entry.
            If Not (LockState) Then UnlockKeyFile()
        Finally
            ' The Finally releases the lock again only while m_LockOn is still set, which covers
            ' an exception before the normal release.
            If Not (LockState) AndAlso m_LockOn Then UnlockKeyFile()
        End Try
    End Function
    ''' <summary>
    ''' True only when the search bytes equal the uppercased stored key of record XNreg byte for
    ''' byte, so the lengths must match too.
    ''' </summary>
    Private Function CheckKey(B() As Byte, XNreg As Integer, index As Integer) As Boolean

        If B.SequenceEqual(ToUpper(GetBinaryKey(index, XNreg))) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Captures the current key, record and index. Update stores this snapshot before changing
    ''' keys, and MovePrevious searches from it.
    ''' </summary>
    Private Function GetSpecialSeekKeys() As SpecialKeys
        GetSpecialSeekKeys = New SpecialKeys
        GetSpecialSeekKeys.Key = GetOneKey()
        GetSpecialSeekKeys.Nreg = NREG
        GetSpecialSeekKeys.Index = m_index
    End Function
    ''' <summary>
    ''' Pads the key with spaces to KeyLen(m_index); for example, "AB" with length 10 gets 8 spaces.
    ''' Nothing becomes all spaces, and longer values are not cut. Date strings on a date index pass
    ''' through CFECHA first.
    ''' </summary>
    Private Function FixKey(KeyValue As String) As String
        If KeyValue = Nothing Then
            FixKey = Space(KeyLen(m_index))
        Else
            If IsDate(KeyValue) Then
                If m_IndexIsDate(m_index) Then
                    FixKey = CFECHA(KeyValue).PadRight(KeyLen(m_index))
                    Exit Function
                End If
            End If
            FixKey = KeyValue.PadRight(KeyLen(m_index))
        End If
    End Function

    ''' <summary>
    ''' Commits the pending edit. In edit mode the edited fields are written to NREG; in add mode
    ''' ins() runs. Returns NREG, or 0 when the record is cancelled or the key change fails.
    ''' </summary>
    Public Function Update() As Integer

        Dim Nr As Integer

        ErroIdx = 0
        ''' <remarks>Método actualiza un registro en funcion al método
        ''' <see cref="AddNew">AddNew</href>método</remarks>
        Select Case M_EditMode
            Case MEditMode.adEditInProgress 'MODO EDICION

                ' All field writes run inside one write transaction, ended in the Finally on every
                ' path, including the early exits.
                Dim transaction As WriteTransactionState = BeginWriteTransaction(True, True, True, True)
                Try
                    ' These early exits skip the reset of M_EditMode, so the edit stays in
                    ' progress.
                    If IsAnulado(NREG) = True Or NREG = 0 Then
                        Update = 0
                        Exit Function
                    End If

                    ' When indexed fields changed, the position is saved unless a filter is
                    ' active, so the next MovePrevious searches from the old key instead of
                    ' stepping.
                    If M_EditedIFields = True Then
                        If Not (m_FilterOn) Then
                            SavePosition = GetSpecialSeekKeys()
                            MustRestorePosition = True
                        End If
                        Nr = NREG
                        If Not (ChangeKeys()) Then
                            Update = 0
                            Exit Function
                        End If
                        ' NREG is set back to the saved record after ChangeKeys, so the field
                        ' writes go to the edited record.
                        NREG = Nr
                    End If

                    ' Each edited text value is converted and written by the Put routine chosen by
                    ' the value of D(I).
                    For Each I As Integer In M_EditedFields
                        Select Case D(I)
                            Case 1
                                ' An empty value is written as 0 rather than failing CShort.
                                If (M_Fields(I) = "") Then M_Fields(I) = "0"
                                PutShort(NREG, I, CShort(M_Fields(I)))
                            Case 2, 6
                                PutSingle(NREG, I, VariosIdx.cCSng(M_Fields(I)))
                            Case 3, 7, 80 To 85
                                PutDouble(NREG, I, VariosIdx.cCDbl(M_Fields(I)))
                            Case 4
                                ' Val reads the leading number, so non-numeric text gives 0.
                                PutInteger(NREG, I, CInt(Val(M_Fields(I))))
                            Case 5
                                PutField(NREG, I, CorFecha(M_Fields(I)))
                            Case 62   'Memo
                                UpdateMemo(NREG, I, Encod.GetBytes(M_Fields(I)))
                            Case 21     'PASSWORDS
                                ' Raises when twice the trimmed length reaches E(I); for example,
                                ' with E(I)=20, 10 characters raise and 9 are accepted.
                                If Len(Trim(M_Fields(I))) * 2 >= E(I) Then Err.Raise(55555, , "Password demasiado grande")
                                If Len(Trim(M_Fields(I))) = 0 Then
                                    PutField(NREG, I, "")
                                Else
                                    PutField(NREG, I, Kripto(M_Fields(I)))
                                End If
                            Case 74, 75 'image (binary)
                                UpdateImage(NREG, I, Encod.GetBytes(M_Fields(I)))
                            Case 65
                                PutDateTime(NREG, I, CDate(M_Fields(I)))
                            Case Else
                                PutField(NREG, I, M_Fields(I))
                        End Select
                    Next
                    ' Byte-array edits are written after the text edits, so a field in both lists
                    ' ends with the byte value.
                    For Each I As Integer In M_EditedBFields
                        Select Case D(I)
                            Case 62   'Memo
                                UpdateMemo(NREG, I, M_FieldsB(I))
                            Case 74, 75 'image (binary)
                                UpdateImage(NREG, I, M_FieldsB(I))
                            Case Else
                                PutField(NREG, I, M_FieldsB(I))
                        End Select
                    Next

                    FlushWriteTransaction()

                    ' A nonzero ErroIdx after writing requests a reindex, only once while ignore
                    ' stays set.
                    If ErroIdx <> 0 Then
                        If Not (ignore) Then SetMustReindex(1, "Update()") : ignore = True
                    End If
                Finally
                    EndWriteTransaction(transaction)
                End Try
            Case MEditMode.adEditAdd
                ins()
        End Select

        M_EditMode = MEditMode.adEditNone

        Update = NREG
    End Function

    ''' <summary>
    ''' Normalizes a date string by its length: 6 characters pass through CFECHA twice, 8 once, 10
    ''' through LFECHA. Other parsable dates are reformatted as dd/MM/yyyy first, and anything else
    ''' becomes six spaces.
    ''' </summary>
    Private Function CorFecha(Fecha As String) As String
        Select Case Len(Fecha)
            Case 6
                CorFecha = CFECHA(CFECHA(Fecha))
            Case 8
                CorFecha = CFECHA(Fecha)
            Case 10
                CorFecha = LFECHA(Fecha)
            Case Else
                If IsDate(Fecha) Then
                    CorFecha = LFECHA(Format(CDate(Fecha), "dd/MM/yyyy"))
                Else
                    CorFecha = "      "
                End If
        End Select
    End Function
    ''' <summary>
    ''' Writes a memo at a given position with the header that GetMemoB checks: 4-byte length,
    ''' 4-byte record number, byte 255, then the data.
    ''' </summary>
    Private Sub PutMemoRebuild(Writer As BinaryWriter, InsPos As Long, xNreg As Integer, Campo As Integer, Texto() As Byte)
        If Texto.Length > 0 Then
            Writer.BaseStream.Seek(InsPos, SeekOrigin.Begin)
            Writer.Write(Texto.Length)
            Writer.Write(xNreg)
            Dim TB As Byte = 255
            Writer.Write(TB)
            Writer.Write(Texto)
        Else
            InsPos = -1
        End If
        ' The field stores the position plus 1, so 0 means no memo and readers seek to the stored
        ' value minus 1.
        PutInteger(xNreg, Campo, InsPos + 1)
    End Sub

    ''' <summary>
    ''' Appends a memo at the end of the memo file and stores its position plus 1 in the field; a
    ''' missing or empty array stores 0.
    ''' </summary>
    Private Sub PutMemo(xNreg As Integer, Campo As Integer, BB() As Byte)
        Dim InsPos As Long = -1
        If Not IsNothing(BB) Then
            If BB.Length > 0 Then
                Dim Cant As Long

                ' Header plus data; for example, 20 bytes need 29.
                Cant = 4 + 4 + 1 + BB.Length ' 9

                Dim newLength As Long = Memo.FStream.Length + Cant
                EnsureSupportedFileSize(newLength, "Archivo memo")

                Memo.Lock(0, 0)
                Try
                    ' The file is extended first and the record is written where the old end was.
                    ' Example: file of 100 bytes, 20-byte memo: new length 129, InsPos 100, stored
                    ' pointer 101.
                    Memo.FStream.SetLength(newLength)

                    InsPos = Memo.FStream.Length - Cant
                    Memo.Writer.BaseStream.Seek(InsPos, SeekOrigin.Begin)
                    Memo.Writer.Write(BB.Length)
                    Memo.Writer.Write(xNreg)

                    Dim TB As Byte = 255
                    Memo.Writer.Write(TB)
                    Memo.Writer.Write(BB)

                Finally
                    Memo.Unlock(0, 0)
                End Try

                PutInteger(xNreg, Campo, InsPos + 1)
            Else
                PutInteger(xNreg, Campo, 0)
            End If
        Else
            PutInteger(xNreg, Campo, 0)
        End If

    End Sub
    ''' <summary>
    ''' Replaces a record's memo. If the new bytes fit in the old slot, they are written in place;
    ''' otherwise the old slot is blanked and the memo is appended with PutMemo.
    ''' </summary>
    Private Sub UpdateMemo(xNreg As Integer, Campo As Integer, Texto() As Byte)
        Dim Pos As Long, OldLen As Integer, OK As Boolean
        Dim LockState As New LockRetryState(DataFileName, "NSW", "UpdateMemo", AddressOf HeldLocks)

        Pos = GetLongInteger(xNreg, Campo)
        If Pos <> GetInteger(xNreg, Campo) Then
        End If
        ' A pointer past the end of the memo file is treated as no memo.
        If Pos > Memo.FStream.Length Then Pos = 0
        Dim memonreg As Integer = 0
        If Pos > 0 Then

            Memo.Read.BaseStream.Seek(Pos - 1, SeekOrigin.Begin)

            Do
                Try
                    OldLen = Memo.Read.ReadInt32
                    ' OldLen becomes -1 when the data would run past the file end, the record
                    ' number differs, or the marker byte is not 255, so a foreign or damaged slot
                    ' is never reused.
                    If OldLen + Memo.FStream.Position > Memo.FStream.Length Then
                        OldLen = -1
                    End If
                    If Memo.Read.ReadInt32 <> xNreg Then OldLen = -1
                    If Memo.Read.ReadByte <> 255 Then OldLen = -1
                Catch ex As Exception
                    ' Read failures go to LockState.Retry and the header is read again.
                    LockState.Retry(ex)
                    Continue Do
                End Try
                Exit Do
            Loop
            OK = True
            ' In-place writing needs non-empty new bytes no longer than the old slot.
            If IsNothing(Texto) Then OK = False Else If Texto.Length = 0 Then OK = False Else If OldLen < Texto.Length Then OK = False
            Memo.Read.BaseStream.Seek(Pos - 1, SeekOrigin.Begin)

            If Not (OK) Then
                ' Blanking writes a zero length, record 0 and marker 0, then zeros over the data,
                ' so GetMemoB rejects the old slot.
                If OldLen > 0 Then
                    Memo.Lock(Pos - 1, OldLen + 9)
                    Try
                        Memo.Writer.Write(memonreg)
                        Memo.Writer.Write(memonreg)
                        Memo.Writer.Write(CByte(0))
                        Dim B(OldLen - 1) As Byte

                        Memo.Writer.Write(B)
                    Finally
                        Memo.Unlock(Pos - 1, OldLen + 9)
                    End Try
                End If
                ' Appends the new bytes, or stores 0 for missing or empty bytes.
                PutMemo(xNreg, Campo, Texto)
            Else
                Memo.Lock(Pos - 1, OldLen + 9)
                Try
                    Memo.Writer.Write(OldLen)
                    Memo.Writer.Write(xNreg)
                    Memo.Writer.Write(CByte(255))
                    ' The old length is kept and shorter text is padded with spaces; for example,
                    ' OldLen 10 and 6 new bytes add 4 bytes of 32, and reads return all 10.
                    If Texto.Length < OldLen Then
                        Dim z() As Byte, Texto2() As Byte
                        ReDim z(OldLen - 1 - Texto.Length)
                        Dim I As Integer
                        For I = 0 To z.GetUpperBound(0)
                            z(I) = 32
                        Next
                        ReDim Texto2(OldLen - 1)
                        Texto.CopyTo(Texto2, 0)
                        z.CopyTo(Texto2, Texto.Length)
                        Memo.Writer.Write(Texto2)
                    Else
                        Memo.Writer.Write(Texto)
                    End If
                Finally
                    Memo.Unlock(Pos - 1, OldLen + 9)
                End Try
            End If
        Else
            PutMemo(xNreg, Campo, Texto)
        End If

    End Sub
    Private Function GetMemo(xNreg As Integer, Campo As Integer) As String
        Dim B() As Byte

        B = GetMemoB(xNreg, Campo)
        If IsNothing(B) Then
            Return ""
        End If
        Return Encod.GetString(B)

    End Function
    ''' <summary>
    ''' Reads a memo's bytes, returning Nothing when the pointer is 0 or beyond the file, or when
    ''' the header check fails. CheckNREG False accepts a slot written for another record.
    ''' </summary>
    Private Function GetMemoB(xNreg As Integer, Campo As Integer, Optional CheckNREG As Boolean = True) As Byte()
        Dim Pos As Long, B() As Byte, BT As Byte
        Dim LockState As New LockRetryState(DataFileName, "NSW", "GetMemoB", AddressOf HeldLocks)

        Dim MemoNreg As Integer = 0
        Dim LenMemo As Integer

        Pos = GetLongInteger(xNreg, Campo)
        If Pos = 0 Then Return Nothing
        If Pos > Memo.FStream.Length Then Return Nothing
        LockCount = 0

        Do
            Try
                Memo.Read.BaseStream.Seek(Pos - 1, SeekOrigin.Begin)
                LenMemo = Memo.Read.ReadInt32 '4 Len
                MemoNreg = Memo.Read.ReadInt32 '4 Nreg
                If CheckNREG = True Then
                    If MemoNreg <> xNreg Then Return Nothing
                End If
                BT = Memo.Read.ReadByte           'CONTROL BYTE 
                If BT <> 255 Then Return Nothing
                ' Rejects lengths that run past the file end or are zero or negative.
                If LenMemo + Memo.FStream.Position > Memo.FStream.Length Then Return Nothing
                If LenMemo <= 0 Then Return Nothing
                B = Memo.Read.ReadBytes(LenMemo)
                Dim B2(3) As Byte
                ' A 4-byte all-zero payload is treated as no memo.
                If System.Linq.Enumerable.SequenceEqual(B2, B) Then Return Nothing
                Return B
            Catch ex As Exception
                LockState.Retry(ex)
                Continue Do
            End Try
            Exit Do
        Loop

    End Function
    Private Function GetImagen(xNreg As Integer, Campo As Integer) As String
        Dim B() As Byte

        B = GetImagenB(xNreg, Campo)
        If IsNothing(B) Then
            Return ""
        End If
        Return Encod.GetString(B)

    End Function
    ''' <summary>
    ''' Reads the image bytes found through GetPDFData. The stored offset is 1-based and is clamped
    ''' to at least 1.
    ''' </summary>
    Private Function GetImagenB(xNreg As Integer, Campo As Integer) As Byte()
        Dim B() As Byte
        Dim Dat As PDFData

        Dat = GetPDFData(xNreg, Campo)
        If Dat.Length = 0 Then
            Return Nothing
        End If
        If Dat.Offset < 1 Then Dat.Offset = 1
        If Dat.Offset + Dat.Length > PDF.FStream.Length + 2 Then Return Nothing

        PDF.Read.BaseStream.Seek(Dat.Offset - 1, SeekOrigin.Begin)
        B = PDF.Read.ReadBytes(Dat.Length)
        Return B
    End Function

    Private Sub PutImage(xNreg As Integer, Campo As Integer, Texto As String)
        If Texto = "" Then
            PutPDFData(xNreg, Campo, 0, 0)
        Else
            PutImageB(xNreg, Campo, Encod.GetBytes(Texto))
        End If
    End Sub
    ''' <summary>
    ''' Appends the bytes at the current end of the image file and records that position and length.
    ''' </summary>
    Private Sub PutImageB(xNreg As Integer, Campo As Integer, b() As Byte)
        Dim InsPos As Long = PDF.FStream.Length
        PDF.Write(b, InsPos)

        PutPDFData(xNreg, Campo, InsPos, b.Length)
    End Sub
    ''' <summary>
    ''' Stores image bytes: missing bytes change nothing; an empty slot or a slot too small for the
    ''' new bytes leads to appending, while a large enough slot is overwritten in place.
    ''' </summary>
    Private Sub UpdateImage(xNreg As Integer, Campo As Integer, Image() As Byte)
        Dim IsOverWrite As Boolean = False
        Dim Dat As PDFData, PosR As Double

        Dat = GetPDFData(xNreg, Campo)
        If IsNothing(Image) Then Return

        If Dat.Length = 0 Then
            'insert new foto
        Else
            If Dat.Length < Image.Length Then
                DeleteImage(xNreg, Campo)
            Else
                IsOverWrite = True
            End If
        End If
        If Not IsNothing(Image) Then

            ' When overwriting, a shorter image records its own length, and the old bytes past it
            ' stay in the file.
            If Not (IsOverWrite) Then PosR = PDF.FStream.Length Else PosR = Dat.Offset - 1

            LockCount = 0
            PDF.Write(Image, PosR)
            PutPDFData(xNreg, Campo, PosR, Image.Length)
        Else
            PutPDFData(xNreg, Campo, 0, 0)
        End If
    End Sub
    ''' <summary>
    ''' Zero-fills the image's stored bytes; the recorded offset and length are left as they were.
    ''' </summary>
    Private Sub DeleteImage(xNreg As Integer, Campo As Integer)
        Dim DAT As PDFData
        DAT = GetPDFData(xNreg, Campo)
        If DAT.Length < 1 Then Return
        Dim B() As Byte
        ReDim B(DAT.Length - 1)
        PDF.Write(B, DAT.Offset - 1)
    End Sub
    ''' <summary>
    ''' Moves to the last record: in a filter, the last entry of Nregs (error 16 when empty);
    ''' otherwise the last key of the current index under the key-file lock.
    ''' </summary>
    Public Sub MoveLast()
        Dim LockState As Boolean = m_LockOn
        Try
            If m_FilterOn Then
                FilterCount = UBound(Nregs)
                If FilterCount > 0 Then NREG = Nregs(FilterCount) : ErroIdx = 0 Else NREG = 0 : ErroIdx = 16
            Else
                LockKeyFile()
                NREG = get_LAST(m_index)
                MustRestorePosition = False
                If Not LockState Then UnlockKeyFile()
            End If
        Finally
            If Not (LockState) AndAlso m_LockOn Then UnlockKeyFile()
        End Try
    End Sub
    ''' <summary>
    ''' In a filter, steps back through Nregs and stops at entry 1 with error 13. Otherwise it
    ''' either steps back in the index or, right after Update changed keys, searches for the key
    ''' just before the saved snapshot.
    ''' </summary>
    Public Sub MovePrevious()
        Dim lockstate As Boolean = m_LockOn
        Try
            If m_FilterOn Then
                If FilterCount > 1 Then
                    FilterCount -= 1
                    NREG = Nregs(FilterCount) : ErroIdx = 0
                Else
                    ErroIdx = 13
                End If
            Else
                LockKeyFile()
                ' The saved snapshot is used once, then cleared.
                If MustRestorePosition Then
                    NREG = search_previous_before(SavePosition.Index, Encod.GetBytes(SavePosition.Key), 9999999)
                    MustRestorePosition = False
                Else
                    NREG = GET_previous()
                End If
                If Not LockState Then UnlockKeyFile()
            End If
        Finally
            If Not (LockState) AndAlso m_LockOn Then UnlockKeyFile()
        End Try

    End Sub
    ''' <summary>
    ''' Total returned by GetRecordCountInt, without subtracting the count that RecordCount
    ''' subtracts.
    ''' </summary>
    Public Function MaxRecords() As Integer
        Return GetRecordCountInt()
    End Function
    ''' <summary>
    ''' With a filter active, the upper bound of Nregs; otherwise -1 when closed, or the total minus
    ''' mh.del_nreg_counter.
    ''' </summary>
    Public ReadOnly Property RecordCount As Integer
        Get
            If m_FilterOn Then
                Return UBound(Nregs)
            Else
                If Not IsOpened Then Return -1
                Return GetRecordCountInt() - mh.del_nreg_counter
            End If

        End Get
    End Property
    Public ReadOnly Property FieldCount As Integer
        Get
            Return TP
        End Get
    End Property

    Public Sub CloseDB()

        CloseDB(False)
    End Sub
    ''' <summary>
    ''' Releases image, memo, data and key locks before closing the files. Each step gets its own
    ''' CleanupAttempt call sharing ex, and ReportCleanupError receives ex after the Finally.
    ''' </summary>
    Private Sub CloseDB(NoReindex As Boolean)
        Dim ex As Exception = Nothing

        Try

            If PDF IsNot Nothing Then CleanupAttempt(Sub() PDF.Unlock(0, 0), ex)
            If Memo Is Nothing = False Then CleanupAttempt(Sub() Memo.Unlock(0, 0), ex)
            CleanupAttempt(AddressOf UnlockDataFile, ex)
            CleanupAttempt(AddressOf UnlockKeyFile, ex)

            CleanupAttempt(AddressOf CloseDataFile, ex)
            CleanupAttempt(AddressOf CloseKeyFile, ex)
            If IsNothing(Memo) = False Then CleanupAttempt(Sub() Memo.Close(), ex)
            If IsNothing(PDF) = False Then CleanupAttempt(Sub() PDF.Close(), ex)

        Finally
            ' The Finally clears every stream reference and all lock, open and filter state, so
            ' the object reads as closed even if a close step threw.
            DataBRead = Nothing
            DataBWrite = Nothing
            DataFStream = Nothing
            LockFStream = Nothing
            KeyBRead = Nothing
            KeyBWrite = Nothing
            KeyFStream = Nothing
            Memo = Nothing
            PDF = Nothing
            m_DataWriteLocked = False
            m_DataLockStart = 0
            m_DataLockLength = 0
            m_LockOn = False
            m_LockStart = 0
            m_LockLength = 0
            IsLocked = False
            IsOpened = False
            m_FilterOn = False
            ' The cached record belongs to the closed file.
            NRegA = 0

        End Try

        ReportCleanupError(ex)

    End Sub

    ''' <summary>
    ''' Reopens the same data file, using m_TableDir when it is set and otherwise the assembly
    ''' loaded from AssemblyCodeBase.
    ''' </summary>
    Private Sub ReOpenDB()
        If IsNothing(m_TableDir) = False Then
            OpenFile(DataFileName, m_TableDir)
        Else
            Dim aa As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(AssemblyCodeBase)
            OpenFile(DataFileName, aa)
        End If
    End Sub

End Class
