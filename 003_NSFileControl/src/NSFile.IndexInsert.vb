' Maintains a B-tree style key index that lives either in an open binary file or in the IdxData
' string. ins_key descends from an index's root page through node pages, using INSERT_findpath to
' choose a child at each level. InsertKey then places the key with its record number in sorted
' order on the leaf page reached. Each page is a fixed-length string: byte 1 flags leaf (0) or
' node (1), bytes 2-3 hold the entry count, and from position 4 come entries made of a key plus a
' 4-byte pointer. The path taken is kept per level in the shared KeyOffsets, node_pointer and
' page_data arrays, which InsertKey, new_page and the GET_previous routines reuse, so they depend
' on a descent having filled them. Every page read and write goes through the
' GetKeyData/PutKeyData family, which picks the file or IdxData according to InMemory.
Partial Public Class NSFile

#Region "Dims"

    ''' <summary>
    ''' Number of characters taken from IdxData per page in memory mode; less the 3 header bytes it
    ''' leaves the 1021 bytes that open_index divides into entries.
    ''' </summary>
    Const PageSize As Int32 = 1024

#End Region

#Region "get_previous"

    ''' <summary>
    ''' Steps the cursor at level bottom_node back one entry and returns the 4-byte value stored
    ''' after that entry's key. When the cursor falls below 0 it asks the parent level for the
    ''' previous page; ErroIdx 13 coming back means there is no earlier page, so the cursor is
    ''' pinned at 0 and the current page's first entry is returned.
    ''' </summary>
    Private Function GET_previous() As Int32

        ' Clearing ErroIdx first lets the check below see only a result produced by this walk.
        ErroIdx = 0
        With Me
            Dim page_counterx As Int32
            page_counterx = bottom_node
            node_pointer(page_counterx) = node_pointer(page_counterx) - 1
            If (node_pointer(page_counterx) < 0) Then
                GET_previous_PAGE(page_counterx - 1)
                If (ErroIdx = 13) Then
                    node_pointer(page_counterx) = 0
                Else
                    ' Points at the reloaded page's last entry, the count minus one, e.g. a count
                    ' of 5 gives pointer 4.
                    node_pointer(page_counterx) = CVI(Mid(page_data(page_counterx), 2, 2)) - 1
                End If
            Else
            End If
            ' Offset example: with KEY_SIZE 10 and pointer 2 the value is read from 4 + 2*14 + 10
            ' = 42.
            GET_previous = CVL(Mid(page_data(page_counterx), 4 + node_pointer(page_counterx) * (KEY_SIZE + 4) + KEY_SIZE, 4))
        End With

    End Function

#End Region

#Region "get_previous_Page"

    ''' <summary>
    ''' Recursively moves level Pcounter back one entry, then loads the child that entry points to
    ''' into level Pcounter+1 and sets that child's cursor to its last entry. Borrowing climbs
    ''' toward the root; running past level 0 sets ErroIdx to 13, and each level on the way down
    ''' clamps its cursor to 0 and stops, leaving deeper pages as they were.
    ''' </summary>
    Private Sub GET_previous_PAGE(ByVal Pcounter As Int32)

        If Pcounter < 0 Then
            ErroIdx = 13
        Else
            With Me
                ' The page is reloaded because this level's page_data slot may have been
                ' overwritten since the descent.
                GetKeyData(Key_File, KeyOffsets(Pcounter), Pcounter)
                node_pointer(Pcounter) = node_pointer(Pcounter) - 1
                If node_pointer(Pcounter) < 0 Then
                    GET_previous_PAGE(Pcounter - 1)
                    If ErroIdx = 13 Then
                        node_pointer(Pcounter) = 0
                        Exit Sub
                    End If
                End If
                ' The child's offset is stored as the next level's offset so later writes to that
                ' level go to the page now loaded there.
                KeyOffsets(Pcounter + 1) = CVL(Mid(page_data(Pcounter), 4 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE, 4))
                GetKeyData(Key_File, KeyOffsets(Pcounter + 1), Pcounter + 1)
                node_pointer(Pcounter + 1) = CVI(Mid(page_data(Pcounter + 1), 2, 2)) - 1
            End With
        End If

    End Sub

#End Region

