' Maintains and walks B-tree indexes kept in a key file beside a data file of fixed-length
' records. Each page is a byte buffer laid out as follows: a type byte (0 for a leaf), a two-byte
' entry count, then packed entries of key bytes each followed by four bytes. In a leaf those four
' bytes are a record number; in an inner page they are the 1-based key-file offset of a child
' page. A descent fills the shared PageData, KeyOffsets and node_pointer arrays one tree level per
' slot and sets bottom_node, and the cursor, insert and split routines all work from that loaded
' path. Inserts land in a leaf, copy a new smallest key into ancestors and split full pages
' upward, growing a new root in place.
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Permissions
Imports System.Collections
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Partial Public Class NSFile
    Implements IDisposable

#Region "list index"
    ''' <summary>
    ''' Descends from the root of index idxnum along the first entry of every page, leaving each
    ''' node_pointer at 0, and returns the first record number that lies inside the data file. An
    ''' empty page sets ErroIdx 16 and gives 0.
    ''' </summary>
    Private Function get_first(ByVal idxnum As Integer) As Integer
        Dim PageNum As Integer
        KeyOffsets(0) = index_offset(idxnum)
        Dim Data_Key_Lgth As Integer
        Dim Pcounter As Integer

        'FOR tree LEVELS >0

        Data_Key_Lgth = index_size(idxnum) + 4

        KEY_SIZE = index_size(idxnum)
        Pcounter = 0
        Do

            GetKeyData(KeyOffsets(Pcounter), Pcounter)
            node_records(Pcounter) = GetNumRecs(Pcounter)
            node_pointer(Pcounter) = 0
            ' With PageNum 0 the data-file loop below ends at once, because (0 - 1) * REGLEN is
            ' negative for a positive REGLEN, so 0 is returned.
            If node_records(Pcounter) = 0 Then
                ErroIdx = 16
                PageNum = 0
                Exit Do
            End If
            ' Type byte 0 marks a leaf; the first entry's number sits right after its key, at
            ' offset 3 + KEY_SIZE.
            If PageData(Pcounter)(0) = 0 Then
                PageNum = BitConverter.ToInt32(PageData(Pcounter), 3 + KEY_SIZE)
                bottom_node = Pcounter
                Exit Do
            End If
            ' In an inner page, the first entry's number is the child's key-file offset, kept as
            ' the path for the next level.
            KeyOffsets(Pcounter + 1) = BitConverter.ToInt32(PageData(Pcounter), 3 + KEY_SIZE)
            Pcounter += 1
        Loop
        NREG = PageNum
        ' Record n starts at byte (n - 1) * REGLEN. With REGLEN 100 and a 5000-byte data file, 50
        ' passes and 51 does not. MoveNext(True) is called until NREG passes, or until it sets
        ' ErroIdx, which forces 0.
        Do Until (NREG - 1) * REGLEN < DataFStream.Length
            MoveNext(True)
            If ErroIdx <> 0 Then
                NREG = 0
                Exit Do
            End If
        Loop
        Return NREG
    End Function
    ''' <summary>
    ''' Mirror of get_first: it follows the last entry of each page, leaving node_pointer on it, and
    ''' returns the last leaf entry's record number with no data-file check.
    ''' </summary>
    Private Function get_LAST(ByVal idxnum As Integer) As Integer
        Dim PageNum As Integer
        KeyOffsets(0) = index_offset(idxnum)
        Dim Data_Key_Lgth As Integer
        Dim Pcounter As Integer

        Data_Key_Lgth = index_size(idxnum) + 4

        KEY_SIZE = index_size(idxnum)
        Pcounter = 0

        'FOR tree LEVELS >1  with root changes
        Do

            GetKeyData(KeyOffsets(Pcounter), Pcounter)
            node_records(Pcounter) = GetNumRecs(Pcounter)
            node_pointer(Pcounter) = GetNumRecs(Pcounter) - 1
            If node_records(Pcounter) = 0 Then
                ErroIdx = 16
                Return 0
            End If
            If PageData(Pcounter)(0) = 0 Then
                ' The last entry's number is at 3 + Data_Key_Lgth * (count - 1) + KEY_SIZE; with
                ' KEY_SIZE 10 and 5 entries that is 3 + 14 * 4 + 10 = 69.
                PageNum = BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * (GetNumRecs(Pcounter) - 1) + KEY_SIZE)
                bottom_node = Pcounter
                Exit Do
            End If
            KeyOffsets(Pcounter + 1) = BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * (GetNumRecs(Pcounter) - 1) + KEY_SIZE)
            Pcounter += 1
        Loop
        Return PageNum
    End Function
    ''' <summary>
    ''' Steps the cursor, left in the bottom_node page by a descent, one entry forward and returns
    ''' that entry's record number. With SearchValue it returns 0 at the end of the tree, when the
    ''' key no longer begins with SearchValue, or, if ToValue is given, when the key sorts above
    ''' ToValue.
    ''' </summary>
    Private Function get_next(Optional ByVal SearchValue() As Byte = Nothing, Optional ByVal ToValue() As Byte = Nothing) As Integer
        Dim Pcounter As Integer
        Dim NumRecs As Integer
        ErroIdx = 0
        Pcounter = bottom_node

        NumRecs = GetNumRecs(Pcounter)
        node_pointer(Pcounter) += 1
        If node_pointer(Pcounter) < NumRecs Then
            GoTo Exit_Funtion
        End If

        ' Past the leaf's end, GET_NEXT_PAGE advances the upper levels and reloads this level with
        ' the next leaf. With bottom_node 0 it gets -1 and reports ErroIdx 15 at once.
        GET_NEXT_PAGE(Pcounter - 1)
        ' At the end of the tree the leaf is untouched and the cursor stays on its last entry, so
        ' without SearchValue that entry's number comes back; only ErroIdx tells the caller.
        If ErroIdx = 15 Then
            ErroIdx = 15
            node_pointer(Pcounter) = NumRecs - 1
            If node_pointer(Pcounter) < 0 Then node_pointer(Pcounter) = 0
        Else
            node_pointer(Pcounter) = 0
        End If
Exit_Funtion:
        If Not IsNothing(SearchValue) Then
            If ErroIdx = 15 Then Return 0
            If Not IsNothing(ToValue) Then
                ' True when the page key is above ToValue, which ends a range scan; only
                ' ToValue.Length bytes count.
                If BCompareLT(ToValue, PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4)) Then Return 0
            Else
                ' Only SearchValue.Length bytes are compared, so a shorter SearchValue matches as
                ' a prefix.
                If Not BCompareEqual(SearchValue, PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4)) Then
                    Return 0
                End If
            End If
        End If
        Return BitConverter.ToInt32(PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE)
    End Function

#End Region
#Region "list file"
    ''' <summary>
    ''' Hands out the next record number and stores it in both the key header and mh.
    ''' </summary>
    Private Function get_next_available_key() As Integer
        'seek the key header record number
        KeyBRead.BaseStream.Seek(3, SeekOrigin.Begin)
        ' read the last record number assigned
        NREG = KeyBRead.ReadInt32 + 1
        ' "\" divides as integers, and adding REGLEN - 1 counts a trailing partial record as a
        ' whole one: 5050 bytes give 51 records and 5150 bytes give 52.
        If NREG < CInt((DataFStream.Length + REGLEN - 1) \ REGLEN) + 1 Then
            ' A stored counter of 40 with 5050 data bytes at REGLEN 100 gives max(41, 52) = 52.
            NREG = CInt((DataFStream.Length + REGLEN - 1) \ REGLEN) + 1
        End If
        ' Bytes 3 to 6 hold nreg_counter, after the one-byte index count and two-byte page size
        ' that GetKeyDataMh reads.
        KeyBWrite.BaseStream.Seek(3, SeekOrigin.Begin)
        KeyBWrite.Write(NREG)

        mh.nreg_counter = NREG
        Return NREG
    End Function


    ''' <summary>
    ''' Pages are appended: length plus one is the 1-based offset just past the last byte. Nothing
    ''' is reserved, so two calls with no write between them return the same offset.
    ''' </summary>
    Private Function get_next_available_page() As Integer
        Dim a As Integer
        a = CInt(KeyFStream.Length + 1)
        Return a
    End Function


