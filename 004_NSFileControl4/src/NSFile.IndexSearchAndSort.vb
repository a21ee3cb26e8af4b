' Maintains the paged key index kept in the key file and sorts the record list. Index pages are
' 1024-byte blocks: byte 0 is 0 on a leaf page, bytes 1-2 hold an Int16 entry count, and entries
' start at byte 3, each being the key bytes followed by a 4-byte record or child pointer. The
' searches descend from the root at index_offset, loading one page per level into PageData, and
' leave the path in KeyOffsets, node_pointer, node_records and bottom_node; they report the
' outcome through ErroIdx (0 found, 12 or 13 for a neighbouring entry, 15 end of index, 16 empty
' node). remove_key, substitute_key and replace_key need that saved path to edit pages and push
' first-key changes up to parent levels, while GetNregKey walks the whole tree for the entry that
' points at a given record. Sort reorders Nregs, the list of non-deleted records, by one field, an
' ABS field or several concatenated fields.
Option Explicit On
Option Compare Binary
Imports System.Text
Imports System.IO

Partial Public Class NSFile
    Implements IDisposable

    'KEY file operations

    Private Sub PutKeyDataB(xKeyOffset As Int32, xPData() As Byte)
        ' Each failed seek or write is passed to retry.Retry and the whole write is attempted
        ' again. The loop therefore ends only after a write that raises nothing, or when Retry
        ' itself throws.
        Dim retry As New LockRetryState(DataFileName, "NSC", "PutKeyDataB", AddressOf HeldLocks)
        Dim KeyFLength As Int64 = KeyFStream.Length

        Do
            Try
                ' Key file offsets are 1-based throughout this class, so every seek subtracts one.
                KeyBWrite.BaseStream.Seek(xKeyOffset - 1, SeekOrigin.Begin)
                KeyBWrite.Write(xPData)
            Catch ex As Exception
                retry.Retry(ex)
                Continue Do
            End Try
            Exit Do
        Loop

    End Sub
    ''' <summary>
    ''' Takes Offset relative to the page multiple MultIdx*PageSize and compares that remainder with
    ''' index_offset(1). It returns 0 when they match, otherwise the negated difference.
    ''' </summary>
    Private Function CheckOffset2(Offset As Int32) As Int32
        Dim MultIdx As Int32 = Offset / NsFileHelpers.PageSize
        If Offset - (MultIdx * NsFileHelpers.PageSize) <> index_offset(1) Then
            Return (Offset - (MultIdx * NsFileHelpers.PageSize) - index_offset(1)) * -1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Writes only the two bytes of the Int16 count at the 1-based xKeyOffset, with no retry around
    ''' the write.
    ''' </summary>
    Private Sub PutRecordCount(xKeyOffset As Int32, Count As Int16)
        KeyBWrite.BaseStream.Seek(xKeyOffset - 1, SeekOrigin.Begin)
        KeyBWrite.Write(Count)
    End Sub
    ''' <summary>
    ''' Deletes the entry at node_pointer(Pcounter) from the page at level Pcounter. It needs
    ''' KeyOffsets and node_pointer to still hold the path left by the last search, because it
    ''' recurses on Pcounter - 1 using the parent's pointer.
    ''' </summary>
    Private Sub remove_key(idx As Integer, Pcounter As Int32)

        ' Level -1 is reached only after the root itself became empty; ErroIdx 16 tells
        ' replace_key about it, and replace_key clears it.
        If Pcounter < 0 Then
            ErroIdx = 16
            Return
        End If

        ' start is the zero-based byte of the entry and nend the byte just past it. With an
        ' index_size of 6 the entry is 10 bytes long, so node_pointer 2 gives start 23 and nend
        ' 33.
        Dim start As Int32 = (index_size(idx) + 4) * node_pointer(Pcounter) + 3
        Dim nend As Int32 = start + index_size(idx) + 4
        ' The page is reloaded from its recorded offset so the shift starts from the stored bytes,
        ' not whatever a later traversal left in PageData.
        GetKeyData(KeyOffsets(Pcounter), Pcounter)
        ' Moves every byte after the removed entry, up to byte 1022, down by one entry length. In
        ' the example that copies 990 bytes from 33 to 23.
        Array.Copy(PageData(Pcounter), nend, PageData(Pcounter), start, 1023 - nend)
        node_records(Pcounter) = GetNumRecs(Pcounter) - 1
        SetNumRecs(Pcounter, node_records(Pcounter))
        PutKeyDataB(KeyOffsets(Pcounter), PageData(Pcounter))

        ' An emptied node must disappear from its parent, so the parent's entry that points here
        ' is removed the same way.
        If node_records(Pcounter) = 0 Then
            remove_key(idx, Pcounter - 1)
        Else
            ' When the first entry went, the node's new first key now starts at byte 3. It is
            ' copied out and written into the parent's separator entry.
            If node_pointer(Pcounter) = 0 Then
                Dim YKey(index_size(idx) - 1) As Byte
                Array.Copy(PageData(Pcounter), 3, YKey, 0, index_size(idx))
                substitute_key(idx, Pcounter - 1, YKey)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves RecNo's index entry from OKey to NKey by removing the old entry and inserting a new
    ''' one. It returns False only when the exact entry was not found and the record is marked
    ''' deleted.
    ''' </summary>
    Private Function replace_key(Key As Int32, RecNo As Int32, OKey() As Byte, NKey() As Byte) As Boolean

        ' Update the record pointer.
        ' (again, it expects the correct record to have been input ...
        ' if the index isn't unique, the correct record will be found.)

        ErroIdx = 0

        'If Key is unique, OkeyLine must exist
        If RecNo = search_EXACT_KEY(Key, OKey, RecNo) Then   'This method also may recalc bottom_node
            ' search_EXACT_KEY left bottom_node and node_pointer on the matching entry, which is
            ' what remove_key deletes.
            remove_key(Key, bottom_node)
            ' Error 16 only means the root page emptied during the removal; the insert that
            ' follows still has to run.
            If ErroIdx = 16 Then
                ErroIdx = 0
            End If
            ins_key(Key, NKey, RecNo)
        Else
            'If key is NOT unique the OkeyLine 'MUST' exist otherwise
            'removed normally
            'Or removed from a LOCKED special DUPKEY
            'In the last case, it is UNLOCKED afterwards (perhaps by
            'calling function that placed original lock was released).

            If (IsAnulado(RecNo)) Then Return False

            ' OKey did not lead to RecNo, so the key actually stored for RecNo is fetched with a
            ' scan of the whole tree. That key is searched and removed instead.
            Dim Basekey() As Byte = GetNregKey(Key, RecNo)
            If Not IsNothing(Basekey) Then
                If RecNo = search_EXACT_KEY(Key, Basekey, RecNo) Then
                    remove_key(Key, bottom_node)
                    If ErroIdx = 16 Then
                        ErroIdx = 0
                    End If
                End If
            End If
            ' The new key is inserted even when no old entry was found or removed.
            ins_key(Key, NKey, RecNo)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Only bumps del_nreg_counter in the key file header, reading and rewriting the header around
    ''' the change.
    ''' </summary>
    Private Sub save_deleted_key(NNreg As Int32)
        mh = GetKeyDataMh()
        mh.del_nreg_counter += 1
        PutKeyDataMH(mh)
    End Sub
    ''' <summary>
    ''' Positions on the entry whose key equals dato and whose pointer is RecNo, returning RecNo on
    ''' success. Otherwise it returns the record of the entry it stopped on. The walk treats equal
    ''' keys as ordered by record number: a first hit above RecNo, or a walk back to a record at or
    ''' below RecNo, ends the search.
    ''' </summary>
    Private Function search_EXACT_KEY(Key As Int32, dato() As Byte, RecNo As Int32) As Int32

        ' After execution, 'bottom_node' will contain last the node searched
        ' and index node_pointer(bottom_node) will contain either
        ' the pointer to the record or to the next higher node.
        '
        ' In succesfull cases, node_pointer(bottom_node) will point to the
        ' required record

        Dim X1, X2 As Int32

        ' search_key expects ErroIdx to be 0 on entry, so it is reset here.
        ErroIdx = 0
        X2 = search_key(Key, dato)
        If ErroIdx <> 0 Then Return X2 'LOOK OUT, it could be an error cause; not searched there
        ' A first match equal to RecNo or above it ends the search at once; only a smaller record
        ' means RecNo may lie further along the run of equal keys.
        If RecNo = X2 Then 'The very first one
            Return X2
        ElseIf X2 > RecNo Then
            Return X2
        Else
            Dim bFound As Boolean
            If X2 <> RecNo Then
                ' X1 is the leaf level; every later comparison reads the key at node_pointer(X1)
                ' on that level's page.
                X1 = bottom_node
                Dim z As Integer
                Do
                    X2 = get_next(Nothing, Nothing)
                    ' Once the current key differs from dato, the run of duplicates is over
                    ' without RecNo. The search steps back onto the last equal entry and reports
                    ' 12.
                    If Not BCompareEqual(dato, PageData(X1), 3 + node_pointer(X1) * (KEY_SIZE + 4)) Then
                        ErroIdx = 12
                        Return GET_previous()
                    End If

                    If X2 = RecNo Then
                        bFound = True
                        Exit Do

                    ElseIf ErroIdx = 15 Then
                        'The key data isn't intresting: WE WANT THE EXACT_KEY
                        Return X2

                    Else
                        ' After 100 single steps the search jumps a whole page at a time, testing
                        ' each new page's first entry, so very long duplicate runs are not walked
                        ' entry by entry.
                        z += 1
                        'We disable this error or big multikeys (+100 dpl times for most fields) will generate errors
                        If z > 100 Then
                            Do
                                ' GET_NEXT_PAGE is given the parent level X1 - 1, so the next leaf
                                ' is reached through the parent's next pointer.
                                GET_NEXT_PAGE(X1 - 1)
                                z += 1
                                If ErroIdx = 15 Then
                                    'The key data isn't intresting: WE WANT THE EXACT_KEY
                                    ' No page follows, so the last page is searched back from its end.
                                    node_pointer(X1) = GetNumRecs(X1)
                                    ' Walks backward from the end of the last page until it
                                    ' reaches a record at or below RecNo, the start of the index
                                    ' (13), or a different key.
                                    Do
                                        X2 = GET_previous()
                                        If X2 <= RecNo OrElse ErroIdx = 13 OrElse Not BCompareEqual(dato, PageData(X1), 3 + node_pointer(X1) * (KEY_SIZE + 4)) Then Return X2
                                    Loop
                                Else
                                    ' The new page is read from its first entry so its first key
                                    ' and record can be compared with dato and RecNo.
                                    node_pointer(X1) = 0
                                    X2 = get_next(Nothing, Nothing)
                                    If Not BCompareEqual(dato, PageData(X1), 3 + node_pointer(X1) * (KEY_SIZE + 4)) Then
                                        ' The new page starts with another key, so RecNo, if
                                        ' present, lies back on the earlier page. The walk goes
                                        ' back until RecNo, an equal key with a record at or below
                                        ' RecNo, or the start.
                                        Do
                                            X2 = GET_previous()
                                            If X2 = RecNo Then
                                                Return X2
                                            ElseIf (BCompareEqual(dato, PageData(X1), 3 + node_pointer(X1) * (KEY_SIZE + 4)) AndAlso X2 <= RecNo) Then
                                                Return X2
                                            ElseIf ErroIdx = 13 Then 'EOF
                                                Return X2   'return normed value
                                            End If
                                        Loop
                                    ElseIf X2 = RecNo Then
                                        Return X2
                                    ElseIf X2 >= RecNo Then
                                        ' The first record on this page is already past RecNo, so
                                        ' the search steps back until it reaches a record at or
                                        ' below RecNo.
                                        Do
                                            X2 = GET_previous()
                                            If X2 = RecNo Then
                                                Return X2
                                            ElseIf X2 <= RecNo Then
                                                Return X2
                                            ElseIf ErroIdx = 13 Then 'EOF
                                                Return X2   'return normed value
                                            End If
                                        Loop
                                    End If
                                End If
                            Loop
                        End If
                    End If
                Loop
            Else
                bFound = True
            End If

            ' bFound is set only when get_next landed on RecNo.
            If bFound Then Return RecNo

        End If

    End Function
    ''' <summary>
    ''' Binary search inside a branch page. It returns the child pointer of the last entry whose key
    ''' is at or below dato, or of the first entry of a run equal to dato, and entry 0 when dato is
    ''' below every key. node_pointer(Pcounter) records the chosen entry for later path edits.
    ''' </summary>
    Private Function SEARCH_findpath(Pcounter As Int32, dato() As Byte, Data_Key_Lgth As Int32) As Int32

        'If ErroIdx = 13 the key found is minor than search key:
        'need to 'INCREASE' pointer
        'If ErroIx = 12 the key found is major than search key:
        'need to 'REDUCE' pointer

        Dim loptr As Int32
        Dim hiptr As Int32
        Dim inc As Int32
        Dim NumRecs As Int32

        'Get actual number of keys in NODE
        NumRecs = GetNumRecs(Pcounter)

        ' Only an empty root is reported as an error; it returns 0 as the offset.
        If NumRecs = 0 And Pcounter = 0 Then
            ErroIdx = 16
            Return Nothing  'Should never happen
        End If

        'Now DO binary search for the pointer
        loptr = 0
        ' Entries are addressed by index; byte position is 3 + Data_Key_Lgth * index.
        hiptr = NumRecs - 1

        Do
            inc = (hiptr - loptr) \ 2 + loptr

            ' An equal key may be one of several equal separators, so the search steps left to the
            ' first equal entry. For keys B, C, C, C probed at index 2, it stops with loptr 1.
            If BCompareEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * inc) Then
                Do
                    inc = inc - 1
                    If inc < 0 Then 'This is a mistake
                        loptr = 0
                        Exit Do
                    End If
                    If Not BCompareEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * inc) Then
                        loptr = inc + 1
                        Exit Do
                    End If
                Loop

                Exit Do
            Else
                ' When dato sorts below the middle entry the upper bound moves down; otherwise the
                ' lower bound moves up.
                If BCompareLT(dato, PageData(Pcounter), 3 + Data_Key_Lgth * inc) Then '[inc] < dato then hiptr = inc
                    hiptr = inc
                Else
                    loptr = inc
                End If
            End If

            ' With keys A, C, E, G and dato D, the search goes loptr 0/hiptr 3 to loptr 1 (C) and
            ' then hiptr 2 (E). D is not at or above E, so loptr stays 1 and C's child is
            ' followed.
            If hiptr - loptr <= 1 Then
                If BCompareGTorEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * hiptr) Then
                    loptr = hiptr
                ElseIf BCompareGT(dato, PageData(Pcounter), 3 + Data_Key_Lgth * loptr) Then
                Else
                    loptr = loptr
                End If
                Exit Do
            End If
        Loop

        ' The child pointer sits right after the key, at entry start + KEY_SIZE.
        Dim Y As Int32 = System.BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * loptr + KEY_SIZE)

        ' The entry count and chosen index are saved for this level, so later code can tell
        ' whether this level is on its last entry.
        node_records(Pcounter) = GetNumRecs(Pcounter)
        node_pointer(Pcounter) = loptr
        Return Y
    End Function
    ''' <summary>
    ''' Full descent from the root to a leaf. It returns the record pointer of the entry matching
    ''' dato, or of the nearest entry with ErroIdx 12 or 13. It also reports 15 when dato lies
    ''' beyond the last key of the whole index, and 16 for an empty leaf.
    ''' </summary>
    Private Function search_generic(Key As Int32, dato() As Byte) As Int32

        ' After execution, 'bottom_node' will contain last the node searched
        ' and index node_pointer(bottom_node) will contain either
        ' the pointer to the record or to the next higher node.
        '
        ' In succesfull cases, node_pointer(bottom_node) will point to the
        ' required record

        Dim loptr, hiptr, inc, ptr, xRecord As Int32
        ' KEY_SIZE is set from the index so the shared compare helpers and get_next use this
        ' index's key width.
        Dim Offset As Int32 = index_offset(Key)
        Dim Data_Key_Lgth As Int32 = index_size(Key) + 4      'Pointer+key
        Dim AccumulateRecords, xCnt, xCnt2 As Int32
        Dim skip As Boolean
        Dim yKey_K, yX, yCtrlAccumRecs As Int32

        KEY_SIZE = index_size(Key)

        ptr = 0
        Do 'Start on top and work down. Every loop, the program reads a new node
            ' Each level's page and its file offset are kept by depth, which is the path
            ' remove_key and substitute_key later walk upward.
            GetKeyData(Offset, ptr)
            KeyOffsets(ptr) = Offset
            If PageData(ptr)(0) = 0 Then
                'it is a 'bottom' node (terminal node). Search for the record pointer.

                AccumulateRecords = GetNumRecs(ptr)
                ' With ErroIdx 16 the descent stops, and the entry-0 pointer of the page is still
                ' read below.
                If AccumulateRecords = 0 Then 'This is a mistake!
                    ErroIdx = 16  'Should never happen
                    Exit Do
                End If

                'Binary search within the node
                loptr = 0
                hiptr = AccumulateRecords - 1

                Do
                    inc = (hiptr - loptr) \ 2 + loptr
                    ' Keeps loptr on an entry below dato and hiptr on one at or above it, until
                    ' the two are adjacent.
                    If BCompareGT(dato, PageData(ptr), 3 + Data_Key_Lgth * inc) Then
                        loptr = inc
                    Else
                        hiptr = inc
                    End If
                    ' Exact matches win first: loptr before hiptr, so with duplicates the left one
                    ' is taken.
                    If hiptr - loptr <= 1 Then
                        If BCompareEqual(dato, PageData(ptr), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 0
                            xRecord = loptr
                            Exit Do
                        ElseIf BCompareEqual(dato, PageData(ptr), 3 + Data_Key_Lgth * hiptr) Then
                            ErroIdx = 0
                            xRecord = hiptr
                            Exit Do
                        ElseIf BCompareGT(dato, PageData(ptr), 3 + Data_Key_Lgth * hiptr) Then
                            ' dato is above the highest candidate; entry hiptr is the closest
                            ' lower entry.
                            ErroIdx = 12

                            xRecord = hiptr

                            ' At a leaf's last entry, the result is EOF only if every ancestor
                            ' level is also on its last entry (count = pointer + 1). Otherwise a
                            ' later leaf exists and may start with dato.
                            If xRecord = AccumulateRecords - 1 Then
                                skip = True
                                For xCnt2 = ptr - 1 To 0 Step -1
                                    If node_records(xCnt2) <> node_pointer(xCnt2) + 1 Then
                                        skip = False : Exit For
                                    End If
                                Next
                                If skip Then
                                    ErroIdx = 15 'EOF
                                Else
                                    ' The leaf offset, the index and the whole path are saved,
                                    ' because get_next will move them onto the following leaf.
                                    yKey_K = Offset
                                    yX = xRecord
                                    bottom_node = ptr
                                    node_records(ptr) = GetNumRecs(ptr)
                                    node_pointer(ptr) = xRecord
                                    Dim yAux1_ptr(ptr) As Int32
                                    Dim yAux2_ptr(ptr) As Int32
                                    For yCtrlAccumRecs = 0 To ptr
                                        yAux1_ptr(yCtrlAccumRecs) = node_pointer(yCtrlAccumRecs)
                                        yAux2_ptr(yCtrlAccumRecs) = KeyOffsets(yCtrlAccumRecs)
                                    Next

                                    ' Peeks at the next leaf: if its first entry equals dato, that
                                    ' entry becomes the result with ErroIdx 0.
                                    xCnt = get_next(Nothing, Nothing)
                                    If BCompareEqual(dato, PageData(ptr), 3) Then
                                        xRecord = 0
                                        ErroIdx = 0
                                    Else
                                        ' No match there, so the original leaf page and path are
                                        ' restored and the result stays at the last entry with
                                        ' ErroIdx 12.
                                        GetKeyData(yKey_K, ptr)
                                        xRecord = yX

                                        For yCtrlAccumRecs = 0 To ptr
                                            node_pointer(yCtrlAccumRecs) = yAux1_ptr(yCtrlAccumRecs)
                                            KeyOffsets(yCtrlAccumRecs) = yAux2_ptr(yCtrlAccumRecs)
                                        Next

                                        ErroIdx = 12
                                    End If
                                End If
                            End If

                            Exit Do

                        ElseIf BCompareGT(dato, PageData(ptr), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 12 'Found value is smaller. Should be larger
                            xRecord = loptr
                            Exit Do
                        ElseIf BCompareLT(dato, PageData(ptr), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 13 'Found value is larger.
                            xRecord = loptr
                            Exit Do
                        End If
                    End If
                Loop

                Exit Do
            Else
                Offset = SEARCH_findpath(ptr, dato, Data_Key_Lgth)
                ptr = ptr + 1
            End If
        Loop

        ' The record pointer follows the key bytes of the chosen entry.
        Dim Y As Int32 = System.BitConverter.ToInt32(PageData(ptr), 3 + Data_Key_Lgth * xRecord + KEY_SIZE)

        bottom_node = ptr
        ' The count is taken straight from bytes 1-2 of the page now loaded at this level.
        node_records(ptr) = CInt(System.BitConverter.ToInt16(PageData(ptr), 1))
        node_pointer(ptr) = xRecord

        Return Y
    End Function
    ''' <summary>
    ''' Builds per-record counts of index entries, ctrl, and the concatenated keys, XKeys, then
    ''' collects every record whose count is not exactly 1 into BadKeys items. With NNreg 0 the scan
    ''' counts every entry; other values make GetNregKey2 stop at the first entry for that record.
    ''' </summary>
    Private Sub MissingKeys(Key As Integer, NNreg As Int32, LockFile As Boolean)

        ' The lock state on entry decides whether this method may release the key file lock
        ' afterwards.
        Dim inLock As Boolean = m_LockOn

        Try
            LockCount = 0
            ' Both arrays get one slot per data record plus slot 0, so record numbers index them
            ' directly.
            Dim UBoundNumRecs As Int32 = CInt(DataFStream.Length / REGLEN)

            ReDim ctrl(UBoundNumRecs)
            ReDim XKeys(UBoundNumRecs)

            If LockFile Then LockKeyFile()

            ' The return value is ignored; what matters is the side effect on ctrl and XKeys.
            GetNregKey(Key, NNreg)

            'Obtener NO-VALIDADOS
            Dim xF As New List(Of BadKeys)
            Dim info1 As BadKeys
            For x As Int32 = 1 To UBoundNumRecs
                ' A count of 0 means no index entry points at the record; a count above 1 means
                ' several do.
                If ctrl(x) = 1 Then Continue For
                info1 = New BadKeys
                info1.Nreg = x
                info1.Count = ctrl(x)
                info1.Value = XKeys(x)
                xF.Add(info1)
            Next

            ' A lock taken here is released here; a lock the caller already held is left in place.
            If LockFile AndAlso Not inLock Then
                UnlockKeyFile()
            End If

        Finally
            ' Runs even on an exception, so a lock taken inside this method is not left set.
            If Not inLock AndAlso m_LockOn Then
                UnlockKeyFile()
            End If
        End Try

    End Sub
    Private Function GetNregKey(Key As Int32, NNreg As Int32) As Byte()
        Return GetNregKey2(Key, index_offset(Key), NNreg)
    End Function
    ''' <summary>
    ''' Recursively visits the index from the page at Offset. With NNreg above 0 it returns the key
    ''' bytes of the first entry pointing at NNreg, or Nothing. NNreg 0 and -1 are scan modes that
    ''' visit the whole tree and always end with Nothing.
    ''' </summary>
    Private Function GetNregKey2(Key As Int32, Offset As Int32, NNreg As Int32) As Byte()
        KeyBRead.BaseStream.Seek(Offset - 1, SeekOrigin.Begin)
        ' A page is always read as the full 1024 bytes, whatever its entry count.
        Dim xPData() As Byte = KeyBRead.ReadBytes(1024)

        Dim startpos As Int32 = 3
        Dim xPointer As Int32

        ' Children are searched in entry order; the first subtree that returns a key ends the
        ' search.
        If xPData(0) = 1 Then 'This is a branch
            'Read all the pointers
            For xCnt4 As Int32 = 0 To CInt(BitConverter.ToInt16(xPData, 1)) - 1
                xPointer = BitConverter.ToInt32(xPData, startpos + (xCnt4 * (index_size(Key) + 4)) + index_size(Key))
                Dim R1() As Byte = GetNregKey2(Key, xPointer, NNreg)
                If Not IsNothing(R1) Then
                    Return R1
                End If
            Next
            Return Nothing
        Else
            Dim CountNregKeyRecords As Int32 = CInt(System.BitConverter.ToInt16(xPData, 1))
            For xRecordNo As Int32 = 0 To CountNregKeyRecords - 1
                xPointer = BitConverter.ToInt32(xPData, startpos + (xRecordNo * (index_size(Key) + 4)) + index_size(Key))
                ' Check mode: each entry's key is compared with the upper-cased key rebuilt from
                ' the record it points to. Matches are counted in ctrl, and mismatches are written
                ' as report lines to SBX.
                If NNreg = -1 Then 'ctrl()&XKeys()
                    If xPointer > 0 Then '0 means 'No set' (see MissingKeys) 
                        Dim Y(index_size(Key) - 1) As Byte
                        Array.Copy(xPData, startpos + (xRecordNo * (index_size(Key) + 4)), Y, 0, index_size(Key))
                        Dim YBigUp() As Byte = ToUpper(GetBinaryKey(Key, xPointer))
                        If Not Y.SequenceEqual(YBigUp) Then
                            Dim yWhereX As Int32 = -1
                            ' For a mismatch, every record is scanned for one whose upper-cased
                            ' field 1 equals the stored key. This costs a pass over all records
                            ' per bad entry, and yWhereX stays -1 when none matches.
                            For xAux = 1 To MaxRecords()
                                If Y.SequenceEqual(ToUpper(GetBinaryData(xAux, 1))) Then
                                    yWhereX = xAux
                                    Exit For
                                End If
                            Next
                            Dim xValue As String = Encod.GetString(YBigUp)
                            ' Null bytes in an "ANULADO" value are shown as spaces in the report.
                            If xValue.StartsWith("ANULADO") Then xValue = xValue.Replace(vbNullChar, " ")
                            ' Each report line holds: stored key; current key; record found by
                            ' value; pointer; and the pointer minus that record number.
                            SBX.Append(Encod.GetString(Y) & ";" & xValue & ";" & yWhereX & ";" & xPointer & ";" & Math.Round(xPointer - yWhereX) & Environment.NewLine)
                        Else
                            ctrl(xPointer) += 1
                        End If
                    Else
                        System.Diagnostics.Debugger.Break()
                    End If
                Else

                    If xPointer = NNreg Then
                        Dim R(index_size(Key) - 1) As Byte
                        Array.Copy(xPData, startpos + (xRecordNo * (index_size(Key) + 4)), R, 0, index_size(Key))
                        Return R
                    ElseIf NNreg = 0 Then 'ctrl()&XKeys()
                        ctrl(xPointer) += 1
                        XKeys(xPointer) += Encod.GetString(xPData, startpos + (xRecordNo * (index_size(Key) + 4)), index_size(Key)) & Chr(255)
                    End If
                End If
            Next
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Like search_generic, but the leaf step first tries a direct byte search of the page. At a
    ''' leaf's last entry it only flags EOF (15) and does not look into the next leaf.
    ''' </summary>
    Private Function search_key(Key As Int32, dato() As Byte) As Int32

        'Use only for search_nextafter and search_previousbefore
        'After execution, 'bottom_node' will contain last the node searched
        'and index node_pointer(bottom_node) will contain either
        'the pointer to the record or to the next higher node.
        '
        'In succesfull cases, node_pointer(bottom_node) will point to the
        'required record
        'In any other case, it works as SEARCH_generic

        Dim loptr, hiptr As Int32
        Dim inc As Int32
        Dim xPoKeyData As Int32
        Dim xKeyPointer, Data_Key_Lgth As Int32
        Dim xCount As Int32
        Dim xCnt2 As Int32
        Dim skip As Boolean

        Data_Key_Lgth = index_size(Key) + 4

        KEY_SIZE = index_size(Key)

        xPoKeyData = -1
        ' The root offset starts the path; each branch level writes the next level's offset into
        ' KeyOffsets before the loop reads it.
        KeyOffsets(0) = index_offset(Key)
        ' The descent continues only while ErroIdx is 0, so a stale nonzero value on entry ends it
        ' after the first branch level.
        Do
            xPoKeyData = xPoKeyData + 1
            GetKeyData(KeyOffsets(xPoKeyData), xPoKeyData)
            If PageData(xPoKeyData)(0) = 0 Then 'Is a bottom node?

                'Do an exact comparation on all index, 
                '(THE MAXIMUM 'EXPECTED' LENGTH IN MATH)
                'We Expect we find a value on this file
                If dato.Length = KEY_SIZE Then
                    ' FindBAinBA matches letters in either case: a stored byte 32 above the dato
                    ' byte also counts. A '?' after the first byte of dato matches any byte. So
                    ' a hit is taken only for a counted entry that is byte-equal to dato.
                    xKeyPointer = FindBAinBA(PageData(xPoKeyData), dato, True) + 1
                    If xKeyPointer = 0 Then
                        ErroIdx = 12
                    Else
                        ' FindBAinBA's zero-based hit plus one gives xKeyPointer; an entry start
                        ' is at 3 + k*(KEY_SIZE+4). With KEY_SIZE 6, a hit at byte 23 gives
                        ' xKeyPointer 24, and 20/10 makes k = 2.
                        loptr = (xKeyPointer - 4) \ (KEY_SIZE + 4)

                        ' The hit is used only if it falls exactly on an entry start, within the
                        ' counted entries, and is byte-equal to dato. Any other hit falls through
                        ' to the binary search.
                        If loptr = ((xKeyPointer - 4) / (KEY_SIZE + 4)) AndAlso loptr < GetNumRecs(xPoKeyData) AndAlso BCompareEqual(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * loptr) Then
                            'Good position found. Work finished. 
                            'All other code in this IF aren't necessary
                            Exit Do
                        End If
                    End If
                End If

                ' An empty leaf stops the descent with 16; the pointer read below then uses
                ' whatever loptr holds.
                xCount = GetNumRecs(xPoKeyData)
                If xCount = 0 Then
                    ErroIdx = 16  'Should never happen
                    Exit Do
                End If

                'Binary search within the node
                loptr = 0
                hiptr = xCount - 1

                Do
                    inc = (hiptr - loptr) \ 2 + loptr
                    ' dato at or below the middle entry pulls hiptr down, so the bounds close on
                    ' the leftmost equal entry.
                    If BCompareLTorEqual(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * inc) Then
                        hiptr = inc
                    Else
                        loptr = inc
                    End If
                    If hiptr - loptr <= 1 Then
                        If BCompareEqual(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 0
                            Exit Do
                        ElseIf BCompareEqual(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * hiptr) Then
                            ErroIdx = 0
                            loptr = hiptr
                            Exit Do
                        ElseIf BCompareGT(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * hiptr) Then
                            ' dato is above the closest entry; the count and pointer are stored
                            ' first so the EOF test below includes this leaf.
                            ErroIdx = 12
                            loptr = hiptr
                            node_records(xPoKeyData) = GetNumRecs(xPoKeyData)
                            node_pointer(xPoKeyData) = loptr
                            If loptr = xCount - 1 Then
                                skip = False
                                ' If every level from this leaf up to the root is on its last
                                ' entry, nothing follows and ErroIdx becomes 15 (EOF).
                                For xCnt2 = xPoKeyData To 0 Step -1
                                    If node_records(xCnt2) <> node_pointer(xCnt2) + 1 Then
                                        skip = True : Exit For
                                    End If
                                Next
                                If Not skip Then
                                    ErroIdx = 15 'EOF
                                End If
                            End If

                            Exit Do
                        ElseIf BCompareGT(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 12
                            Exit Do
                        ElseIf BCompareLT(dato, PageData(xPoKeyData), 3 + Data_Key_Lgth * loptr) Then
                            ErroIdx = 13
                            Exit Do
                        End If
                    End If
                Loop

                Exit Do
            Else
                'KeyOffsets is necessary here (Ptr)
                KeyOffsets(xPoKeyData + 1) = SEARCH_findpath(xPoKeyData, dato, Data_Key_Lgth)
            End If
        Loop Until ErroIdx <> 0

        ' Reads the record pointer of the entry at loptr, then records this leaf as bottom_node
        ' with its count and position.
        Dim Y As Int32 = System.BitConverter.ToInt32(PageData(xPoKeyData), 3 + Data_Key_Lgth * loptr + KEY_SIZE)

        bottom_node = xPoKeyData
        node_records(xPoKeyData) = GetNumRecs(xPoKeyData)
        node_pointer(xPoKeyData) = loptr
        Return Y
    End Function
    ''' <summary>
    ''' Returns the zero-based index in Source where Find matches, or -1. The first byte of Find is
    ''' matched exactly or as a byte 32 higher. Later bytes may also be '?', which matches anything.
    ''' </summary>
    Private Function FindBAinBA(Source() As Byte, Find() As Byte, IsText As Boolean, Optional Start As Long = 0) As Int32
        Dim i As Int32 = FindFirstIndex(Source, Find(0), IsText, Start)
        If i = -1 Then
            Return i
        Else
            Do
                ' Each candidate start is checked from the second byte onward; on failure the scan
                ' resumes one byte after that candidate.
                If FindBAinBA2(Source, Find, i + 1, 1, IsText) Then
                    Return i
                End If
                i = FindFirstIndex(Source, Find(0), IsText, i + 1)
                If i = -1 Then
                    Exit Do
                End If
            Loop
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Returns the earliest index of Find, or, when IsText, of Find + 32, so 'A' also finds 'a' but
    ''' not the reverse.
    ''' </summary>
    Private Function FindFirstIndex(Source() As Byte, Find As Byte, IsText As Boolean, Start As Long) As Int32
        Dim i, xFind As Int32
        i = Array.IndexOf(Source, Find, CInt(Start))
        ' Bytes of 224 and above are skipped because Find + 32 would not fit in a byte.
        If IsText AndAlso Find < 224 Then
            xFind = Array.IndexOf(Source, CByte(Find + 32), CInt(Start))
            If xFind > -1 AndAlso (xFind < i Or i = -1) Then
                i = xFind
            End If
        End If
        Return i
    End Function
    ''' <summary>
    ''' Compares the remainder one byte per recursive call, so recursion depth grows with the length
    ''' of Find.
    ''' </summary>
    Private Function FindBAinBA2(Source() As Byte, Find() As Byte, Start1 As Int32, start2 As Int32, IsText As Boolean) As Boolean
        'True: are equal
        'False: are different OR are 'CONTINUING' equal and end of array is reached
        If start2 > Find.GetUpperBound(0) Then
            Return True
        ElseIf Start1 > Source.GetUpperBound(0) Then
            Return False 'continuing = endofarray
        ElseIf Find(start2) = 63 Then '?
            Return FindBAinBA2(Source, Find, Start1 + 1, start2 + 1, IsText)
        ElseIf Source(Start1) = Find(start2) Then
            Return FindBAinBA2(Source, Find, Start1 + 1, start2 + 1, IsText)
        ElseIf IsText And Source(Start1) = Find(start2) + 32 Then
            Return FindBAinBA2(Source, Find, Start1 + 1, start2 + 1, IsText)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the entry that follows (dato, RecNo) in index order, keeping ErroIdx 15 when the
    ''' index ends there.
    ''' </summary>
    Private Function search_next_after(Key As Int32, dato() As Byte, RecNo As Int32) As Int32
        ' Assumptions: RecNo is the previous one. This isn't checked

        Dim xNReg As Int32 = search_EXACT_KEY(Key, dato, RecNo)

        ' A later record with the same key is already the next entry.
        If ErroIdx = 0 And xNReg > RecNo Then
            Return xNReg
        ElseIf ErroIdx = 13 Then 'Found value is larger. This is 'Very strange'
            ErroIdx = 0
            Return xNReg
        ElseIf ErroIdx = 15 Then
            Return xNReg
        Else
            ' When the exact entry or a lower neighbour was found, the following entry is one
            ' get_next step away.
            ErroIdx = 0
            Return get_next(Nothing, Nothing) 'It needs to be searched
        End If
    End Function

    ''' <summary>
    ''' Returns the entry before (dato, RecNo) when the exact one is found. Otherwise it returns the
    ''' entry the search stopped on, with ErroIdx cleared except for 16.
    ''' </summary>
    Private Function search_previous_before(Key As Int32, dato() As Byte, RecNo As Int32) As Int32

        'Assume RecNo is the previous (doesn't check it)
        Dim xNReg As Int32 = search_EXACT_KEY(Key, dato, RecNo)
        If ErroIdx = 0 Then
            Return GET_previous()
        ElseIf ErroIdx = 16 Then
            Return xNReg
        Else
            'If Key field belongs to another sorted file, using DbGotoKey 
            'erroIdx is 0x14
            ErroIdx = 0
            Return xNReg
        End If

    End Function
    ''' <summary>
    ''' Orders Nregs(1..n) by the given field and moves to the first record. Nregs(0) is not part of
    ''' the ordered list. An active filter list is sorted as it stands; otherwise a list of all
    ''' non-deleted records is built first.
    ''' </summary>
    Public Sub Sort(SortFields As String)

        Dim sortResultArray() As Int32

        'class sort
        Dim mySort As New NQSort

        Dim xField As Int32
        Dim xDMode As Boolean
        Dim xMultField() As String
        Dim xMultFieldCounter As Int32
        Dim varStrings() As String
        Dim xMultFieldNo() As Int32 = New Int32() {0}
        Dim Doubles() As Double
        Dim Desc, MultField, Abs As Boolean
        Dim xCount, xCount2 As Int32

        ' Accents are removed so field names and the ABS and DESC suffix tests are matched on
        ' plain letters.
        SortFields = QuitarAcentos(SortFields)

        ' A trailing "DESC" in any case selects descending order and is cut from the field text.
        If UCase(Right(SortFields, 4)) = "DESC" Then
            Desc = True : SortFields = Trim(Left(SortFields, Len(SortFields) - 4)) 'this erase desc
        End If

        If Not m_FilterOn Then
            'FILTER RECORDS to put only Valid ones.
            'We don't sort deleted 'records' in sort/MSort
            xCount = CInt(DataFStream.Length \ REGLEN)
            ' Nregs is sized for every record and then trimmed to the number kept, so
            ' Nregs(1..xCount2) holds the live record numbers in file order.
            ReDim Nregs(xCount) 'We set to the max posible value the array
            For XRegCounter As Int32 = 1 To xCount
                If Not IsAnulado(XRegCounter) Then
                    xCount2 += 1
                    Nregs(xCount2) = XRegCounter
                End If
            Next
            ReDim Preserve Nregs(xCount2)
            ' Setting the filter flag makes later sorts reuse and reorder this same list.
            m_FilterOn = True
        End If

        ' Nothing is sorted when the list has no records.
        If UBound(Nregs) < 1 Then Return

        ' XRegs holds zero-based positions into Nregs(1..n); after the sort call it is read as the
        ' new order of those positions.
        ReDim mySort.XRegs(UBound(Nregs) - 1)
        ReDim sortResultArray(UBound(Nregs))

        If InStr(SortFields, "+") Then MultField = True

        If MultField Then
            xMultField = Split(SortFields, "+")
            ReDim xMultFieldNo(UBound(xMultField))
            For j = 0 To UBound(xMultField)
                xMultFieldNo(j) = GetFieldNo(xMultField(j).Trim)
            Next
        Else
            ' "ABS(PRICE)" loses its last character and the first four, giving "PRICE"; Abs then
            ' sorts by absolute value.
            If Left(SortFields, 3) = "ABS" Then
                If Not SortFields.Contains("(") Then
                    'Dev Tools class: sort, error in ABS implementation
                    Throw New Exception("Correct format is: ABS(FieldName)")
                Else
                    SortFields = Trim(SortFields)
                    SortFields = Left(SortFields, Len(SortFields) - 1)
                    SortFields = Mid(SortFields, 5)
                    Abs = True
                End If
            End If
            xField = GetFieldNo(SortFields)
            'xField is the field number we are ordering the '.REC' file by:
            Select Case D(xField)
                ' These field type codes are sorted as numbers; all other types are sorted as
                ' text.
                Case 1, 2, 3, 4, 6, 7, 65, 80 To 85
                    xDMode = True
                Case Else
                    xDMode = False
            End Select
        End If

        If xDMode Then

            'CALCULA LOS DOUBLES A USAR PARA ORDENAR
            ReDim Doubles(UBound(Nregs) - 1)

            'Get Double (numbers)
            'Small numbers 'SHOULD BE' AT BEGGING
            Select Case D(xField)
                Case 1 'Short
                    For xCnt = 0 To UBound(Nregs) - 1
                        Doubles(xCnt) = GetShort(Nregs(xCnt + 1), xField)
                        mySort.XRegs(xCnt) = xCnt
                    Next
                Case 2, 6 'Single
                    ' Abs is applied only to the Single and Double types; it has no effect on the
                    ' Short, Integer and Long cases.
                    If Abs Then
                        For xCnt = 0 To UBound(Nregs) - 1
                            Doubles(xCnt) = Math.Abs(GetSingle(Nregs(xCnt + 1), xField))
                            mySort.XRegs(xCnt) = xCnt
                        Next
                    Else
                        For xCnt = 0 To UBound(Nregs) - 1
                            Doubles(xCnt) = GetSingle(Nregs(xCnt + 1), xField)
                            mySort.XRegs(xCnt) = xCnt
                        Next
                    End If
                Case 4 'Integer
                    For xCnt = 0 To UBound(Nregs) - 1
                        Doubles(xCnt) = GetInteger(Nregs(xCnt + 1), xField)
                        mySort.XRegs(xCnt) = xCnt
                    Next
                Case 3, 7, 80 To 85 'Date - Money (english and z numbers)
                    If Abs Then
                        For xCnt = 0 To UBound(Nregs) - 1
                            Doubles(xCnt) = Math.Abs(GetDouble(Nregs(xCnt + 1), xField))
                            mySort.XRegs(xCnt) = xCnt
                        Next
                    Else
                        For xCnt = 0 To UBound(Nregs) - 1
                            Doubles(xCnt) = GetDouble(Nregs(xCnt + 1), xField)
                            mySort.XRegs(xCnt) = xCnt
                        Next
                    End If
                Case 65 'Long
                    For xCnt = 0 To UBound(Nregs) - 1
                        Doubles(xCnt) = GetLong(Nregs(xCnt + 1), xField)
                        mySort.XRegs(xCnt) = xCnt
                    Next
            End Select

            ' Each value in Doubles lines up with the position in XRegs that shares its index.
            mySort.varDoubles = Doubles

            mySort.ManualQSDA()
        Else

            ReDim varStrings(UBound(Nregs) - 1)

            ' Sort text
            If MultField Then
                ' Field values are joined with no separator, so the text sort compares the first
                ' field's characters first. Unlike the single-field path, accents are not removed
                ' here.
                For xCount = 0 To UBound(Nregs) - 1
                    For xMultFieldCounter = 0 To UBound(xMultFieldNo)
                        varStrings(xCount) = varStrings(xCount) & _
                            GetField(Nregs(xCount + 1), xMultFieldNo(xMultFieldCounter), False)
                    Next
                    mySort.XRegs(xCount) = xCount
                Next
            Else
                For xCount = 0 To UBound(Nregs) - 1
                    varStrings(xCount) = QuitarAcentos(GetField(Nregs(xCount + 1), xField, False))
                    mySort.XRegs(xCount) = xCount
                Next
            End If

            mySort.varWords = varStrings
            mySort.ManualQSSA()
        End If

        ' The original order is copied so Nregs can be rewritten from positions that still refer
        ' to it.
        Array.Copy(Nregs, sortResultArray, UBound(Nregs) + 1)

        ' With Nregs (_, 5, 9, 12) and sorted positions (2, 0, 1), ascending gives 12, 5, 9, while
        ' descending fills from the end to give 9, 5, 12.
        If Desc Then
            xCount2 = UBound(Nregs)
            'Generate a new array al reversed position
            For xCount = 0 To UBound(Nregs) - 1
                Nregs(xCount2) = sortResultArray(mySort.XRegs(xCount) + 1)
                xCount2 = xCount2 - 1
            Next
        Else
            For xCount = 0 To UBound(Nregs) - 1
                Nregs(xCount + 1) = sortResultArray(mySort.XRegs(xCount) + 1)
            Next
        End If

        ' The current record is reset to the start of the newly ordered list.
        MoveFirst()

    End Sub
    ''' <summary>
    ''' Overwrites the key of the entry at node_pointer(Pcounter) with NewKey, using the path from
    ''' the last search. While the changed entry is the first in its node, the same key is written
    ''' into each parent's separator entry.
    ''' </summary>
    Private Sub substitute_key(idx As Integer, Pcounter As Int32, NewKey() As Byte)

        ' Passing above the root ends the update with no error flag, unlike remove_key.
        If Pcounter < 0 Then
            Exit Sub
        End If

        ' Byte position of the entry, using the same entry layout as remove_key.
        Dim xBytePointer As Int32 = (index_size(idx) + 4) * node_pointer(Pcounter) + 3

        GetKeyData(KeyOffsets(Pcounter), Pcounter)
        Array.Copy(NewKey, 0, PageData(Pcounter), xBytePointer, NewKey.Length)
        PutKeyDataB(KeyOffsets(Pcounter), PageData(Pcounter))

        ' Only a first entry is mirrored by the parent's separator, so propagation stops at the
        ' first level where the entry is not first.
        If node_pointer(Pcounter) = 0 Then
            substitute_key(idx, Pcounter - 1, NewKey)
        End If
    End Sub

End Class