#Region "GetKeyDataIH"

    ''' <summary>
    ''' Reads one index header at xKeyOffset. In memory mode the layout is the key length in one
    ''' byte followed by the 4-byte first-page offset, the same layout PutKeyDataIH writes.
    ''' </summary>
    Private Sub GetKeyDataIH(ByVal xKeyFile As Int32, ByVal xKeyOffset As Int32, ByRef xPData As index_header)

        Dim End_O_Error As Int32
        If Not InMemory Then
            ' On failure the handler retries the same FileGet with Resume; End_O_Error counts the
            ' failures, and the 100th raises error 50224 carrying the last error's description
            ' instead of retrying again.
            On Error GoTo Error_H
            FileGet(xKeyFile, xPData, xKeyOffset)
        Else
            xPData.index_lgth = Mid(IdxData, xKeyOffset, 1)
            xPData.first_page = CVL(Mid(IdxData, xKeyOffset + 1, 4))
        End If
        Exit Sub
Error_H:
        End_O_Error = End_O_Error + 1
        If (End_O_Error Mod 100) = 0 Then
            Err.Raise(50224, , Err.Description)
        End If
        If End_O_Error > 1000 Then
            Resume Next
        End If
        Resume

    End Sub

#End Region

#Region "GetKeyDataMh"

    ''' <summary>
    ''' Reads the main header from the file with the same retry rule; in memory mode nothing is read
    ''' and xPData keeps what it held.
    ''' </summary>
    Private Sub GetKeyDataMh(ByRef xKeyFile As Int32, ByRef xKeyOffset As Int32, ByRef xPData As Main_header)

        Dim End_O_Error As Int32
        If Not InMemory Then
            On Error GoTo Error_H
            FileGet(xKeyFile, xPData, xKeyOffset)
        End If
        Exit Sub
Error_H:
        End_O_Error = End_O_Error + 1
        If (End_O_Error Mod 100) = 0 Then
            Err.Raise(50224, , Err.Description)
        End If
        If End_O_Error > 1000 Then
            Resume Next
        End If
        Resume

    End Sub

#End Region