#End Region
    ''' <summary>
    ''' Moves level Pcounter to its next entry and loads that entry's child into level Pcounter + 1
    ''' with its pointer at 0. If this level runs out, it first recurses upward; Pcounter below 0
    ''' means the root was passed, reported as ErroIdx 15.
    ''' </summary>
    Private Sub GET_NEXT_PAGE(ByVal Pcounter As Integer)

        Dim NumRecs As Integer

        If Pcounter < 0 Then
            ErroIdx = 15
            Exit Sub
        End If
        GetKeyData(KeyOffsets(Pcounter), Pcounter)
        node_pointer(Pcounter) += 1

        NumRecs = GetNumRecs(Pcounter)
        ' When the recursion succeeds, the call one level up has already reloaded this level with
        ' pointer 0, so the lines below descend into that page's first child.
        If node_pointer(Pcounter) >= NumRecs Then
            GET_NEXT_PAGE(Pcounter - 1)
            If ErroIdx = 15 Then
                ' No level above has a next entry, so this level keeps its last entry and the
                ' level below is not reloaded.
                node_pointer(Pcounter) = NumRecs - 1
                Exit Sub
            End If
        End If

        KeyOffsets(Pcounter + 1) = BitConverter.ToInt32(PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE)
        GetKeyData(KeyOffsets(Pcounter + 1), Pcounter + 1)
        node_pointer(Pcounter + 1) = 0

    End Sub

    ''' <summary>
    ''' Steps the cursor one entry back in the bottom_node page, moving into the previous leaf's
    ''' last entry when needed. At the start of the tree ErroIdx is 13 and entry 0 of the unchanged
    ''' leaf is returned.
    ''' </summary>
    Private Function GET_previous() As Integer
        Dim ValueFound As Boolean
        Dim Pcounter As Integer

        ErroIdx = 0
        Pcounter = bottom_node
        ValueFound = True

        node_pointer(Pcounter) -= 1

        If node_pointer(Pcounter) < 0 Then
            GET_previous_PAGE(Pcounter - 1)
            If ErroIdx = 13 Then
                node_pointer(Pcounter) = 0
            Else
                node_pointer(Pcounter) = (GetNumRecs(Pcounter) - 1)
            End If
        End If
        Return BitConverter.ToInt32(PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE)
    End Function
    ''' <summary>
    ''' Backward twin of GET_NEXT_PAGE: it moves level Pcounter back one entry, recursing upward on
    ''' underflow. It then loads the child at that entry with the pointer on its last entry; ErroIdx
    ''' 13 marks the start of the tree.
    ''' </summary>
    Private Sub GET_previous_PAGE(ByVal Pcounter As Integer)
        Dim ValueFound As Boolean

        If Pcounter < 0 Then
            ErroIdx = 13
            Exit Sub
        End If
        ValueFound = True
        GetKeyData(KeyOffsets(Pcounter), Pcounter)
        node_pointer(Pcounter) -= 1

        If node_pointer(Pcounter) < 0 Then
            GET_previous_PAGE(Pcounter - 1)
            If ErroIdx = 13 Then
                node_pointer(Pcounter) = 0
                Exit Sub
            End If
        End If

        KeyOffsets(Pcounter + 1) = BitConverter.ToInt32(PageData(Pcounter), 3 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE)
        GetKeyData(KeyOffsets(Pcounter + 1), Pcounter + 1)
        ' Bytes 1 and 2 are the entry count, so this equals GetNumRecs(Pcounter + 1) - 1.
        node_pointer(Pcounter + 1) = BitConverter.ToInt16(PageData(Pcounter + 1), 1) - 1
    End Sub
#Region "read and write"
    ''' <summary>
    ''' Reads an index header at a 1-based offset: a length byte, then the Int32 offset of the
    ''' index's root page. Any exception goes to the retry state, and the read restarts from the
    ''' seek.
    ''' </summary>
    Private Function GetKeyDataIH(ByVal xKeyOffset As Integer) As index_header
        Dim _LastIdxLockAquire As New LockRetryState(DataFileName, "NSC", "GetKeyDataIH", AddressOf HeldLocks)
        Dim a7 As New index_header

        Do
            Try
                KeyBRead.BaseStream.Seek(xKeyOffset - 1, SeekOrigin.Begin)
                a7.index_lgth = KeyBRead.ReadBytes(1)(0)
                a7.first_page = KeyBRead.ReadInt32()
                Return a7
            Catch ex As Exception
                _LastIdxLockAquire.Retry(ex)
            End Try
        Loop
    End Function
    ''' <summary>
    ''' Reads the main header from byte 0: indexes (1 byte), page_size (2), nreg_counter (4),
    ''' del_nreg_counter (4), Version (2), MustReindex (1) and VersionTabla (1), 15 bytes in all. A
    ''' fresh structure is built on each attempt.
    ''' </summary>
    Private Function GetKeyDataMh() As main_header
        Dim _LastIdxLockAquire As New LockRetryState(DataFileName, "NSC", "GetKeyDataMh", AddressOf HeldLocks)
        LockCount = 0
        Do
            Try
                Dim idst As New main_header
                KeyBRead.BaseStream.Seek(0, SeekOrigin.Begin)
                idst.indexes = KeyBRead.ReadBytes(1)(0)
                idst.page_size = KeyBRead.ReadInt16()
                idst.nreg_counter = KeyBRead.ReadInt32()
                idst.del_nreg_counter = KeyBRead.ReadInt32()
                idst.Version = KeyBRead.ReadInt16()
                idst.MustReindex = KeyBRead.ReadBytes(1)(0)
                idst.VersionTabla = KeyBRead.ReadBytes(1)(0)
                Return idst
            Catch ex As Exception
                _LastIdxLockAquire.Retry(ex)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Unlike the other readers, num is a 0-based byte position, and there is no retry.
    ''' </summary>
    Private Function GetBadReg(ByVal num As Integer) As Int16
        KeyBRead.BaseStream.Seek(num, SeekOrigin.Begin)
        Return KeyBRead.ReadInt16()
    End Function
    ''' <summary>
    ''' Loads the page at a 1-based key-file offset into PageData(pcounterx), retrying through the
    ''' lock state on any exception.
    ''' </summary>
    Private Sub GetKeyData(ByVal Key_Offset As Integer, ByVal pcounterx As Integer)
        Dim _LastIdxLockAquire As New LockRetryState(DataFileName, "NSC", "GetKeyData", AddressOf HeldLocks)
        LockCount = 0
        Do

            Try
                KeyBRead.BaseStream.Seek(Key_Offset - 1, SeekOrigin.Begin)
                PageData(pcounterx) = KeyBRead.ReadBytes(KeyBArray.Length)
                ' A read at or past the end of the file returns an empty array; a zeroed 1024-byte
                ' page stands in, which reads as a leaf with no entries.
                If PageData(pcounterx).GetUpperBound(0) = -1 Then PageData(pcounterx) = New Byte(1023) {}
                Exit Do
            Catch ex As Exception
                _LastIdxLockAquire.Retry(ex)
            End Try
        Loop
    End Sub
