' Creates, walks and maintains a paged multi-level key index file. Each index has its own tree of
' pages, and every index shares one header. CREATE_INDEX and CREATE_INDEX2 lay out the header, one
' index header per index and one empty root page per index. fabs_emulate parses single-letter text
' commands and sends each one to the search, insert, delete and navigation routines. Get_first and
' get_LAST walk from a root down to a leaf, recording each level's page offset, page bytes and
' entry position in shared arrays. get_next and GET_NEXT_PAGE continue from that recorded state,
' so a positioning call must come first. When InMemory is set, pages are held in IdxData until
' DumpToDisk writes them to the file.
Imports System.Threading


Partial Public Class NSFile

    ''' <summary>
    ''' Opening with OpenMode.Output and closing again truncates or creates the file, so each
    ''' rebuild starts from zero length. When InMemory is set, the later Binary open is skipped.
    ''' </summary>
    Private Sub CREATE_INDEX(ByVal finum As Integer, ByVal FiName As String, ByVal NUMINDEX As Integer, ByVal idx_size() As Integer)
        Dim j As Integer
        For j = 0 To ClNum
            ' Clears the per-level page buffers so no page from a previous index stays in them.
            page_data(j) = New String(vbNullChar, PageSize)
        Next
        If Key_File = 0 Then Key_File = FreeFile()
        FileClose(Key_File)
        SR(Key_File)
        FileOpen(Key_File, FiName, OpenMode.Output)
        FileClose(Key_File)
        If (InMemory = False) Then FileOpen(Key_File, FiName, OpenMode.Binary)
        ' The index count is stored as one character and read back later with Asc, as delete_key
        ' does.
        mh.indexes = Chr(NUMINDEX)
        mh.page_size = PageSize
        mh.nreg_counter = 0
        mh.del_nreg_counter = 0
        mh.del_page_offset = 0

        Dim pos As Integer = 1
        PutKeyDataMH(Key_File, pos, mh)
        pos += Len(mh)
        Dim IdxPagedata As String
        Dim offs0 As Integer
        Dim offs1 As Integer
        ' The file holds the main header, then NUMINDEX index headers, then one root page per
        ' index in order. With PageSize 1024, index 2's root starts 1024 bytes after index 1's
        ' root.
        Dim firstPage As Integer = NUMINDEX * Len(ih) + Len(mh) + 1
        For j = 1 To NUMINDEX
            offs1 = (j - 1) * PageSize + firstPage
            ih.index_lgth = CStr(Chr(idx_size(j)))
            ih.first_page = offs1
            PutKeyDataIH(Key_File, pos, ih)
            pos += Len(ih)
            index_size(j) = idx_size(j)
            index_offset(j) = offs1
            ' Entries are KEY_SIZE+4 bytes: a key followed by a 4-byte pointer. A key size of 10
            ' gives 1021 \ 14 = 72 entries per page.
            offs0 = 1021 \ (index_size(j) + 4)
            MAX_IDXS_PER_PAGE(j) = offs0

        Next
        For j = 1 To NUMINDEX
            ' An all-null page reads as a leaf, because its first byte is 0, with 0 entries in
            ' bytes 2-3. Get_first reports an empty index from that count.
            IdxPagedata = New String(vbNullChar, PageSize)
            PutKeyData(Key_File, index_offset(j), IdxPagedata)
        Next
        ' NextPagePos points at the last root page, and get_next_available_page adds PageSize
        ' before handing out a new page.
        NextPagePos = index_offset(NUMINDEX)
    End Sub

    ''' <summary>
    ''' Same layout as CREATE_INDEX. The differences are that this version always opens the file
    ''' Binary and seeds the record counter with NumRecs.
    ''' </summary>
    Private Sub CREATE_INDEX2(ByVal FiName As String, ByVal NumIndex As Integer, ByVal idx_size() As Integer, ByVal NumRecs As Integer)
        Dim j As Integer
        For j = 0 To ClNum
            page_data(j) = New String(vbNullChar, PageSize)
        Next
        If Key_File = 0 Then
            Key_File = FreeFile()
        Else
            FileClose(Key_File)
        End If
        SR(Key_File)
        FileOpen(Key_File, FiName, OpenMode.Output)
        FileClose(Key_File)
        FileOpen(Key_File, FiName, OpenMode.Binary)
        mh.indexes = Chr(NumIndex)
        mh.page_size = PageSize
        ' get_next_available_key increments this counter, so the first new record number after the
        ' rebuild is NumRecs+1.
        mh.nreg_counter = NumRecs
        mh.del_nreg_counter = 0
        mh.del_page_offset = 0

        Dim pos As Integer = 1
        PutKeyDataMH(Key_File, pos, mh)
        pos += Len(mh)
        Dim IdxPagedata As String
        Dim offs0 As Integer
        Dim offs1 As Integer
        Dim firstPage As Integer = NumIndex * Len(ih) + Len(mh) + 1
        For j = 1 To NumIndex
            offs1 = (j - 1) * PageSize + firstPage
            ih.index_lgth = CStr(Chr(idx_size(j)))
            ih.first_page = offs1
            PutKeyDataIH(Key_File, pos, ih)
            pos += Len(ih)
            index_size(j) = idx_size(j)
            index_offset(j) = offs1
            offs0 = 1021 \ (index_size(j) + 4)
            MAX_IDXS_PER_PAGE(j) = offs0

        Next
        For j = 1 To NumIndex
            IdxPagedata = New String(vbNullChar, PageSize)
            PutKeyData(Key_File, index_offset(j), IdxPagedata)
        Next
        NextPagePos = index_offset(NumIndex)

    End Sub
    '================================================================
    '   delete_key(keys() As string,RecNo As Integer)
    '   Removes the given index keys of record RecNo and marks the
    '   record as deleted. When the last key is gone the index file
    '   is reset to its empty state.
    '================================================================
    Private Sub delete_key(ByVal Keys() As String, ByVal RecNo As Integer)
        Dim found_rec, Ki, NUMIDXS As Integer

        ' First pass only checks the keys. Every key Ki, matched to index Ki, must resolve to
        ' RecNo before anything is removed. This way a mismatch leaves all indexes untouched.
        ' Keys(0) is not used.
        For Ki = 1 To UBound(Keys)
            found_rec = search_EXACT_KEY(Ki, Keys(Ki), RecNo)
            If ErroIdx <> 0 Then
                ErroIdx = 6
                Exit For
            End If
            If found_rec <> RecNo Then
                ErroIdx = 6
                Exit For
            End If
        Next Ki
        If ErroIdx = 6 Then Exit Sub

        ' The search is repeated so that bottom_node and the node pointers sit on this key's entry
        ' before remove_key removes it.
        For Ki = 1 To UBound(Keys)
            found_rec = search_EXACT_KEY(Ki, Keys(Ki), RecNo)
            remove_key(Ki, bottom_node)
        Next Ki

        Dim deleteData As Boolean = False
        ' FOF_NOCONFIRMATION left in ErroIdx marks the index as empty, so the file is rebuilt as
        ' header plus empty root pages instead of recording a deleted record.
        If ErroIdx = FOF_NOCONFIRMATION Then
            GetKeyDataMh(Key_File, 1, mh)
            mh.nreg_counter = 0
            mh.del_nreg_counter = 0
            mh.del_page_offset = 0
            PutKeyDataMH(Key_File, 1, mh)
            NUMIDXS = Asc(mh.indexes)
            ' Snapshot of the main header plus every index header. The header already has its
            ' counters reset, and the index headers keep the root offsets.
            Dim NSize As Integer = Len(mh) + Len(ih) * NUMIDXS
            Dim ncmh As String = Space(NSize)
            GetKeyDataEx(Key_File, 1, ncmh)
            Unlock(Key_File)
            FileClose(Key_File)
            Dim fich As String = idx_file_name
            ' If the Output open fails and the file can't be truncated, the whole existing length
            ' is overwritten with nulls after reopening.
            Try
                FileOpen(Key_File, fich, OpenMode.Output)
                FileClose(Key_File)
            Catch ex As Exception
                deleteData = True
            End Try
            ' Reopened shared and relocked so other users of the file stay excluded while it is
            ' rewritten.
            FileOpen(Key_File, fich, OpenMode.Binary, , OpenShare.Shared)
            Lock(Key_File)
            If deleteData Then
                Dim tempBuff As String = New String(vbNullChar, CInt(LOF(Key_File)))
                FilePut(Key_File, tempBuff, 1)
            End If
            ' The empty pages are written back to back right after the headers, so they land on
            ' the first_page offsets, which were also laid out at PageSize steps from the same
            ' place.
            Dim pos As Integer = 1
            PutKeyData(Key_File, pos, ncmh)
            pos = pos + Len(ncmh)
            page_data(0) = New String(vbNullChar, Len(page_data(0)))
            For j As Integer = 1 To NUMIDXS
                PutKeyData(Key_File, pos, page_data(0))
                pos += Len(page_data(0))
            Next
            ErroIdx = 0
        Else
            ' For a non-empty index, the record number goes to the deleted-record list.
            save_deleted_key(RecNo)
        End If
    End Sub

    ''' <summary>
    ''' Writes the in-memory index image to the file and switches later page allocation to
    ''' file-length based positions.
    ''' </summary>
    Private Sub DumpToDisk(Key_File As Integer)
        FileClose(Key_File)
        SR(Key_File)
        FileOpen(Key_File, IdxFile, OpenMode.Binary)
        ' Header layout within the image: index count at byte 1, page size at 2-3, record counter
        ' at 4-7, deleted counter at 8-11, deleted page offset at 12-15.
        Mid(IdxData, 1) = mh.indexes
        Mid(IdxData, 2, 2) = CVDMKD.MKI(mh.page_size)
        Mid(IdxData, 4, 4) = CVDMKD.MKL(mh.nreg_counter)
        Mid(IdxData, 8, 4) = CVDMKD.MKL(mh.del_nreg_counter)
        Mid(IdxData, 12, 4) = CVDMKD.MKL(mh.del_page_offset)
        ' Writes in chunks of at most 32767 bytes up to NextPagePos. With NextPagePos 70000,
        ' chunks start at 1, 32768 and 65535, and the last chunk is 4465 bytes.
        Dim BlkStopPos As Integer = NextPagePos
        Dim BlockSize As Integer = 32767
        Dim BlkStartPos As Integer = 1
        Do While BlkStartPos < BlkStopPos
            If BlkStopPos - BlockSize < BlkStartPos Then BlockSize = BlkStopPos - BlkStartPos
            FilePut(Key_File, Mid(IdxData, BlkStartPos, BlockSize), BlkStartPos)
            BlkStartPos += BlockSize
        Loop
        IdxData = ""
        ' After this, get_next_available_page takes new pages from LOF rather than NextPagePos.
        InMemory = False
    End Sub

    ''' <summary>
    ''' Interprets one command string. It returns the found record number in NregXX and the ErroIdx
    ''' code in ErroXX. The first character picks the operation.
    ''' </summary>
    Private Sub fabs_emulate(ByVal TextXX As String, ByRef NregXX As Integer, ByRef ErroXX As Integer)
        On Error GoTo errhandler
        Dim msg As Integer
        Dim KeyLocked As Boolean
        Dim idxnum As Integer
        Dim CmdArray() As String
        Dim idxnumstr As String
        Dim str_pos1 As Integer
        Dim str_pos2 As Integer
        Dim str_pos3 As Integer
        Dim str_pos4 As Integer
        Dim str_pos5 As Integer
        Dim ThisKeyNr As Integer
        Dim newtext As String
        Dim key_str As String
        Dim newkey_str As String
        Dim val1 As Integer
        Dim CkeyText As String
        NregXX = 0
        ' The whole command, key values included, is upper-cased before parsing.
        TextXX = UCase(TextXX)
        ErroIdx = 0
        ' A leading "/" selects "/" as the field separator and is stripped. Otherwise "\"
        ' separates fields.
        If Asc(TextXX) = Asc("/") Then
            CkeyText = "/"
            TextXX = Mid(TextXX, 2)
        Else
            CkeyText = "\"
        End If
        Select Case Asc(TextXX)
            Case Asc("N")
                'N\<KeyNr> Reads the next record of the current index
                ' and returns its record number.
                ThisKeyNr = Val(Mid(TextXX, 3))
                ' Continues from the position left by the last search or positioning call.
                NregXX = get_next()
            Case Asc("A")
                'A\<cNumNum>\<Value>\<KeyNr>\<cKey>
                'Searches the first key after the specified key.
                '(Returns 0 if not found)
                str_pos1 = InStr(TextXX, CkeyText) + 1
                ' Each str_pos is the first character after a separator. Val reads only the
                ' leading digits of the text from there.
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1
                str_pos4 = InStr((str_pos3 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                val1 = Val(Mid(TextXX, str_pos2))
                ThisKeyNr = Val(Mid(TextXX, str_pos3))
                ' The key is the whole remainder, so it may itself contain separators.
                key_str = Mid(TextXX, str_pos4)
                NregXX = search_next_after(idxnum, key_str, val1)
            Case Asc("C")
                'C\<cNumNum>\<Name>\<cKeyName>\<cKeyValue>\<KeyLen>
                'Cleans up the records of the table and opens the index
                'whose name is built from the table name and the
                '4 characters that follow it (for example the year).
                str_pos1 = InStr(TextXX, CkeyText) + 1      'cidx_num
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1     'idx_num
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1     'keyname
                str_pos4 = InStr((str_pos3 + 1), TextXX, CkeyText) + 1     'val
                str_pos5 = InStr((str_pos4 + 1), TextXX, CkeyText) + 1     'idx_length
                ' The second field is split into a name and its last four characters. For
                ' "C\ABCD1234\..." str_pos1=3 and str_pos2=12, giving key_str "ABCD" and idxnumstr
                ' "1234".
                key_str = Mid(TextXX, str_pos1, str_pos2 - str_pos1 - 5)
                idxnumstr = Mid(TextXX, str_pos1 + str_pos2 - str_pos1 - 5, 4)
                ThisKeyNr = Val(Mid(TextXX, str_pos5))
                '1-cleanup all records in use
                newkey_str = TextXX ' save the command
                TextXX = key_str
                cladepur2(ThisKeyNr, key_str)
                '2-open the index
                open_index(key_str & idxnumstr, OpenAccess.Default)
                TextXX = newkey_str
            Case Asc("D")
                'D\<RecNo>\<Name>\<KeyNr>\<cKeyValue>...
                'Deletes keys. If the key values do not match the record
                'an error is returned.
                'a) It searchs the keys and gets the <record>
                'b) Deletes the index record pointer from the index
                'c) Registers the id <record> as deleted and links it to
                '   the rest of deleted <record> id's
                Dim cmd() As String
                ' For "D\12\T\1\K1\K2", cmd(1) gives record 12 and the keys fill KeysStr(1) and
                ' KeysStr(2), numbered to match the index numbers delete_key uses.
                cmd = Split(TextXX, CkeyText)
                Dim ThisRecNo As Integer = Val(cmd(1))
                ThisKeyNr = Val(cmd(3))
                Dim KeysExprNro As Integer = UBound(cmd) - 3
                Dim KeysStr(KeysExprNro) As String
                For i As Integer = 1 To KeysExprNro
                    KeysStr(i) = cmd(i + 3)
                Next

                ' The file stays locked for the whole change. If an error jumps to salir,
                ' KeyLocked tells it to release the lock.
                Lock(Key_File)
                KeyLocked = True
                delete_key(KeysStr, ThisRecNo)
                KeyLocked = False
                Unlock(Key_File)
            Case Asc("E")
                'E\<cNumNum>\<Value>\<KeyNr>\<cKey>
                'Searches the last key before the specified key.
                str_pos1 = InStr(TextXX, CkeyText) + 1
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1
                str_pos4 = InStr((str_pos3 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                val1 = Val(Mid(TextXX, str_pos2))
                ThisKeyNr = Val(Mid(TextXX, str_pos3))
                key_str = Mid(TextXX, str_pos4)
                NregXX = search_previous_before(idxnum, key_str, val1)
            Case Asc("F")
                'F\<cNumNum>\<KeyNum> Find the first register using the specified
                'index
                str_pos1 = InStr(TextXX, CkeyText) + 1 'assumes \
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                ThisKeyNr = Val(Mid(TextXX, str_pos2))
                NregXX = Get_first(idxnum)
            Case Asc("G")
                'G\cNumNum\KeyNum It searches the key specified and if not found gets the next record (after search)
                'a) search CmdText in idxnum key
                'b) Gets the first record after.
                str_pos1 = InStr(TextXX, CkeyText) + 1
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                ThisKeyNr = Val(Mid(TextXX, str_pos2))
                key_str = Mid(TextXX, str_pos3)
                NregXX = search_generic(idxnum, key_str)
            Case Asc("I")
                'I\<KeyNr>\<cKeyValue>...
                'Inserts the given keys in the index.
                Dim cmd() As String
                ' Keys start at cmd(2). KeysStr(0) stays empty, so key i goes to index i.
                cmd = Split(TextXX, CkeyText)
                'cmd(0)=i
                ThisKeyNr = Val(cmd(1))
                Dim KeysExprNro As Integer = UBound(cmd) - 1
                Dim KeysStr(KeysExprNro) As String
                For i As Integer = 1 To KeysExprNro
                    KeysStr(i) = cmd(i + 1)
                Next

                Lock(Key_File)
                KeyLocked = True
                insert_keys(KeysStr)
                KeyLocked = False
                Unlock(Key_File)
            Case Asc("K")
                'Closes the index file.
                If Key_File > 0 Then
                    FileClose(Key_File)
                    Key_File = 0
                End If
            Case Asc("L")
                'L\<cNumNum>\<KeyNum>
                'Gets the last register using the specified index
                str_pos1 = InStr(TextXX, CkeyText) + 1 'assumes \
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                ThisKeyNr = Val(Mid(TextXX, str_pos2))
                NregXX = get_LAST(idxnum)
            Case Asc("O")
                'O\cName\KeyNr\Access Opens the index file. The last three
                'characters of cName are replaced by "NSC".
                'EXAMPLE: "OCLCNSC9000"
                Dim largestr As String
                ' For "O\ABC.DBF\1\0", the last three characters of "ABC.DBF" become NSC, opening
                ' "ABC.NSC".
                CmdArray = Split(TextXX, CkeyText)
                largestr = CmdArray(1)
                Mid(largestr, Len(largestr) - 2, 3) = "NSC"
                ThisKeyNr = CmdArray(2)
                open_index(largestr, CmdArray(3))
            Case Asc("P")

                ' Gets the previous record
                ThisKeyNr = Val(Mid(TextXX, 3))
                NregXX = GET_previous()
            Case Asc("R")

                'R\<cNumNum>\<Value>\<KeyNr>\<cKeyValue>\<newKeyValue>
                'replace_key <cNumNum> <Value> <KeyValue> <NewKeyValue>
                'cmd(1) = M 1 3  T1VLN1 00000001 OV3COD  SA
                'cmd(1) = M 1 3  T1VLN1 00000001 OV3COD  TA
                str_pos1 = InStr(TextXX, CkeyText) + 1      'cidx_num
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1     'idx_num
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1     'keyname
                str_pos4 = InStr((str_pos3 + 1), TextXX, CkeyText) + 1     'val
                str_pos5 = InStr((str_pos4 + 1), TextXX, CkeyText) + 1     'new val

                idxnum = Val(Mid(TextXX, str_pos1))
                val1 = Val(Mid(TextXX, str_pos2))
                ThisKeyNr = Val(Mid(TextXX, str_pos3))
                ' Unlike the other commands, the old key is cut to end just before the next
                ' separator, and the new value takes the rest.
                key_str = Mid(TextXX, str_pos4, str_pos5 - str_pos4 - 1)
                newtext = Mid(TextXX, str_pos5)
                Lock(Key_File)
                KeyLocked = True
                replace_key(idxnum, val1, key_str, newtext)
                KeyLocked = False
                Unlock(Key_File)
            Case Asc("S")
                'S\<cNumNum>\<KeyNr>\<cKey>
                'Searches the specified key
                str_pos1 = InStr(TextXX, CkeyText) + 1
                str_pos2 = InStr((str_pos1 + 1), TextXX, CkeyText) + 1
                str_pos3 = InStr((str_pos2 + 1), TextXX, CkeyText) + 1
                idxnum = Val(Mid(TextXX, str_pos1))
                ThisKeyNr = Val(Mid(TextXX, str_pos2))
                key_str = Mid(TextXX, str_pos3)
                NregXX = search_key(idxnum, key_str)
            Case Asc("T")
                'T\<PathAndNameOfTable>
                'Gives the path + file name of the table without extension.
                'EXAMPLE: "t\cat\NNSDS\CLC\910101"
                str_pos1 = InStr(TextXX, CkeyText) + 1 'assumes \
                ' Everything after the first separator is kept as the table path.
                IdxTableDir = Mid(TextXX, str_pos1)
        End Select
' Common exit: releases a lock still held after an error and copies ErroIdx out.
salir:
        If KeyLocked Then KeyLocked = False : Unlock(Key_File)
        ErroXX = ErroIdx
        Exit Sub
' Known file errors map to fixed codes. Any other error retries the failing statement through
' Resume.
errhandler:
        If Err.Number = 75 Then 'Path/File access error
            ErroIdx = 75
            Resume salir
        End If
        If Err.Number = 52 Then 'Open lock 
            ErroIdx = 100
            Resume salir
        End If
        If Err.Number = 63 Then 'Lock error 
            ErroIdx = 101
            Resume salir
        End If
        If Err.Number = 50224 Then 'Unlock error 
            ErroIdx = 102
            Resume salir
        End If
        ' Each retry increments msg and sleeps ClNum-msg milliseconds while msg < ClNum. On the
        ' 1001st error it gives up with code 100.
        msg += 1
        If msg < ClNum Then Thread.Sleep((ClNum - msg))
        If msg > 1000 Then
            ErroIdx = 100
            Resume salir
        End If
        Resume
    End Sub

    ''' <summary>
    ''' Walks from idxnum's root down through each page's first entry to a leaf. It sets KeyOffsets,
    ''' page_data, node_pointer and bottom_node so get_next can continue from the first record.
    ''' </summary>
    Private Function Get_first(ByVal idxnum As Integer) As Integer
        Dim SlackInDiskPage As Integer
        KeyOffsets(0) = index_offset(idxnum)
        SlackInDiskPage = index_size(idxnum) + 4
        KEY_SIZE = index_size(idxnum)
        Dim CurLev As Integer = 0
        Do
            GetKeyData(Key_File, KeyOffsets(CurLev), CurLev)
            ' Page layout: byte 1 is 0 for a leaf, bytes 2-3 hold the entry count, and entries of
            ' KEY_SIZE+4 bytes start at byte 4.
            node_records(CurLev) = CVDMKD.CVI(Mid(page_data(CurLev), 2, 2))
            node_pointer(CurLev) = 0
            If node_records(CurLev) = 0 Then
                ErroIdx = FOF_NOCONFIRMATION
                Return 0
            End If
            ' In a leaf the 4-byte pointer after the key is the record number. In an inner page it
            ' is the child page's file offset.
            If Asc(page_data(CurLev)) = 0 Then
                Get_first = CVDMKD.CVL(Mid(page_data(CurLev), 4 + KEY_SIZE, 4))
                bottom_node = CurLev
                Exit Do
            Else
                KeyOffsets(CurLev + 1) = CVDMKD.CVL(Mid(page_data(CurLev), 4 + KEY_SIZE, 4))
            End If
            CurLev += 1
        Loop
        Return Get_first
    End Function
    ''' <summary>
    ''' Mirror of Get_first that follows each page's last entry and leaves node_pointer on it.
    ''' </summary>
    Private Function get_LAST(ByVal idxnum As Integer) As Integer
        Dim SlackInDiskPage As Integer
        KeyOffsets(0) = index_offset(idxnum)
        SlackInDiskPage = index_size(idxnum) + 4
        KEY_SIZE = index_size(idxnum)
        Dim CurLev As Integer = 0
        Do
            GetKeyData(Key_File, KeyOffsets(CurLev), CurLev)
            node_records(CurLev) = CVDMKD.CVI(Mid(page_data(CurLev), 2, 2))
            node_pointer(CurLev) = CVDMKD.CVI(Mid(page_data(CurLev), 2, 2)) - 1
            If node_records(CurLev) = 0 Then
                ErroIdx = FOF_NOCONFIRMATION
                Return 0
            End If
            If Asc(page_data(CurLev)) = 0 Then
                ' Last entry pointer offset is 4 + (KEY_SIZE+4)*(count-1) + KEY_SIZE. For KEY_SIZE
                ' 10 and 3 entries, that is byte 42.
                get_LAST = CVDMKD.CVL(Mid(page_data(CurLev), 4 + SlackInDiskPage * (CVDMKD.CVI(Mid(page_data(CurLev), 2, 2)) - 1) + KEY_SIZE, 4))
                bottom_node = CurLev
                Exit Do
            Else
                KeyOffsets(CurLev + 1) = CVDMKD.CVL(Mid(page_data(CurLev), 4 + SlackInDiskPage * (CVDMKD.CVI(Mid(page_data(CurLev), 2, 2)) - 1) + KEY_SIZE, 4))
            End If
            CurLev += 1
        Loop
        Return get_LAST
    End Function

    ''' <summary>
    ''' Advances one entry in the current leaf. When the leaf runs out, it asks the parent levels
    ''' for the next leaf.
    ''' </summary>
    Private Function get_next() As Integer
        ErroIdx = 0
        Dim bot_node As Integer = bottom_node
        Dim node_record_max As Integer = CVDMKD.CVI(Mid(page_data(bot_node), 2, 2))
        node_pointer(bot_node) += 1
        ' node_record_max comes from the leaf before any reload. When GET_NEXT_PAGE reports 15 it
        ' leaves this leaf loaded, so the clamp stays on the last entry, which is returned again
        ' with ErroIdx 15.
        If node_pointer(bot_node) >= node_record_max Then
            GET_NEXT_PAGE(bot_node - 1)
            If ErroIdx = 15 Then
                node_pointer(bot_node) = node_record_max - 1
                If node_pointer(bot_node) < 0 Then node_pointer(bot_node) = 0
            Else
                node_pointer(bot_node) = 0
            End If
        End If
        Return CVDMKD.CVL(Mid(page_data(bot_node), 4 + node_pointer(bot_node) * (KEY_SIZE + 4) + KEY_SIZE, 4))
    End Function
    ''' <summary>
    ''' Record numbers come from the header counter, starting at 1 on a fresh index. The new counter
    ''' is saved before returning.
    ''' </summary>
    Private Function get_next_available_key() As Integer
        ' Just checks the file and gets the next empty record
        GetKeyDataMh(Key_File, 1, mh)
        NREG = mh.nreg_counter + 1
        mh.nreg_counter = NREG
        PutKeyDataMH(Key_File, 1, mh)
        Return NREG
    End Function
    ''' <summary>
    ''' In memory, a page is taken by moving NextPagePos one page on. IdxData grows by 1 MiB of
    ''' nulls when NextPagePos + PageSize passes its length.
    ''' </summary>
    Private Function get_next_available_page(ByVal Key_File As Integer) As Integer
        If InMemory Then
            NextPagePos += PageSize
            If NextPagePos + PageSize > Len(IdxData) Then
                ' Past 60000000 characters the image is written out and the page comes from the
                ' end of the file.
                If Len(IdxData) > 60000000 Then Call DumpToDisk(Key_File) : GoTo checklof
                On Error GoTo errorhandling 'In case space not available dump the cache
                IdxData += New String(vbNullChar, 1024 * 1024)
                On Error GoTo 0
            End If

            Return NextPagePos
        End If
checklof:
        ' On disk, a new page starts just past the current end of the file, at position LOF+1.
        Return CInt(LOF(Key_File)) + 1
errorhandling:
        ' If the buffer can't grow, the image is written to disk and allocation falls back to the
        ' file end.
        Call DumpToDisk(Key_File)
        Resume checklof

    End Function

    ''' <summary>
    ''' Moves level Pcounter to its next entry and loads that entry's child page at the level below
    ''' with its pointer at 0. It climbs recursively when this level is exhausted. A negative level
    ''' means no next page, reported as ErroIdx 15.
    ''' </summary>
    Private Sub GET_NEXT_PAGE(ByVal Pcounter As Integer)
        Dim MAX_NODE_RECORDS As Integer
        Dim CurLev As Integer
        Dim SlackInDiskPage As Integer

        If Pcounter < 0 Then
            ErroIdx = 15
            Exit Sub
        End If
        CurLev = Pcounter
        ' The page is reread from KeyOffsets because page_data for this level may have been
        ' replaced since it was last read.
        GetKeyData(Key_File, KeyOffsets(CurLev), CurLev)
        node_pointer(CurLev) += 1
        MAX_NODE_RECORDS = CVDMKD.CVI(Mid(page_data(CurLev), 2, 2))

        ' After a successful recursive call, the level above has loaded a new page here and reset
        ' node_pointer(CurLev) to 0. That is why the entry read below is the first one. On 15, the
        ' pointer is clamped to the last entry and no child is loaded.
        If node_pointer(CurLev) >= MAX_NODE_RECORDS Then
            GET_NEXT_PAGE(CurLev - 1)
            If ErroIdx = 15 Then
                node_pointer(CurLev) = MAX_NODE_RECORDS - 1
                Exit Sub
            End If
        End If
        SlackInDiskPage = KEY_SIZE + 4
        KeyOffsets(CurLev + 1) = CVDMKD.CVL(Mid(page_data(CurLev), 4 + node_pointer(CurLev) * (SlackInDiskPage) + KEY_SIZE, 4))
        GetKeyData(Key_File, KeyOffsets(CurLev + 1), CurLev + 1)
        node_pointer(CurLev + 1) = 0
    End Sub
End Class