#Region "GetKeyDataEx"

    ''' <summary>
    ''' Fills xPData with Len(xPData) characters from the file or from IdxData, so the caller must
    ''' size the string first; in memory mode a read running past the end of IdxData is padded with
    ''' spaces by LSet.
    ''' </summary>
    Private Sub GetKeyDataEx(ByRef xKeyFile As Int32, ByRef xKeyOffset As Int32, ByRef xPData As String)

        Dim End_O_Error As Int32
        If Not InMemory Then
            On Error GoTo Error_H
            FileGet(xKeyFile, xPData, xKeyOffset)
        Else
            xPData = LSet(Mid(IdxData, xKeyOffset, Len(xPData)), Len(xPData))
        End If
        Exit Sub
Error_H:
        End_O_Error = End_O_Error + 1
        If (End_O_Error Mod 100) = 0 Then
            Err.Raise(50224, , Err.Description)
        End If
        If End_O_Error > 1000 Then
            Resume Next
        End If
        Resume

    End Sub

#End Region

#Region "GetKeyData"

    ''' <summary>
    ''' Loads one page into page_data(pcounterx). A binary FileGet into a string reads as many bytes
    ''' as the string already holds, which is why open_index pre-fills every slot to the page size.
    ''' </summary>
    Private Sub GetKeyData(ByRef Key_File As Int32, ByRef Key_Offset As Int32, ByRef pcounterx As Int32)

        Dim End_O_Error As Int32
        If Not InMemory Then
            On Error GoTo Error_H
            FileGet(Key_File, page_data(pcounterx), Key_Offset)
        Else
            ' Exactly PageSize characters are taken, then padded or cut to the slot's current
            ' length.
            page_data(pcounterx) = LSet(Mid(IdxData, Key_Offset, PageSize), Len(page_data(pcounterx)))
        End If

        Exit Sub
Error_H:
        ' Errors 52 and 63 are passed straight up with source "NSIDX" rather than retried; any
        ' other error gets the same retry-then-50224 handling as the header readers.
        If Err.Number = 52 Or Err.Number = 63 Then
            Err.Raise(Err.Number, "NSIDX", Err.Description)
        Else
            End_O_Error = End_O_Error + 1
            If (End_O_Error Mod 100) = 0 Then
                Err.Raise(50224, , Err.Description)
            End If
            If End_O_Error > 1000 Then
                Resume Next
            End If
            Resume
        End If

    End Sub

#End Region

#Region "Ins_key"

    ''' <summary>
    ''' Inserts one key with its record number into index Key. Starting at level 0 with the index's
    ''' root offset, it reads each page; on node pages INSERT_findpath records the chosen entry in
    ''' node_pointer and returns the child offset for the next level, and the first leaf reached
    ''' takes the key through InsertKey.
    ''' </summary>
    Private Sub ins_key(ByRef Key As Int32, ByRef dato As String, ByRef NNreg As Int32)

        Dim page_counterx As Int32
        With Me
            page_counterx = 0
            'get it started
            KeyOffsets(page_counterx) = index_offset(Key)
            Dim data_key_lgth As Int32 = index_size(Key) + 4
            ' KEY_SIZE is shared by every routine here, so it must be set for this index before
            ' any page is searched.
            KEY_SIZE = index_size(Key)

            Do
                'get the page

                GetKeyData(Key_File, KeyOffsets(page_counterx), page_counterx)
                'Search the page of keys
                If Asc(page_data(page_counterx)) = 0 Then

                    Dim InsertOk As Boolean
                    InsertOk = InsertKey(Key_File, page_counterx, MAX_IDXS_PER_PAGE(Key), data_key_lgth, KeyOffsets(page_counterx), dato, NNreg)
                    ' False means the leaf is now full, or that CheckBottomRec asks for a split on
                    ' a non-root level; new_page then splits the page and pushes a separator
                    ' upward.
                    If Not InsertOk Then
                        new_page(Key, page_counterx)
                    End If

                    Exit Do
                Else
                    KeyOffsets(page_counterx + 1) = INSERT_findpath(page_counterx, dato, data_key_lgth)
                    page_counterx = page_counterx + 1
                End If
            Loop
        End With

    End Sub

#End Region

#Region "Insert_findpath"

    ''' <summary>
    ''' Binary-searches a node page for the last entry whose key is not above dato, the child whose
    ''' range covers it, and returns that entry's 4-byte child pointer. Example with keys B, F, M
    ''' and dato G: the middle is F, G is not below it so midd becomes 1, the span drops to 1, and G
    ''' is below M but above F, so entry 1 is chosen. A dato below every key falls back to entry 0.
    ''' </summary>
    Private Function INSERT_findpath(ByRef Pcounter As Int32, ByRef dato As String, ByRef Data_Key_Lgth As Int32) As Int32

        Dim koff As Int32
        Dim midd As Int32
        Dim endd As Int32
        Dim Last_Idx_Pos_no As Int32
        Dim Last_Idx_Pos As Int32
        With Me
            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2))
            midd = 0
            endd = Last_Idx_Pos - 1
            Do
                ' An empty page gives entry 0.
                If endd < 0 Then
                    'searching for the record before...
                    Last_Idx_Pos_no = 0
                    Exit Do
                End If
                Last_Idx_Pos_no = ((endd - midd) \ 2) + midd
                If dato = (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                    ' On an exact hit the search walks forward to the last of a run of equal keys,
                    ' stopping at the page's last entry, so the descent takes the rightmost child
                    ' holding that key.
                    Do
                        Last_Idx_Pos_no = Last_Idx_Pos_no + 1
                        If Last_Idx_Pos_no = Last_Idx_Pos Then
                            Last_Idx_Pos_no = Last_Idx_Pos - 1
                            Exit Do
                        End If
                        If dato <> (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                            Last_Idx_Pos_no = Last_Idx_Pos_no - 1
                            Exit Do
                        End If

                    Loop
                    Exit Do
                End If
                If dato < (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                    endd = Last_Idx_Pos_no
                Else
                    midd = Last_Idx_Pos_no
                End If
                ' Once midd and endd are adjacent the choice is between them: endd if dato reaches
                ' its key, midd if dato is above its key, else the entry before midd, never below
                ' 0.
                If (endd - midd <= 1) Then
                    If dato >= (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * endd, KEY_SIZE)) Then
                        Last_Idx_Pos_no = endd
                    ElseIf dato > (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * midd, KEY_SIZE)) Then
                        Last_Idx_Pos_no = midd
                    Else
                        If midd > 0 Then
                            Last_Idx_Pos_no = midd - 1
                        Else
                            Last_Idx_Pos_no = 0
                        End If
                    End If
                    Exit Do
                End If
            Loop
            ' CheckBottomRec records whether the descent takes the leftmost child while this
            ' page's first two keys are equal; InsertKey and insert_node read it to force a split
            ' on non-root levels.
            CheckBottomRec = False
            If Last_Idx_Pos_no = 0 Then
                If Mid(page_data(Pcounter), 4, KEY_SIZE) = (Mid(page_data(Pcounter), 4 + Data_Key_Lgth, KEY_SIZE)) Then
                    CheckBottomRec = True
                End If
            End If
            'This is what we where looking for!!!
            koff = CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no + KEY_SIZE, 4))
            ' node_pointer keeps the chosen entry for this level; new_page later inserts a split
            ' separator right after it, and InsertKey follows these entries to update ancestor
            ' keys.
            node_pointer(Pcounter) = Last_Idx_Pos_no
            INSERT_findpath = koff
        End With

    End Function

#End Region

#Region "insert_keys"

    ''' <summary>
    ''' Takes one record number from get_next_available_key and inserts it under every index, so all
    ''' indexes point to the same record. Keys is read from 1 to UBound, matching index numbering
    ''' from 1; element 0 is not inserted.
    ''' </summary>
    Private Sub insert_keys(ByRef Keys() As String)

        Dim nreg As Int32
        Dim Key As Int32
        Dim dato As String
        With Me
            nreg = get_next_available_key()
            For Key = 1 To UBound(Keys)
                dato = Space(index_size(Key))
                ' LSet into index_size spaces pads short keys with spaces and cuts long ones, so
                ' stored keys always fill KEY_SIZE and compare as fixed-width strings.
                dato = LSet(Keys(Key), Len(dato))
                ins_key(Key, dato, nreg)
            Next
        End With

    End Sub