#End Region


#Region "query and insert"
    ''' <summary>
    ''' Adds one key to index Key. It descends from the root, picking the covering child at each
    ''' inner page, inserts into the leaf, and splits the leaf when InsertKey returns False.
    ''' </summary>
    Private Sub ins_key(ByVal Key As Integer, ByVal dato() As Byte, ByVal NNreg As Integer)

        Dim Data_Key_Lgth As Integer
        Dim i As Integer
        i = 0
        KeyOffsets(i) = index_offset(Key)
        Data_Key_Lgth = index_size(Key) + 4
        KEY_SIZE = index_size(Key)
        Do
            GetKeyData(KeyOffsets(i), i)
            If PageData(i)(0) > 1 Then Stop
            If PageData(i)(0) = 0 Then
                If Not InsertKey(i, MAX_IDXS_PER_PAGE(Key), Data_Key_Lgth, KeyOffsets(i), dato, NNreg) Then
                    new_page(Key, i)
                End If
                Exit Do
            End If

            ' INSERT_findpath also records the chosen slot in node_pointer(i); InsertKey and
            ' new_page later rely on it to update this parent.
            KeyOffsets(i + 1) = INSERT_findpath(i, dato, Data_Key_Lgth)

            i += 1
        Loop
    End Sub
    ''' <summary>
    ''' Binary search in the inner page at level Pcounter for the last entry whose key is at most
    ''' dato. It stores that slot in node_pointer and returns the entry's child offset. A key below
    ''' every separator, or an empty page, gives slot 0.
    ''' </summary>
    Private Function INSERT_findpath(ByVal Pcounter As Integer, ByVal dato() As Byte, ByVal Data_Key_Lgth As Integer) As Integer

        Dim INF As Integer
        Dim SUP As Integer
        Dim MED As Integer
        Dim Pp2 As Integer
        Dim NumRecs As Integer
        Dim b As Integer = 0
        NumRecs = GetNumRecs(Pcounter)
        INF = 0
        SUP = NumRecs - 1

        Do
            If SUP < 0 Then
                Pp2 = 0
                Exit Do
            End If

            MED = (SUP - INF) \ 2 + INF

            ' Among equal separators the last one is taken: with B, D, F and dato D the forward
            ' walk stops at F, so slot 1 is chosen.
            If BCompareEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                Do
                    MED += 1

                    If MED = NumRecs Then
                        Pp2 = NumRecs - 1
                        Exit Do
                    End If
                    If Not BCompareEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                        Pp2 = MED - 1
                        Exit Do
                    End If
                Loop
                Exit Do
            Else
                If BCompareLT(dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                    'MAYOR KEY
                    SUP = MED
                Else
                    INF = MED
                End If
            End If

            If SUP - INF > 1 Then
                Continue Do
            End If
            If BCompareGTorEqual(dato, PageData(Pcounter), 3 + Data_Key_Lgth * SUP) Then
                Pp2 = (SUP)
                Exit Do

            Else
                If BCompareGT(dato, PageData(Pcounter), 3 + Data_Key_Lgth * INF) Then
                    Pp2 = INF
                    Exit Do

                Else

                    If INF > 0 Then
                        Pp2 = INF - 1
                    Else
                        Pp2 = 0
                    End If

                    'esta en la primera KEY DE UN GROUP PAGE
                    Exit Do
                End If
            End If
        Loop
        CheckBottomRec = False
        ' Slot 0 on a page whose first two separators are equal sets CheckBottomRec. The last
        ' inner page on the path decides this flag, which InsertKey may turn into a forced split.
        If Pp2 = 0 Then
            If BCompareEqual(PageData(Pcounter), 3, 3 + Data_Key_Lgth, KEY_SIZE) Then
                'wrong reindex, may be
                CheckBottomRec = True
            End If
        End If
        b = BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * Pp2 + KEY_SIZE)

        ' For an inner page, a True from CheckOffset2 on the child offset sets the MustReindex
        ' header byte.
        If PageData(Pcounter)(0) > 0 Then
            If CheckOffset2(b) Then
                SetMustReindex(1, "INSERT_findpath()")
            End If
        End If
        node_pointer(Pcounter) = Pp2
        Return b
    End Function

    ''' <summary>
    ''' Compares two length-byte ranges of one buffer; INSERT_findpath uses it on a page's first two
    ''' separators.
    ''' </summary>
    Private Function BCompareEqual(ByVal b() As Byte, ByVal start1 As Integer, ByVal start2 As Integer, ByVal length As Integer) As Boolean
        Dim i As Integer
        For i = 0 To length - 1
            If b(i + start1) <> b(i + start2) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Copies up to 16 bytes from start, fewer where the page ends before that.
    ''' </summary>
    Private Function showstring(ByVal b() As Byte, ByVal start As Integer) As String
        ' Bytes not copied stay 0 in the 16-byte buffer.
        Dim Cad(15) As Byte
        Array.Copy(b, start, Cad, 0, Math.Min(16, b.Length - start))

        Return Encod.GetString(Cad)
    End Function
    ''' <summary>
    ''' True when b, from start, begins with all of dato; only dato's length is compared, so an
    ''' empty dato always matches.
    ''' </summary>
    Private Function BCompareEqual(ByVal dato() As Byte, ByVal b() As Byte, ByVal start As Integer) As Boolean
        Dim Shown As String = showstring(b, start)

        For i As Integer = 0 To dato.GetUpperBound(0)
            If dato(i) <> b(i + start) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Unsigned byte-wise comparison over dato's length, where the first differing byte decides;
    ''' equal ranges are not greater. For example, dato 5, 7 against 5, 9 returns False at the
    ''' second byte.
    ''' </summary>
    Private Function BCompareGT(ByVal dato() As Byte, ByVal b() As Byte, ByVal start As Integer) As Boolean
        Dim bb As Byte
        Dim cc As Byte
        Dim Shown As String = showstring(b, start)
        For i As Integer = 0 To dato.GetUpperBound(0)
            bb = dato(i)
            cc = b(i + start)

            If bb > cc Then

                Return True
            ElseIf bb < cc Then
                Return False
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Same walk as BCompareGT, but equal ranges give True.
    ''' </summary>
    Private Function BCompareGTorEqual(ByVal dato() As Byte, ByVal b() As Byte, ByVal start As Integer) As Boolean
        Dim bb As Byte
        Dim cc As Byte
        For i As Integer = 0 To dato.GetUpperBound(0)
            bb = dato(i)
            cc = b(i + start)

            If bb > cc Then

                Return True
            ElseIf bb < cc Then
                Return False
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' True when dato sorts below the key at start; equal ranges give False.
    ''' </summary>
    Private Function BCompareLT(ByVal dato() As Byte, ByVal b() As Byte, ByVal start As Integer) As Boolean
        Dim bb As Byte
        Dim cc As Byte
        For i As Integer = 0 To dato.GetUpperBound(0)
            bb = dato(i)
            cc = b(i + start)

            If bb < cc Then
                Return True
            ElseIf bb > cc Then
                Return False
            End If
        Next
        Return False

    End Function
    ''' <summary>
    ''' Like BCompareLT, but equal ranges give True.
    ''' </summary>
    Private Function BCompareLTorEqual(ByVal dato() As Byte, ByVal b() As Byte, ByVal start As Integer) As Boolean
        Dim bb As Byte
        Dim cc As Byte
        For i As Integer = 0 To dato.GetUpperBound(0)
            bb = dato(i)
            cc = b(i + start)

            If bb < cc Then
                Return True
            ElseIf bb > cc Then
                Return False
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' Adds a record to every index, index i taking Keys(i); Keys(0) is never read. Each value is
    ''' space-padded or cut to index_size(i) characters: with size 6, "ab" gains four spaces and
    ''' "abcdefgh" becomes "abcdef".
    ''' </summary>
    Private Sub insert_keys(ByVal Keys() As String, Optional ByVal NNreg As Integer = 0)
        Dim i As Integer
        ' NNreg 0 requests a new record number, which is also persisted; every index gets the same
        ' number.
        If NNreg = 0 Then NNreg = get_next_available_key()
        For i = 1 To UBound(Keys)
            ins_key(i, ToUpper(Encod.GetBytes(Keys(i).PadRight(index_size(i)).Substring(0, index_size(i)))), NNreg)
        Next
    End Sub
    ''' <summary>
    ''' Inserts dato one slot past the position that search_EXACT_KEY leaves in bottom_node and
    ''' node_pointer. A new first leaf entry is pushed into the ancestors, and the page is split
    ''' when it fills.
    ''' </summary>
    Private Sub insert_new_key(ByVal Key As Integer, ByVal dato() As Byte, ByVal nreg1 As Integer)
        Dim Ss As Integer

        Ss = search_EXACT_KEY(Key, dato, nreg1)

        ErroIdx = 0

        Dim MaxRecs As Integer = MAX_IDXS_PER_PAGE(Key)
        ' PageNum is a tree level, the slot in PageData and KeyOffsets, not a page offset.
        Dim PageNum As Integer = bottom_node

        Dim KeysCount As Integer = GetNumRecs(PageNum)
        Dim Pcounter As Integer
        ' An empty root leaf takes the key at slot 0; otherwise it goes one past the cursor.
        If KeysCount = 0 And PageNum = 0 Then
            'first key
        Else
            Pcounter = node_pointer(PageNum) + 1
        End If
        Dim Data_Key_Lgth As Integer = index_size(Key) + 4
        Dim i As Integer
        ' Shifts later entries up by one, and Array.Copy handles the overlap. With Data_Key_Lgth
        ' 14 and slot 2, bytes from 31 move to 45, for 1023 - 45 = 978 bytes.
        If MaxRecs - 1 > Pcounter Then
            Dim Target As Integer
            Target = 3 + Data_Key_Lgth * (Pcounter + 1)
            Array.Copy(PageData(PageNum), 3 + Data_Key_Lgth * Pcounter, PageData(PageNum), Target, 1023 - Target)
        End If
        AddToPageData(PageData(PageNum), 3 + Data_Key_Lgth * Pcounter, dato, nreg1)
        ' The entry at node_pointer(i) in each ancestor is rewritten with AddToPageData. The walk
        ' stops after the first ancestor whose pointer is not 0, because above it the smallest key
        ' of the subtree is unchanged.
        If Pcounter = 0 Then
            For i = PageNum - 1 To 0 Step -1
                GetKeyData(KeyOffsets(i), i)
                AddToPageData(PageData(i), 3 + Data_Key_Lgth * node_pointer(i), dato, nreg1)
                PutKeyDataB(KeyOffsets(i), PageData(i))
                PutKeyDataB(KeyOffsets(i), PageData(i))
                If node_pointer(i) <> 0 Then Exit For
            Next
        End If

        KeysCount += 1
        SetNumRecs(PageNum, (KeysCount))

        PutKeyDataB(KeyOffsets(PageNum), PageData(PageNum))

        ' A page is split as soon as it reaches MaxRecs entries.
        If MaxRecs = (KeysCount) Then
            new_page(Key, PageNum)
        End If
    End Sub
    ''' <summary>
    ''' Stores the entry count in bytes 1 and 2; CShort throws OverflowException above 32767.
    ''' </summary>
    Private Sub SetNumRecs(ByVal P As Integer, ByVal recs As Integer)
        Array.Copy(BitConverter.GetBytes(CShort(recs)), 0, PageData(P), 1, 2)
    End Sub
    Private Function GetNumRecs(ByVal P As Integer) As Integer
        Return BitConverter.ToInt16(PageData(P), 1)
    End Function
    ''' <summary>
    ''' An entry is the key bytes followed by four bytes of NNreg; its length comes from Datos, not
    ''' KEY_SIZE.
    ''' </summary>
    Private Sub AddToPageData(ByVal PD() As Byte, ByVal Position As Integer, ByVal Datos() As Byte, ByVal NNreg As Integer)
        Dim DReg() As Byte

        Array.Copy(Datos, 0, PD, Position, Datos.Length)
        DReg = BitConverter.GetBytes(NNreg)
        Array.Copy(DReg, 0, PD, Position + Datos.Length, 4)
    End Sub
    ''' <summary>
    ''' Inserts a separator one slot after node_pointer(Pcounter), the entry that led to the split
    ''' child, and writes the page back. It returns False when the page is full, or when
    ''' CheckBottomRec is set below the root, so the caller splits it.
    ''' </summary>
    Private Function insert_node(ByVal Pcounter As Integer, ByVal MaxRecs As Integer, ByVal Data_Key_Lgth As Integer, ByVal Key_Offset As Integer, ByVal dato() As Byte, ByVal nreg1 As Integer) As Boolean

        KEY_SIZE = Data_Key_Lgth - 4
        Dim KeysCount As Integer = GetNumRecs(Pcounter)
        Dim Pp2 As Integer = node_pointer(Pcounter) + 1
        If MaxRecs - 1 > Pp2 Then
            Dim Target As Integer
            Target = 3 + Data_Key_Lgth * (Pp2 + 1)
            Array.Copy(PageData(Pcounter), 3 + Data_Key_Lgth * Pp2, PageData(Pcounter), Target, NsFileHelpers.PageSize - Target)
        End If
        AddToPageData(PageData(Pcounter), 3 + Data_Key_Lgth * (Pp2), dato, nreg1)
        KeysCount += 1
        SetNumRecs(Pcounter, KeysCount)
        PutKeyDataB(Key_Offset, PageData(Pcounter))
        If MaxRecs = (KeysCount) Then
            insert_node = False
        Else
            insert_node = True
        End If
        If CheckBottomRec And Pcounter > 0 Then
            insert_node = False
        End If
    End Function

    ''' <summary>
    ''' Places a key in a leaf in order. Equal keys are ordered by ascending record number. Returns
    ''' False when the leaf is full or CheckBottomRec is still set below the root, meaning new_page
    ''' must run.
    ''' </summary>
    Private Function InsertKey(ByVal Pcounter As Integer, ByVal MaxRecs As Integer, ByVal Data_Key_Lgth As Integer, ByVal Key_Offset As Integer, ByVal Dato() As Byte, ByVal nreg1 As Integer) As Boolean
        Dim INF As Integer
        Dim SUP As Integer
        Dim MED As Integer
        Dim Pp2 As Integer
        KEY_SIZE = Data_Key_Lgth - 4

        Dim KeysCount As Integer = GetNumRecs(Pcounter)
        ' Zero and one entry are placed directly; the search needs at least two.
        Select Case KeysCount
            Case 0
                Pp2 = 0
            Case 1
                If BCompareLT(Dato, PageData(Pcounter), 3) Then
                    Pp2 = 0
                Else
                    If BCompareEqual(Dato, PageData(Pcounter), 3) Then
                        ' MED is still 0 here, so this reads the only entry's record number.
                        If nreg1 > BitConverter.ToInt32(PageData(Pcounter), Data_Key_Lgth * (MED) + 3 + KEY_SIZE) Then
                            Pp2 = 1
                        Else
                            Pp2 = 0
                        End If
                    Else
                        Pp2 = 1
                    End If
                End If
            Case Else
                ' Example: with keys B, D, F and Dato E, MED 1 sets INF to 1; E is above D but not
                ' above F, so it goes at slot 2.
                INF = 0
                SUP = KeysCount - 1
                Do

                    'make our mid-point the midpoint between our two bounds
                    MED = (SUP - INF) \ 2 + INF

                    'check the value at MED
                    If BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                        ' Equal keys are ordered by record number: scan forward until the key
                        ' differs, a larger record number appears, or the page ends.
                        If nreg1 > BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * MED + KEY_SIZE) Then
                            Do
                                MED += 1
                                If Not BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                                    Pp2 = MED
                                    Exit Do
                                End If
                                If nreg1 < BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * MED + KEY_SIZE) Then
                                    Pp2 = MED
                                    Exit Do
                                End If
                                If MED = KeysCount - 1 Then
                                    Pp2 = KeysCount
                                    Exit Do
                                End If
                            Loop

                        Else
                            ' Otherwise scan backward; a run of equal keys may continue into the
                            ' previous leaf.
                            Do
                                MED -= 1
                                ' GET_previous loads the previous leaf into this level and updates
                                ' its KeyOffsets entry. If that leaf's last key differs, get_next
                                ' returns to this leaf and the key goes at slot 0, as it also does
                                ' at the start of the tree; otherwise the scan goes on in the
                                ' previous leaf.
                                If MED < 0 Then
                                    node_pointer(Pcounter) = 0
                                    bottom_node = Pcounter

                                    GET_previous()
                                    KeysCount = GetNumRecs(Pcounter)
                                    If Not BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * node_pointer(Pcounter)) Then
                                        get_next()
                                        node_pointer(Pcounter) = 0
                                        Pp2 = 0
                                        KeysCount = (GetNumRecs(Pcounter))
                                        Exit Do
                                    End If
                                    If ErroIdx = 13 Then
                                        ErroIdx = 0
                                        Pp2 = 0
                                        Exit Do
                                    End If
                                    MED = node_pointer(Pcounter)
                                End If

                                If Not BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                                    Pp2 = MED + 1
                                    Exit Do
                                End If
                                If nreg1 > BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * (MED) + KEY_SIZE) Then
                                    Pp2 = MED + 1
                                    Exit Do
                                End If

                            Loop
                        End If
                        Exit Do
                    Else
                        If BCompareLT(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * MED) Then
                            'KEY
                            SUP = MED
                        Else
                            INF = MED
                        End If
                    End If

                    ' With adjacent bounds the slot is chosen from the SUP and INF entries, and
                    ' ties are settled by record number.
                    If SUP - INF < 2 Or SUP - INF = 0 Then
                        'determine if we should put it at INF or SUP(INF=SUP-1)

                        If BCompareGT(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * SUP) Then
                            Pp2 = SUP + 1
                            Exit Do

                        ElseIf BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * SUP) Then
                            'si empata
                            If nreg1 > BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * SUP + KEY_SIZE) Then
                                Pp2 = SUP + 1
                            Else
                                Pp2 = SUP
                            End If
                            Exit Do
                        ElseIf BCompareEqual(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * INF) Then
                            If nreg1 > BitConverter.ToInt32(PageData(Pcounter), 3 + Data_Key_Lgth * INF + KEY_SIZE) Then
                                Pp2 = INF + 1
                                Exit Do
                            Else
                                ' A tie at slot 0 does not exit: the next pass gives MED 0 and the
                                ' equal branch, which checks the previous leaf for more equal
                                ' keys.
                                Pp2 = INF
                                If INF > 0 Then Exit Do
                            End If
                        Else

                            If BCompareGT(Dato, PageData(Pcounter), 3 + Data_Key_Lgth * INF) Then
                                Pp2 = INF + 1
                                Exit Do

                            Else
                                Pp2 = INF

                                Exit Do
                            End If
                        End If

                    End If
                Loop
        End Select
        Dim i As Integer
        ' Same overlapping shift as in insert_new_key, skipped when Pp2 is the last slot allowed.
        If MaxRecs - 1 > Pp2 Then
            Dim Target, Start As Integer
            Target = 3 + Data_Key_Lgth * (Pp2 + 1)
            Start = 3 + Data_Key_Lgth * Pp2
            Array.Copy(PageData(Pcounter), Start, PageData(Pcounter), Target, 1023 - Target)
        End If
        AddToPageData(PageData(Pcounter), 3 + Data_Key_Lgth * (Pp2), Dato, nreg1)
        ' A new slot 0 copies only the key bytes into each ancestor's separator, keeping child
        ' pointers, and stops after the first ancestor whose pointer is not 0. Any other slot
        ' clears CheckBottomRec.
        If Pp2 = 0 Then
            For i = Pcounter - 1 To 0 Step -1
                GetKeyData(KeyOffsets(i), i)
                Array.Copy(Dato, 0, PageData(i), 3 + Data_Key_Lgth * node_pointer(i), Dato.Length)

                PutKeyDataB(KeyOffsets(i), PageData(i))
                If node_pointer(i) <> 0 Then Exit For
            Next
        Else
            CheckBottomRec = False
        End If
        KeysCount += 1
        SetNumRecs(Pcounter, (KeysCount))
        ' The page is written to KeyOffsets(Pcounter), not Key_Offset, because the backward scan
        ' may have moved this level to the previous leaf.
        PutKeyDataB(KeyOffsets(Pcounter), PageData(Pcounter))
        If MaxRecs = (KeysCount) Then
            InsertKey = False
        Else
            InsertKey = True
        End If
        If CheckBottomRec And Pcounter > 0 Then InsertKey = False
    End Function

    ''' <summary>
    ''' Splits the full page at level Pcounter. The upper entries move to a page appended to the key
    ''' file, and that page's first key goes into the parent, recursing upward while parents fill. A
    ''' root split keeps the root's offset and rebuilds it as an inner page with two entries.
    ''' </summary>
    Private Sub new_page(ByVal Key As Integer, ByVal Pcounter As Integer)
        Dim Data_Key_Lgth As Integer = index_size(Key) + 4
        Dim leaf_node As Byte = CByte(PageData(Pcounter)(0))
        Dim NumRecs As Integer = GetNumRecs(Pcounter)
        Dim SplitPoint As Integer = NumRecs \ 2     ' position of split key
        Dim desp As Integer
        Dim SplitKey(index_size(Key) - 1) As Byte
        Array.Copy(PageData(Pcounter), 3 + Data_Key_Lgth * (SplitPoint), SplitKey, 0, index_size(Key))

        ' A middle key inside a run of duplicates moves the split back to the run's start, so all
        ' the duplicates go right. For example, with keys A, B, C, C, C, C, D, E split at 4, desp
        ' stops at 1 (B) and the split becomes 2.
        If Not BCompareEqual(SplitKey, PageData(Pcounter), 3 + Data_Key_Lgth * (SplitPoint - 1)) Then
            GoTo Bypass_SplitPoint_Adjust
        End If

        ' A run starting at slot 0 keeps the middle split point.
        If BCompareEqual(SplitKey, PageData(Pcounter), 3) Then
            GoTo Bypass_SplitPoint_Adjust
        End If

        desp = SplitPoint - 2
        ' The scan cannot pass slot 0, since slot 0 was shown to differ from SplitKey.
        Do Until Not BCompareEqual(SplitKey, PageData(Pcounter), 3 + Data_Key_Lgth * desp)
            desp -= 1
        Loop
        SplitPoint = desp + 1
        GoTo Bypass_SplitPoint_Adjust