#End Region

#Region "Insert new index key... :-)"

    ''' <summary>
    ''' Places the key right after the entry where search_EXACT_KEY left the cursor at level
    ''' bottom_node, without searching the page itself; an empty root page takes the key at entry 0.
    ''' </summary>
    Private Sub insert_new_key(ByRef Key As Int32, ByRef dato As String, ByRef nreg1 As Int32)

        Dim ix As Int32
        Dim Last_Idx_Pos As Int32
        Dim Pcounter As Int32
        Dim Last_Idx_Pos_no As Int32
        With Me
            ix = search_EXACT_KEY(Key, dato, nreg1)
            ErroIdx = 0
            Dim MAX_IDXS As Int32
            MAX_IDXS = MAX_IDXS_PER_PAGE(Key)
            Pcounter = bottom_node
            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2))
            If (Last_Idx_Pos = 0) And (Pcounter = 0) Then
                Last_Idx_Pos_no = 0
            Else
                Last_Idx_Pos_no = node_pointer(Pcounter) + 1
            End If
            Dim data_key_lgth As Int32 = index_size(Key) + 4
            ' Mid assignment never lengthens the string, so copying the tail one entry to the
            ' right drops the last entry's bytes off the end; this is done only while there is
            ' room after the insertion point.
            If MAX_IDXS - 1 > Last_Idx_Pos_no Then
                Mid(page_data(Pcounter), 4 + data_key_lgth * (Last_Idx_Pos_no + 1)) = Mid(page_data(Pcounter), 4 + data_key_lgth * (Last_Idx_Pos_no))
            End If
            Mid(page_data(Pcounter), 4 + data_key_lgth * (Last_Idx_Pos_no), data_key_lgth) = dato & MKL(nreg1)  'places the key...
            'Need to check and see if there are keys lower - then we have to update.
            If Last_Idx_Pos_no = 0 Then
                Dim midd As Int32
                ' A key placed first on a page changes that page's lowest key, so each parent
                ' entry leading here gets the new key. Mid limited to KEY_SIZE writes only the key
                ' part and keeps the parent's child pointer. Climbing stops at the first parent
                ' entry that is not its page's first, since levels above it are unaffected.
                For midd = Pcounter - 1 To 0 Step -1
                    GetKeyData(Key_File, KeyOffsets(midd), midd)
                    Mid(page_data(midd), 4 + data_key_lgth * node_pointer(midd), KEY_SIZE) = dato & MKL(nreg1)  'places the key...
                    PutKeyData(Key_File, KeyOffsets(midd), page_data(midd))
                    If node_pointer(midd) <> 0 Then
                        Exit For
                    End If
                Next
            End If
            Last_Idx_Pos = Last_Idx_Pos + 1
            Mid(page_data(Pcounter), 2, 2) = MKI(Last_Idx_Pos) 'replace in string
            PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))
            ' A page that reaches MAX_IDXS is split at once, so no page stays full.
            If MAX_IDXS = Last_Idx_Pos Then
                new_page(Key, Pcounter)
            End If
        End With

    End Sub

#End Region

#Region "Insert_node"

    ''' <summary>
    ''' Inserts an entry directly after node_pointer(Pcounter) without searching; new_page uses it
    ''' to add a separator with the new page's offset next to the entry that led to the page just
    ''' split. Returns False when the page is now full, or on a non-root level when CheckBottomRec
    ''' is set, telling the caller to split.
    ''' </summary>
    Private Function insert_node(ByRef Key_File As Int32, ByRef Pcounter As Int32, ByRef MaxRecs As Int32, ByRef Data_Key_Lgth As Int32, ByRef Key_Offset As Int32, ByRef dato As String, ByRef nreg1 As Int32) As Boolean

        KEY_SIZE = Data_Key_Lgth - 4
        With Me
            Dim Last_Idx_Pos As Int32
            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2)) 'get current number on page
            Dim Last_Idx_Pos_no As Int32
            Last_Idx_Pos_no = node_pointer(Pcounter) + 1
            If MaxRecs - 1 > Last_Idx_Pos_no Then
                Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no + 1)) = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no))
            End If
            Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no), Data_Key_Lgth) = dato & MKL(nreg1)  'places the key...
            Last_Idx_Pos = Last_Idx_Pos + 1

            Mid(page_data(Pcounter), 2, 2) = MKI(Last_Idx_Pos) 'replace in string
            PutKeyData(Key_File, Key_Offset, page_data(Pcounter))
            If MaxRecs = Last_Idx_Pos Then
                insert_node = False
            Else
                insert_node = True
            End If
            If (CheckBottomRec) And (Pcounter > 0) Then
                insert_node = False
            End If
        End With
    End Function

#End Region