Bypass_SplitPoint_Adjust:

        Dim NumberOfKeys As Integer = NumRecs - SplitPoint

        Dim i As Integer
        Dim PageNum As Integer
        Dim res As Boolean

        Dim StartPos As Integer = 3
        Dim SourcePos As Integer = 3 + Data_Key_Lgth * (SplitPoint)

        ' PageData(Pcounter + 1) is reused as scratch; the child it held has already been written.
        If PageData(Pcounter + 1) Is Nothing Then
            ReDim Preserve PageData(Pcounter + 1)(1023)
        ElseIf PageData(Pcounter + 1).Length = 0 Then
            ReDim Preserve PageData(Pcounter + 1)(1023)
        End If
        Array.Copy(PageData(Pcounter), SourcePos, PageData(Pcounter + 1), StartPos, Data_Key_Lgth * NumberOfKeys)
        PageData(Pcounter + 1)(0) = leaf_node
        SetNumRecs(Pcounter + 1, NumberOfKeys)
        ' This offset is read back as KeyOffsets(Pcounter + 2) once Pcounter is lowered below.
        KeyOffsets(Pcounter + 1) = get_next_available_page()
        ' SplitKey becomes the new page's first key, the separator the parent receives.
        Array.Copy(PageData(Pcounter + 1), 3, SplitKey, 0, index_size(Key))

        PutKeyDataB(KeyOffsets(Pcounter + 1), PageData(Pcounter + 1))

        ' Clears everything from the first moved entry onward, so the kept half holds no stale
        ' entries.
        For i = 3 + Data_Key_Lgth * (SplitPoint) To 1023
            PageData(Pcounter)(i) = 0
        Next
        PageData(Pcounter)(0) = leaf_node

        SetNumRecs(Pcounter, SplitPoint)

        ' The right page was written first, so the left half gets a distinct offset at the new end
        ' of the file.
        If Pcounter = 0 Then
            PageNum = get_next_available_page()

            Dim xdat(index_size(Key) - 1) As Byte
            Array.Copy(PageData(Pcounter), 3, xdat, 0, index_size(Key))
            PutKeyDataB(PageNum, PageData(Pcounter))
            ' The root becomes an empty inner page at its old offset, so index_offset needs no
            ' change.
            PageData(Pcounter) = New Byte(1023) {}
            PageData(Pcounter)(0) = 1
            ' InsertKey puts the left half's first key, pointing to PageNum, at slot 0 and writes
            ' the root.
            res = InsertKey(Pcounter, MAX_IDXS_PER_PAGE(Key), Data_Key_Lgth, KeyOffsets(Pcounter), xdat, PageNum)
            ' With the pointer at 0, insert_node places the right page's separator at slot 1.
            node_pointer(Pcounter) = 0
            'insert first record
            res = insert_node(Pcounter, MAX_IDXS_PER_PAGE(Key), Data_Key_Lgth, KeyOffsets(Pcounter), SplitKey, KeyOffsets(Pcounter + 1))

        Else
            ' The kept half is stored, then work moves to the parent, whose buffer still holds the
            ' page from the descent.
            PutKeyDataB(KeyOffsets(Pcounter), PageData(Pcounter))
            Pcounter -= 1

            res = insert_node(Pcounter, MAX_IDXS_PER_PAGE(Key), Data_Key_Lgth, KeyOffsets(Pcounter), SplitKey, KeyOffsets(Pcounter + 2))

            ' A full parent is split in turn, possibly up to the root.
            If Not res Then
                new_page(Key, Pcounter)
            End If
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Prepares the indexes for use. It allocates ten level buffers, opens the key file and
    ''' rebuilds it when needed, then loads each index's key size, root offset and page capacity.
    ''' </summary>
    Private Sub open_index()
        Dim i As Integer
        Dim ll As Integer

        ErroIdx = 0
        For i = 0 To 9
            PageData(i) = New Byte(1023) {}
        Next
        OpenKeyFile(False)
        Dim ReIdx As Boolean = False
        If KeyFStream.Length = 0 Then ReIdx = True
        ' A rebuild happens for an empty key file, or when a data file above 65536 bytes has a key
        ' file over twice its size. ReIndex is tried up to 10 times, 100 ms apart, stopping at its
        ' first True.
        If DataFStream.Length > 65536 And KeyFStream.Length > (DataFStream.Length * 2) Then ReIdx = True

        If ReIdx Then
            Dim salir As Boolean = False
            For i = 1 To 10
                salir = ReIndex(True)
                If salir Then Exit For
                Thread.Sleep(100)
            Next
        End If


        mh = GetKeyDataMh()
        ' Index headers follow the main header back to back, at 1-based offsets advanced by Len of
        ' each header; indexes are numbered from 1.
        ll = Len(mh) + 1
        Version.SetVersion(1, mh.Version)
        Version.SetVersion(2, mh.VersionTabla)
        For i = 1 To mh.indexes
            ih = GetKeyDataIH(ll)
            ll += Len(ih)
            index_size(i) = ih.index_lgth
            index_offset(i) = ih.first_page
            ' With a 1024-byte page and a 10-byte key, (1024 - 3) \ 14 = 72 entries fit.
            MAX_IDXS_PER_PAGE(i) = (NsFileHelpers.PageSize - 3) \ (index_size(i) + 4)

        Next

        Dim RepairError As Boolean = False

    End Sub
    ''' <summary>
    ''' Writes the fields in the order GetKeyDataIH reads them, at the same 1-based offset, with no
    ''' retry.
    ''' </summary>
    Private Sub PutKeyDataIH(ByVal xKeyOffset As Integer, ByVal xPData As index_header)
        KeyBWrite.BaseStream.Seek(xKeyOffset - 1, SeekOrigin.Begin)
        KeyBWrite.Write(xPData.index_lgth)
        KeyBWrite.Write(xPData.first_page)
    End Sub
    ''' <summary>
    ''' Writes the fields in GetKeyDataMh's order from byte 0, with no retry.
    ''' </summary>
    Private Sub PutKeyDataMH(ByVal xPData As main_header)
        KeyBWrite.BaseStream.Seek(0, SeekOrigin.Begin)
        KeyBWrite.Write(xPData.indexes)
        KeyBWrite.Write(xPData.page_size)
        KeyBWrite.Write(xPData.nreg_counter)
        KeyBWrite.Write(xPData.del_nreg_counter)
        KeyBWrite.Write(xPData.Version)
        KeyBWrite.Write(xPData.MustReindex)
        KeyBWrite.Write(xPData.VersionTabla)
    End Sub


    ''' <summary>
    ''' Byte 13 follows the 1 + 2 + 4 + 4 + 2 bytes of the earlier header fields. A failure in the
    ''' write or the audit repeats both steps through the retry state.
    ''' </summary>
    Private Sub SetMustReindex(ByVal Value As Byte, ByVal message As String)
        Dim _LastIdxLockAquire As New LockRetryState(DataFileName, "NSC", "SetMustReindex", AddressOf HeldLocks)
        Do
            Try
                KeyBWrite.BaseStream.Seek(13, SeekOrigin.Begin)
                KeyBWrite.Write(CByte(Value))
                AuditFile(message)
                Exit Do
            Catch ex As Exception
                _LastIdxLockAquire.Retry(ex)
            End Try
        Loop
    End Sub
End Class