#Region "InsertKey"

    ''' <summary>
    ''' Places Dato with record number nreg1 in sorted order on a leaf and writes the page back;
    ''' equal keys are ordered by record number. Returns True unless the page is now full or
    ''' CheckBottomRec asks for a split on a non-root level.
    ''' </summary>
    Private Function InsertKey(ByRef Key_File As Int32, ByRef Pcounter As Int32, ByRef MaxRecs As Int32, ByRef Data_Key_Lgth As Int32, ByRef Key_Offset As Int32, ByRef Dato As String, ByRef nreg1 As Int32) As Boolean

        KEY_SIZE = Data_Key_Lgth - 4
        With Me
            Dim Last_Idx_Pos As Int32
            Dim Last_Idx_Pos_no As Int32
            Dim midd As Int32
            Dim endd As Int32
            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2)) 'get current number on page
            Select Case Last_Idx_Pos

                Case 0  'If it's the first time... (.000001 %)
                    Last_Idx_Pos_no = 0


                ' With one entry the new key goes before it if smaller, or if equal and nreg1 is
                ' not above the stored record number; otherwise it goes after it.
                Case 1
                    If Dato < (Mid(page_data(Pcounter), 4, KEY_SIZE)) Then
                        Last_Idx_Pos_no = 0
                    Else
                        If Dato = (Mid(page_data(Pcounter), 4, KEY_SIZE)) Then
                            'Now we have an array ! !  hhmm
                            If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no + KEY_SIZE, 4)) Then
                                Last_Idx_Pos_no = 1
                            Else
                                Last_Idx_Pos_no = 0
                            End If
                        Else
                            Last_Idx_Pos_no = 1
                        End If
                    End If


                Case Else
                    midd = 0
                    endd = Last_Idx_Pos - 1
                    Do
                        Last_Idx_Pos_no = ((endd - midd) \ 2) + midd
                        If Dato = (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                            'Now we have an array ! !  hhmm
                            If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no + KEY_SIZE, 4)) Then
                                ' Walks forward over equal keys whose record numbers are not above
                                ' nreg1; reaching the last entry places the key at the end of the
                                ' page.
                                Do
                                    Last_Idx_Pos_no = Last_Idx_Pos_no + 1
                                    If Dato <> (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                                        Exit Do
                                    ElseIf nreg1 < CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no + KEY_SIZE, 4)) Then
                                        Exit Do
                                    ElseIf Last_Idx_Pos_no = Last_Idx_Pos - 1 Then
                                        Last_Idx_Pos_no = Last_Idx_Pos
                                        Exit Do
                                    End If
                                Loop
                            Else
                                ' Walks backward over equal keys with record numbers at or above
                                ' nreg1. Passing entry 0 may mean the run continues on the
                                ' previous leaf, so GET_previous may reload this slot with that
                                ' page. If its last key differs, get_next moves forward again and
                                ' the key goes first on the page reached; with no previous page it
                                ' goes at entry 0.
                                Do
                                    Last_Idx_Pos_no = Last_Idx_Pos_no - 1
                                    If Last_Idx_Pos_no < 0 Then
                                        Dim Last_Idx_Pos_no_sv As Int32
                                        node_pointer(Pcounter) = 0
                                        bottom_node = Pcounter
                                        Last_Idx_Pos_no_sv = GET_previous()
                                        ' The count is read again because the slot may now hold a
                                        ' different page.
                                        Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2))
                                        If Dato <> (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * node_pointer(Pcounter), KEY_SIZE)) Then
                                            Last_Idx_Pos_no_sv = get_next()
                                            node_pointer(Pcounter) = 0
                                            Last_Idx_Pos_no = 0
                                            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2))
                                            Exit Do
                                        Else
                                            If ErroIdx = 13 Then
                                                ErroIdx = 0
                                                Last_Idx_Pos_no = 0
                                                Exit Do
                                            Else
                                                Last_Idx_Pos_no = node_pointer(Pcounter)
                                            End If
                                        End If
                                    End If
                                    If Dato <> (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                                        Last_Idx_Pos_no = Last_Idx_Pos_no + 1
                                        Exit Do
                                    ElseIf nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no + KEY_SIZE, 4)) Then
                                        Last_Idx_Pos_no = Last_Idx_Pos_no + 1
                                        Exit Do
                                    End If
                                Loop
                            End If
                            Exit Do
                        End If
                        If Dato < (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * Last_Idx_Pos_no, KEY_SIZE)) Then
                            endd = Last_Idx_Pos_no
                        Else
                            midd = Last_Idx_Pos_no
                        End If
                        ' Example: keys B, F, M and Dato H; the middle is F and H is above it, so
                        ' midd becomes 1. The span is then 1, and H is neither above nor equal to
                        ' M, not equal to F but above it, so it goes at entry 2 and M shifts to 3.
                        If (endd - midd < 2) Or (endd - midd = 0) Then
                            If Dato > (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * endd, KEY_SIZE)) Then
                                Last_Idx_Pos_no = endd + 1
                                Exit Do
                            ElseIf Dato = (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * endd, KEY_SIZE)) Then
                                If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * endd + KEY_SIZE, 4)) Then
                                    Last_Idx_Pos_no = endd + 1
                                Else
                                    Last_Idx_Pos_no = endd
                                End If
                                Exit Do
                            Else
                                If Dato = (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * midd, KEY_SIZE)) Then
                                    If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * midd + KEY_SIZE, 4)) Then
                                        Last_Idx_Pos_no = midd + 1
                                        Exit Do
                                    Else
                                        Last_Idx_Pos_no = midd
                                        If midd > 0 Then
                                            Exit Do
                                        End If
                                    End If
                                ElseIf Dato > (Mid(page_data(Pcounter), 4 + Data_Key_Lgth * midd, KEY_SIZE)) Then
                                    Last_Idx_Pos_no = midd + 1
                                    Exit Do
                                Else
                                    Last_Idx_Pos_no = midd
                                    Exit Do
                                End If
                            End If
                        End If
                    Loop
            End Select
            If MaxRecs - 1 > Last_Idx_Pos_no Then
                Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no + 1)) = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no))
            End If
            Mid(page_data(Pcounter), 4 + Data_Key_Lgth * (Last_Idx_Pos_no), Data_Key_Lgth) = Dato & MKL(nreg1) 'places the key...
            'Need to check and see if there are keys lower - then we have to update.
            If Last_Idx_Pos_no = 0 Then
                Dim PcUp As Int32
                ' Same upward update as in insert_new_key: only the key part of each parent entry
                ' is overwritten, climbing until a parent entry that is not first on its page.
                For PcUp = Pcounter - 1 To 0 Step -1
                    GetKeyData(Key_File, KeyOffsets(PcUp), PcUp)
                    Mid(page_data(PcUp), 4 + Data_Key_Lgth * node_pointer(PcUp), KEY_SIZE) = Dato  'places the key...
                    PutKeyData(Key_File, KeyOffsets(PcUp), page_data(PcUp))
                    If node_pointer(PcUp) <> 0 Then
                        Exit For
                    End If
                Next
            Else
                ' Any insert away from entry 0 clears CheckBottomRec, so only a first-position
                ' insert can force the split below.
                CheckBottomRec = False
            End If
            Last_Idx_Pos = Last_Idx_Pos + 1
            Mid(page_data(Pcounter), 2, 2) = MKI(Last_Idx_Pos) 'replace in string
            PutKeyData(Key_File, Key_Offset, page_data(Pcounter))
            If MaxRecs = Last_Idx_Pos Then
                InsertKey = False
            Else
                InsertKey = True
            End If
            If (CheckBottomRec) And (Pcounter > 0) Then
                InsertKey = False
            End If
        End With

    End Function

#End Region

#Region "GetBadRec"

    ''' <summary>
    ''' Reads a 2-byte integer from the open key file at byte Pos; IdxData is not consulted.
    ''' </summary>
    Private Function GetBadRec(ByVal Pos As Int32) As Int16

        FileGet(Key_File, GetBadRec, Pos)

    End Function

#End Region

#Region "New_Page"

    ''' <summary>
    ''' Splits the full page at level Pcounter: the upper part moves to a newly allocated page held
    ''' at level Pcounter+1, and a separator with that page's first key and offset goes into the
    ''' parent. Pcounter is ByRef and is decremented on the non-root path, so the caller's counter
    ''' changes.
    ''' </summary>
    Private Sub new_page(ByRef Key As Int32, ByRef Pcounter As Int32)

        Dim Last_Idx_Pos, Last_Idx_Pos_no, Mode_Idx_Pos, Idx_Pos_kt As Int32
        Dim Pck, keyx, data_kt As String
        Dim Ok As Boolean
        Dim K_Offsets As Int32
        With Me
            Dim data_key_lgth As Int32 = index_size(Key) + 4
            Pck = Mid(page_data(Pcounter), 1, 1)
            Last_Idx_Pos = CVI(Mid(page_data(Pcounter), 2, 2))
            Mode_Idx_Pos = Last_Idx_Pos \ 2
            data_kt = (Mid(page_data(Pcounter), 4 + data_key_lgth * (Mode_Idx_Pos), index_size(Key)))
            ' A split point inside a run of equal keys moves back to the run's start so equal keys
            ' all go to the new page. Example: count 72 gives midpoint 36; with entries 30 to 40
            ' all K and entry 0 A, the scan starts at 34, stops at 29, and the split becomes 30,
            ' moving 42 entries.
            If data_kt <> (Mid(page_data(Pcounter), 4 + data_key_lgth * (Mode_Idx_Pos - 1), index_size(Key))) Then
                'No Double Values!
            Else
                ' If the run reaches entry 0, no split can keep the equal keys apart, so the
                ' midpoint is kept.
                If data_kt = (Mid(page_data(Pcounter), 4, index_size(Key))) Then
                    'Pages are filled with the same value...
                    GoTo No_changE_on_Buff
                End If
                Idx_Pos_kt = Mode_Idx_Pos - 2
                Do Until data_kt <> (Mid(page_data(Pcounter), 4 + data_key_lgth * (Idx_Pos_kt), index_size(Key)))
                    Idx_Pos_kt = Idx_Pos_kt - 1
                Loop
                Mode_Idx_Pos = Idx_Pos_kt + 1
            End If
No_changE_on_Buff:
            Last_Idx_Pos_no = Last_Idx_Pos - Mode_Idx_Pos
            ' An untouched slot is created at full page size so later Mid and write calls on it
            ' work on the right length.
            If Len(page_data(Pcounter + 1)) = 0 Then
                page_data(Pcounter + 1) = New String(Chr(0), mh.page_size)
            End If
            ' The moved entries are followed by nulls as long as the part left behind, clearing
            ' the new page's tail up to the old count.
            Mid(page_data(Pcounter + 1), 4) = Mid(page_data(Pcounter), 4 + data_key_lgth * (Mode_Idx_Pos), data_key_lgth * Last_Idx_Pos_no) & New String(Chr(0), data_key_lgth * Mode_Idx_Pos)
            Mid(page_data(Pcounter + 1), 1, 1) = Pck 'indicates 0=page ...1=node
            Mid(page_data(Pcounter + 1), 2, 2) = MKI(Last_Idx_Pos_no)
            KeyOffsets(Pcounter + 1) = get_next_available_page(Key_File)
            ' The new page's first key becomes the separator added to the parent.
            data_kt = (Mid(page_data(Pcounter + 1), 4, index_size(Key)))
            PutKeyData(Key_File, KeyOffsets(Pcounter + 1), page_data(Pcounter + 1))
            Mid(page_data(Pcounter), 4 + data_key_lgth * (Mode_Idx_Pos)) = New String(Chr(0), data_key_lgth * Last_Idx_Pos_no)
            Mid(page_data(Pcounter), 1, 1) = Pck 'indicates 0=page ...1=node
            Mid(page_data(Pcounter), 2, 2) = MKI(Mode_Idx_Pos)
            ' The root keeps its offset, the one index_offset holds, so its content goes to a
            ' fresh page and the root is rebuilt as a node (flag 1). It gets two entries: the left
            ' page's first key pointing to that copy, then the right page's first key pointing to
            ' the new page.
            If Pcounter = 0 Then
                K_Offsets = get_next_available_page(Key_File)
                keyx = (Mid(page_data(Pcounter), 4, index_size(Key)))
                PutKeyData(Key_File, K_Offsets, page_data(Pcounter))
                page_data(Pcounter) = New String(Chr(0), Len(page_data(Pcounter)))
                Mid(page_data(Pcounter), 1, 1) = Chr(1)
                Ok = InsertKey(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), data_key_lgth, KeyOffsets(Pcounter), keyx, K_Offsets)
                ' The cursor is set to 0 so insert_node adds the right page's separator as entry
                ' 1, after the left one.
                node_pointer(Pcounter) = 0
                Ok = insert_node(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), data_key_lgth, KeyOffsets(Pcounter), data_kt, KeyOffsets(Pcounter + 1))
            Else
                PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))
                Pcounter = Pcounter - 1
                ' After moving up, the new page's offset sits two levels below. The separator goes
                ' right after the parent entry that led here, and a full parent is split in turn,
                ' possibly up to the root.
                Ok = insert_node(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), data_key_lgth, KeyOffsets(Pcounter), data_kt, KeyOffsets(Pcounter + 2))
                If Not Ok Then
                    new_page(Key, Pcounter)
                End If
            End If
        End With

    End Sub

#End Region

#Region "open_index"

    ''' <summary>
    ''' Opens the index file in binary shared mode, reads the main header at byte 1 and then one
    ''' index header per index right after it. It fills index_size, index_offset and
    ''' MAX_IDXS_PER_PAGE for indexes numbered from 1. An empty file sets ErroIdx to 22 and closes
    ''' the file without reading.
    ''' </summary>
    Private Sub open_index(ByRef FiName As String, Optional ByVal Access As OpenAccess = OpenAccess.Default)

        Dim Keyst As Int32
        Dim n_indexes As Int32
        With Me
            ' A file already open is closed first so its number is released before a new one is
            ' taken.
            If Key_File <> 0 Then
                FileClose(Key_File)
                Key_File = FreeFile()
            Else
                Key_File = FreeFile()
            End If
            idx_file_name = FiName
            SR(Key_File)
            FileOpen(Key_File, FiName, OpenMode.Binary, Access, OpenShare.Shared)
            If LOF(Key_File) = 0 Then
                ErroIdx = 22
                FileClose(Key_File)
                Exit Sub
            End If
            Keyst = 1
            GetKeyDataMh(Key_File, Keyst, mh)

            Keyst = Keyst + Len(mh)
            Dim IndexCounter As Int32
            ' Every page slot is pre-filled to page size because FileGet reads as many bytes as
            ' the string holds.
            For IndexCounter = 0 To ClNum
                page_data(IndexCounter) = New String(Chr(0), mh.page_size)
            Next
            ' The number of indexes is stored in a single character.
            n_indexes = Asc(mh.indexes)
            For IndexCounter = 1 To n_indexes
                GetKeyDataIH(Key_File, Keyst, ih)
                Keyst = Keyst + Len(ih)

                index_size(IndexCounter) = Asc(ih.index_lgth)  'size of key
                index_offset(IndexCounter) = ih.first_page 'upper key
                ' Entries per page: the 1021 bytes after the 3 header bytes divided by key length
                ' plus 4, e.g. a 10-character key gives 1021 \ 14 = 72.
                MAX_IDXS_PER_PAGE(IndexCounter) = (1021 \ (index_size(IndexCounter) + 4))

            Next
        End With

    End Sub

#End Region

#Region "PutKeyDataIH"

    ''' <summary>
    ''' Writes an index header; in memory mode it uses the one-byte length and 4-byte first-page
    ''' layout that GetKeyDataIH reads.
    ''' </summary>
    Private Sub PutKeyDataIH(ByRef xKeyFile As Int32, ByRef xKeyOffset As Int32, ByRef xPData As index_header)

        If InMemory Then
            Mid(IdxData, xKeyOffset) = xPData.index_lgth
            Mid(IdxData, xKeyOffset + 1) = MKL(xPData.first_page)
        Else
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If

    End Sub

#End Region

#Region "PutKeyDataMH"

    ''' <summary>
    ''' The header is written only to the file; in memory mode it is not stored.
    ''' </summary>
    Private Sub PutKeyDataMH(ByRef xKeyFile As Int32, ByRef xKeyOffset As Int32, ByRef xPData As Main_header)

        If Not InMemory Then
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If

    End Sub

#End Region

#Region "PutKeyData"

    ''' <summary>
    ''' Writes a page. In memory mode Mid assignment overwrites IdxData in place and never extends
    ''' it, so any part of a page beyond IdxData's end is cut off.
    ''' </summary>
    Private Sub PutKeyData(ByRef xKeyFile As Int32, ByRef xKeyOffset As Int32, ByRef xPData As String)

        If InMemory Then
            Mid(IdxData, xKeyOffset) = xPData
        Else
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If

    End Sub

#End Region

End Class
