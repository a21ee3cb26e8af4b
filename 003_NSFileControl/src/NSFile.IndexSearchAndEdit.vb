Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Class NSFile

    Private Const FOF_NOCONFIRMATION As Integer = 16


    ''' <summary>
    ''' Removes entry node_pointer(Pcounter) of level Pcounter, using the path left by the last
    ''' search. An emptied node also loses its entry in the parent, and removing a first entry
    ''' copies the new first key upward. ErroIdx 16 means the cascade went past the root.
    ''' </summary>
    Private Sub remove_key(ByRef idx As Integer, ByRef Pcounter As Integer)
        ' remove the current key position in the current node
        ' and takes care of internal nodes whenever they are found
        ' at the moment, there is no node rebalancing and therefore deleted keys are a waste of disk space
        Dim tempKey As String
        Dim fromPtr As Integer  'the intermediate offset where the original key is found
        Dim toPtr As Integer
        Dim x As Integer
        If Pcounter < 0 Then
            ErroIdx = 16
            Exit Sub
        End If
        fromPtr = (index_size(idx) + 4) * node_pointer(Pcounter) + 4
        toPtr = fromPtr + index_size(idx) + 4
        Call GetKeyData(key_file, KeyOffsets(Pcounter), Pcounter)
        ' The Mid statement keeps the string length, so the tail shifts left by one entry and the
        ' old last entry stays duplicated past the new count. With index_size 8, removing entry 2
        ' copies from byte 40 onto byte 28.
        Mid(page_data(Pcounter), fromPtr) = Mid$(page_data(Pcounter), toPtr)
        node_records(Pcounter) = CVI(Mid(page_data(Pcounter), 2, 2)) - 1
        Mid(page_data(Pcounter), 2, 2) = MKI(CShort(node_records(Pcounter)))
        Call PutKeyData(key_file, KeyOffsets(Pcounter), Page_Data(Pcounter))
        If node_records(Pcounter) = 0 Then 'empty node
            ' Pcounter - 1 is an expression, so the caller's variable is not changed;
            ' node_pointer(Pcounter - 1) still names the parent entry that leads here.
            Call remove_key(idx, Pcounter - 1)
        Else
            ' Parent entries hold the lowest key of their child, so the new first key of this node
            ' is copied up.
            If node_pointer(Pcounter) = 0 Then 'substitute the higher nibbling key
                tempKey = Mid$(page_data(Pcounter), 4, index_size(idx))
                Call substitute_key(idx, Pcounter - 1, tempKey)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The search must come first: it leaves bottom_node and node_pointer on the entry for RecNo,
    ''' which remove_key then deletes. When that entry is absent, nothing changes and ErroIdx is 6.
    ''' </summary>
    Private Sub replace_key(ByRef Key As Integer, ByRef RecNo As Integer,
                            ByRef oldkey As String, ByRef NewKey As String)
        'deletes a data key relating to a given register and creates it again
        ' at the new position (according to the new content)

        ErroIdx = 0
        Dim findr As Integer
        findr = search_EXACT_KEY(Key, oldkey, RecNo)
        If findr = RecNo Then
            remove_key(Key, bottom_node)
            ' 16 here only means the removal cascaded past the root, so the insert still goes
            ' ahead with the code cleared.
            If ErroIdx = 16 Then 'normal error
                ErroIdx = 0
            End If
            ins_key(Key, NewKey, RecNo)
        Else
            ErroIdx = 6
        End If

    End Sub

    Private Sub save_deleted_key(ByRef NNreg As Integer)
        Dim c As Integer
        Dim r As Integer
        Dim t As Integer
        Dim next_available As Integer
        Dim dir_pointer As Integer
        Dim last_block As Boolean
        Call GetKeyDataMh(key_file, 1, mh)
        t = 255 ' MX_PTR_TREE
        last_block = False
        ' Each directory page holds 255 record numbers of 4 bytes, and slot 255 (byte 1021) holds
        ' the offset of the next page. c is the page, counted from 1, that takes the next number:
        ' with 300 stored, c is 2 and slot 45 is written.
        c = mh.del_nreg_counter \ t + 1
        dir_pointer = mh.del_page_offset
        If mh.del_nreg_counter = 0 Then 'empty chain
            ' The page is cleared rather than read; an existing first page at del_page_offset is
            ' reused and overwritten.
            page_data(0) = New String(Chr(0), Len(page_data(0)))
            If mh.del_page_offset = 0 Then
                mh.del_page_offset = get_next_available_page(KEY_FILE)
            End If
            Mid$(page_data(0), 1, 4) = MKL(NNreg)
            mh.del_nreg_counter = 1 'the directory is now valid
            dir_pointer = mh.del_page_offset
        Else
            For r = 1 To c - 1
                Call GetKeyData(key_file, dir_pointer, 0)
                dir_pointer = CVL(Mid(page_data(0), t * 4 + 1, 4))
            Next r
            Call GetKeyData(key_file, dir_pointer, 0)
            next_available = mh.del_nreg_counter Mod t
            Mid$(page_data(0), next_available * 4 + 1, 4) = MKL(NNreg)
            mh.del_nreg_counter = mh.del_nreg_counter + 1
            ' Filling slot 254 allocates and links the next page at once, so the walk above always
            ' finds a page for the following number; from here c holds that page's offset.
            If next_available = t - 1 Then ' the directory page is full
                c = get_next_available_page(KEY_FILE)
                Mid$(page_data(0), t * 4 + 1, 4) = MKL(c)
                last_block = True
            End If
        End If
        Call PutKeyDataMh(key_file, 1, mh)
        Call PutKeyData(key_file, dir_pointer, Page_Data(0))
        ' page_data(0) is the buffer of the current directory page, so it is cleared only after
        ' that page is written. It is also the root-level buffer of the searches, which read it
        ' again each time.
        If last_block = True Then
            page_data(0) = New String(Chr(0), Len(page_data(0)))
            Call PutKeyData(key_file, c, Page_Data(0))
        End If
    End Sub

    Private Function search_EXACT_KEY(ByRef Key As Integer, ByRef dato As String, ByRef RecNo As Integer) As Integer
        ' search for an exact key, that is, a key which will identify the same record
        ' this is needed because a key pointing to a valid record may point to an invalid ones
        Dim retvalue As Integer
        Dim x As Integer
        Dim OK As Boolean

        ErroIdx = 0
        retvalue = search_key(Key, dato)
        If ErroIdx <> 0 Then Return retvalue
        If RecNo = retvalue Then Return retvalue
        ' Returns at once when the first matching key already points past RecNo, treating
        ' duplicates as ordered by record number.
        If retvalue > RecNo Then Return retvalue
        If retvalue <> RecNo Then
            x = bottom_node
            Do
                retvalue = get_next()
                ' A key other than dato, compared over KEY_SIZE characters, ends the run of
                ' duplicates. Stepping back leaves the position on the last match, with ErroIdx
                ' 12.
                If Mid$(page_data(x), 4 + node_pointer(x) * (KEY_SIZE + 4), KEY_SIZE) <> dato Then
                    ErroIdx = 12
                    retvalue = GET_previous()
                    OK = False
                    Exit Do
                End If
                If retvalue = RecNo Then
                    OK = True
                    Exit Do
                End If
                If ErroIdx = 15 Then
                    retvalue = retvalue
                    OK = False
                    Exit Do
                End If
            Loop
        Else
            OK = True
        End If
        If OK Then
            retvalue = RecNo
        End If
        Return retvalue
    End Function

    Private Function SEARCH_findpath(ByRef Pcounter As Integer, _
    ByRef dato As String, ByRef Data_Key_Lgth As Integer) As Integer
        Dim ActReg As Integer
        Dim pos As Integer
        Dim index As Integer
        Dim interval As Integer
        Dim firstval As Integer
        Dim lastval As Integer
        Dim high, low As Integer
        ActReg = CVI(Mid(page_data(Pcounter), 2, 2))
        ' Only an empty root is reported, as ErroIdx 16; the function then returns 0 and leaves
        ' node_pointer unset.
        If ActReg = 0 And Pcounter = 0 Then
            ErroIdx = 16
            Exit Function
        End If
        firstval = 0
        lastval = ActReg - 1
        Do
            index = (lastval - firstval) \ 2 + firstval
            ' Equal keys may span several children, so the backtrack picks the leftmost.
            If dato = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * index, KEY_SIZE) Then
                ' back track to get to the record with the lowest index
                ' in duplicated index keys
                Do
                    index = index - 1
                    If index < 0 Then
                        low = 0
                        Exit Do
                    End If
                    If dato <> Mid(page_data(Pcounter), 4 + Data_Key_Lgth * index, KEY_SIZE) Then
                        low = index + 1
                        Exit Do
                    End If
                Loop
                Exit Do
            End If
            If dato < Mid(page_data(Pcounter), 4 + Data_Key_Lgth * index, KEY_SIZE) Then
                lastval = index
            Else
                firstval = index
            End If
            If lastval - firstval <= 1 Then
                If dato >= Mid(page_data(Pcounter), 4 + Data_Key_Lgth * lastval, KEY_SIZE) Then
                    low = lastval
                    Exit Do
                Else
                    If dato > Mid(page_data(Pcounter), 4 + Data_Key_Lgth * firstval, KEY_SIZE) Then
                        low = firstval
                        Exit Do
                    Else
                        low = firstval
                        Exit Do
                    End If
                End If
            End If
        Loop
        ' Returns the child offset of entry low, the last one whose key is not above dato. With
        ' keys B, D, F and dato E, it is the child of D; a dato below B takes the first child.
        SEARCH_findpath = CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * low + KEY_SIZE, 4))
        node_records(Pcounter) = CVI(Mid(page_data(Pcounter), 2, 2))
        ' node_pointer and node_records of each level are what remove_key and substitute_key use
        ' to find the parent entry.
        node_pointer(Pcounter) = low
    End Function

    ''' <summary>
    ''' Like search_key, but it compares only Len(dato) characters, so a shorter dato finds the
    ''' first key that starts with it. It always runs the binary search and never uses the InStr
    ''' shortcut.
    ''' </summary>
    Private Function search_generic(ByRef Key As Integer, ByRef dato As String) As Integer

        Dim offs As Integer
        Dim index As Integer
        Dim interval As Integer
        Dim firstval As Integer
        Dim lastval As Integer
        Dim mid_avg As Integer
        Dim curr_node As Integer
        Dim high As Integer
        Dim low As Integer
        Dim ActReg As Integer
        Dim keydiff As Integer
        Dim Data_Key_Lgth As Integer


        offs = index_offset(Key)  'it's always the root index of the key
        Data_Key_Lgth = index_size(Key) + 4
        KEY_SIZE = index_size(Key)
        curr_node = 0
        Do
            Call GetKeyData(key_file, offs, curr_node)
            KeyOffsets(curr_node) = offs
            If Asc(page_data(curr_node)) = 0 Then
                ActReg = CVI(Mid(page_data(curr_node), 2, 2))
                If ActReg = 0 Then
                    ErroIdx = 16
                    Exit Do
                End If              'means empty file
                firstval = 0
                lastval = ActReg - 1
                Do
                    index = (lastval - firstval) \ 2 + firstval

                    If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * index, KEY_SIZE) Then
                        firstval = index
                    Else
                        lastval = index
                    End If
                    If lastval - firstval <= 1 Then
                        If dato = Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, Len(dato)) Then
                            ErroIdx = 0
                            low = firstval
                            Exit Do
                        Else
                            If dato = Mid(page_data(curr_node), 4 + Data_Key_Lgth * lastval, Len(dato)) Then
                                ErroIdx = 0
                                low = lastval
                                Exit Do
                            Else
                                If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * lastval, Len(dato)) Then
                                    ErroIdx = 12
                                    low = lastval
                                    ' dato is beyond the last key of this leaf. Unless every
                                    ' ancestor is on its last entry (ErroIdx 15), the first key of
                                    ' the following leaf is checked for the prefix.
                                    If low = ActReg - 1 Then
                                        Dim r As Integer
                                        Dim tmpcount As Integer
                                        Dim tmpoks As Boolean
                                        Dim b, e, i As Integer
                                        Dim n As Integer
                                        ' check if it's maximum key in the index
                                        ' if yes, find where the next key with greater value
                                        For r = curr_node - 1 To 0 Step -1
                                            If node_records(r) <> node_pointer(r) + 1 Then
                                                tmpoks = True
                                                Exit For
                                            End If
                                        Next r
                                        If Not tmpoks Then
                                            ErroIdx = 15
                                        Else
                                            r = offs
                                            tmpcount = low
                                            bottom_node = curr_node
                                            node_records(curr_node) = CVI(Mid(page_data(curr_node), 2, 2))
                                            node_pointer(curr_node) = low
                                            ' The path is saved so that it, and the original leaf,
                                            ' can be put back when the following leaf does not
                                            ' match.
                                            Dim savedPtrs(curr_node) As Integer
                                            Dim savedOffs(curr_node) As Integer
                                            For i = 0 To curr_node
                                                savedPtrs(i) = node_pointer(i)
                                                savedOffs(i) = KeyOffsets(i)
                                            Next i
                                            b = get_next()
                                            If dato = Mid(page_data(curr_node), 4, Len(dato)) Then
                                                low = 0
                                                ErroIdx = 0
                                            Else
                                                Call GetKeyData(key_file, r, curr_node)
                                                low = tmpcount
                                                For i = 0 To curr_node
                                                    node_pointer(i) = savedPtrs(i)
                                                    KeyOffsets(i) = savedOffs(i)
                                                Next i
                                                ErroIdx = 12
                                            End If

                                        End If

                                    End If
                                    Exit Do
                                End If
                                If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, Len(dato)) Then
                                    ErroIdx = 12
                                    low = firstval
                                    Exit Do
                                End If
                                If dato < Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, Len(dato)) Then
                                    ErroIdx = 13
                                    low = firstval
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                Loop
                Exit Do
            Else
                offs = SEARCH_findpath(curr_node, dato, Data_Key_Lgth)
                curr_node = curr_node + 1
            End If
        Loop
        ' This is the record pointer of entry low even when ErroIdx is 12 or 13, meaning the entry
        ' nearest dato, so callers check ErroIdx first.
        search_generic = CVL(Mid(page_data(curr_node), 4 + Data_Key_Lgth * low + KEY_SIZE, 4))
        bottom_node = curr_node
        node_records(curr_node) = CVI(Mid(page_data(curr_node), 2, 2))
        node_pointer(curr_node) = low
    End Function
    ''' <summary>
    ''' Leaves ErroIdx 0 on a match, 12 when dato lies after the entry at low, 13 when before it, 15
    ''' when it is past the largest key in the index, and 16 on an empty index. bottom_node,
    ''' node_pointer and node_records then describe the position reached.
    ''' </summary>
    Private Function search_key(ByRef Key As Integer, ByRef dato As String) As Integer
        ' The logic of this functions lies on the relation between the page size ( in bytes ) and the node size ( in integers )
        ' Whenever the typical target page size is stored in the root node, that means we can save ONE disk access for each level
        ' if we use ALL information from the root node  We do a binary search in the following way:
        '         index=(lastval - firstval) \ 2 + firstval
        ' if desisin values are lower or equal then search succeeds
        ' page_size is an array used to continuosly store record lengths
        ' whenever a record is found a complementary search on the mother node
        ' node_pointer contains the pointers of the records obtained within the HIGHER keys ( on upper levels).
        ' Note that the search key pointed to the ACCESS_PTR

        Dim offs As Integer
        Dim prev_offs As Integer
        Dim index As Integer
        Dim interval As Integer
        Dim firstval As Integer
        Dim lastval As Integer
        Dim mid_avg As Integer
        Dim curr_node As Integer
        Dim high As Integer
        Dim low As Integer
        Dim ActReg As Integer


        Dim keydiff As Integer
        Dim Data_Key_Lgth As Integer

        Data_Key_Lgth = index_size(Key) + 4
        KEY_SIZE = index_size(Key)
        curr_node = -1
        KeyOffsets(0) = index_offset(Key) 'it's always the root index of the key
        Do
            curr_node = curr_node + 1
            Call GetKeyData(key_file, KeyOffsets(curr_node), curr_node)
            If Asc(page_data(curr_node)) = 0 Then
                ' The InStr shortcut needs a full-length key. It scans the whole leaf page, count
                ' bytes and pointers included, hence the boundary check below.
                If Len(dato) = KEY_SIZE Then
                    Dim pos As Integer
                    pos = InStr(page_data(curr_node), dato)
                    If pos = 0 Then
                        ErroIdx = 12
                    Else
                        low = (pos - 4) \ (KEY_SIZE + 4)
                        ' Accepts the InStr hit only when it starts on an entry boundary, that is
                        ' when (pos - 4) is a whole multiple of KEY_SIZE + 4, and lies within the
                        ' live entry count. With KEY_SIZE 8, a
                        ' hit at 28 is entry 2. A hit at 30 lies inside a key or pointer, so it
                        ' falls through to the binary search.
                        If low = ((pos - 4) / (KEY_SIZE + 4)) AndAlso low < CVI(Mid(page_data(curr_node), 2, 2)) Then
                            ' This exception is due to possible replicated records in the page
                            ' A record can "move" within the page but its position is found using
                            ' a hardcoded formula. Note that the divisor depends upon the index length
                            ' For more information, refer the the INS_KEY method.
                            Exit Do
                        End If
                    End If
                End If
                ActReg = CVI(Mid(page_data(curr_node), 2, 2))
                If ActReg = 0 Then
                    ErroIdx = 16
                    Exit Do
                End If              'means empty file
                firstval = 0
                lastval = ActReg - 1
                Do
                    index = (lastval - firstval) \ 2 + firstval

                    If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * index, KEY_SIZE) Then
                        firstval = index
                    Else
                        lastval = index
                    End If
                    If lastval - firstval <= 1 Then
                        If dato = Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, KEY_SIZE) Then
                            ErroIdx = 0
                            low = firstval
                            Exit Do
                        Else
                            If dato = Mid(page_data(curr_node), 4 + Data_Key_Lgth * lastval, KEY_SIZE) Then
                                ErroIdx = 0
                                low = lastval
                                Exit Do
                            Else
                                If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * lastval, KEY_SIZE) Then
                                    ErroIdx = 12
                                    low = lastval
                                    node_records(curr_node) = CVI(Mid(page_data(curr_node), 2, 2))
                                    node_pointer(curr_node) = low
                                    If low = ActReg - 1 Then
                                        ' check if it's maximum key in the index
                                        ' if yes, find where the next key with greater value
                                        Dim r As Integer
                                        Dim tmpcount As Integer
                                        Dim tmpoks As Boolean
                                        ' 15 is set only when this leaf and every ancestor sit on
                                        ' their last entry, as with node_records 3 and
                                        ' node_pointer 2.
                                        For r = curr_node To 0 Step -1
                                            If node_records(r) <> node_pointer(r) + 1 Then
                                                tmpoks = True
                                                Exit For
                                            End If
                                        Next r
                                        If Not tmpoks Then ErroIdx = 15 'maximum key
                                    End If
                                    Exit Do
                                End If
                                If dato > Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, KEY_SIZE) Then
                                    ErroIdx = 12
                                    low = firstval
                                    Exit Do
                                End If
                                If dato < Mid(page_data(curr_node), 4 + Data_Key_Lgth * firstval, KEY_SIZE) Then
                                    ErroIdx = 13
                                    low = firstval
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                Loop
                Exit Do
            Else
                KeyOffsets(curr_node + 1) = SEARCH_findpath(curr_node, dato, Data_Key_Lgth)
            End If
        Loop While ErroIdx = 0
        search_key = CVL(Mid(page_data(curr_node), 4 + Data_Key_Lgth * low + KEY_SIZE, 4))
        bottom_node = curr_node
        node_records(curr_node) = CVI(Mid(page_data(curr_node), 2, 2))
        node_pointer(curr_node) = low

    End Function

    Private Function search_next_after(ByRef Key As Integer, ByRef dato As String,
    ByRef RecNo As Integer) As Integer

        ' search for a record which is immediatelly after a simulated register with a given key and offset returns -1 if not found
        Dim retvalue As Integer

        retvalue = search_EXACT_KEY(Key, dato, RecNo)
        ' A first duplicate already past RecNo is itself the next record.
        If ErroIdx = 0 And retvalue > RecNo Then
            search_next_after = retvalue
        Else
            ' 13 leaves the position on the first key above dato, which already follows it.
            If ErroIdx = 13 Then
                ErroIdx = 0
                search_next_after = retvalue
            Else
                If ErroIdx = 15 Then
                    Erro = 15
                    search_next_after = retvalue
                Else
                    ' An exact hit, or a position on the last key below dato, is advanced by one.
                    ErroIdx = 0
                    search_next_after = get_next()
                End If
            End If
        End If
    End Function

    Private Function search_previous_before(ByRef Key As Integer, ByRef dato As String,
    ByRef RecNo As Integer) As Integer
        ' search for a record which is immediatelly before a simulated register with a given key and offset
        Dim retvalue As Integer

        retvalue = search_EXACT_KEY(Key, dato, RecNo)
        ' An exact hit, or a position on the next higher key (13), steps back. Any other result
        ' returns the entry reached and clears every code except 16.
        If ErroIdx = 0 Or ErroIdx = 13 Then
            ErroIdx = 0
            search_previous_before = GET_previous()
        Else
            If ErroIdx <> 16 Then ErroIdx = 0
            search_previous_before = retvalue
        End If
    End Function

    ''' <summary>
    ''' SortFields is one field name, several names joined by "+" (compared as one concatenated
    ''' string), or "ABS(name)" for absolute numeric values. A trailing "DESC", in any letter case,
    ''' reverses the order.
    ''' </summary>
    Public Sub Sort(ByVal SortFields As String)

        'Shortens the physical order of registers to valid ones and sorts them

        Dim QSORT As NQSort
        Dim cascending As Boolean
        Dim Reverse As Boolean
        Dim multichoice As Boolean
        Dim FieldN As Integer
        Dim fields() As String
        Dim totlen As Integer
        Dim st As String
        Dim km As Integer
        Dim rr As Integer     'used for registers reading operations
        Dim nreg_reader As Integer
        Dim TVal As Integer

        Dim data_doubles() As Double
        Dim data_words() As String
        Dim High, ct, ctd, ctw As Integer
        Dim doubles_alg As Boolean
        Dim countr As Integer
        Dim Multitag As String
        Dim multifields() As Integer
        Dim AForce As Boolean
        Dim NewNregs() As Integer

        ReDim multifields(0)
        QSORT = New NQSort
        If UCase(Right(SortFields, 4)) = "DESC" Then
            Reverse = True
            SortFields = Trim(Left(SortFields, Len(SortFields) - 4))
        End If
        ' Nregs, from index 1, lists the valid record numbers. It is rebuilt from the file only
        ' when m_FilterOn is False; otherwise the current list is sorted as it stands.
        If Not m_FilterOn Then
            Dim regstatus As String
            Dim regCount As Integer
            regstatus = Space(7)
            regCount = CInt(LOF(FI)) \ REGLEN
            ReDim Nregs(regCount)
            For rr = 1 To regCount
                Dim reg_pos As Integer
                ' Record rr starts at byte (rr - 1) * REGLEN + 1, so with REGLEN 120 record 3
                ' starts at 241. A trailing partial record is dropped by the integer division
                ' above.
                reg_pos = (rr - 1) * REGLEN + 1
                FileGet(FI, regstatus, reg_pos)
                ' Records whose seven-character status reads "ANULADO" are left out.
                If regstatus <> "ANULADO" Then
                    TVal = TVal + 1
                    Nregs(TVal) = rr
                End If
            Next rr
            ReDim Preserve Nregs(TVal)
            ' Marks the list as built so later sorts reorder it; AddNew clears the flag to force a
            ' rebuild.
            m_FilterOn = True
        End If
        ' With no valid records, the method returns without moving to the first record.
        If UBound(Nregs) < 1 Then Exit Sub
        ReDim QSORT.XRegs(UBound(Nregs) - 1)
        ReDim NewNregs(UBound(Nregs))
        If InStr(SortFields, "+") Then multichoice = True
        If multichoice Then 'help variable
            'Determine the number of fields involved in the sorting process
            '  The sort should be made by calling the NQSort method QSSA
            ' which compares in string format
            fields = Split(SortFields, "+")
            ReDim multifields(UBound(fields))
            For rr = 0 To UBound(fields)
                multifields(rr) = GetFieldNo(fields(rr).Trim)
            Next rr
        Else
            ' For "ABS(name)" the last character and "ABS(" are cut off, so "ABS(Total)" gives
            ' "Total". AForce has an effect only for the single and double types.
            If Left(SortFields, 3) = "ABS" Then
                SortFields = Trim(SortFields)
                SortFields = Left(SortFields, Len(SortFields) - 1)
                SortFields = Mid(SortFields, 5)
                AForce = True
            End If
            FieldN = GetFieldNo(SortFields)
            ' Only these type codes are compared as numbers; any other field, and every
            ' multi-field sort, is compared as text.
            Select Case D(FieldN)
                Case 1, 2, 3, 4, 6, 7, 65, 80 To 85
                    doubles_alg = True
                Case Else
                    doubles_alg = False
            End Select
        End If
        If doubles_alg = False Then 'string comparison algorithms
            ReDim data_words(UBound(Nregs) - 1)
            If multichoice Then 'Multiple field sortings, in this case, a complex key
                For rr = 0 To UBound(Nregs) - 1
                    For ct = 0 To UBound(multifields)
                        ' Field texts are joined without a separator.
                        data_words(rr) = data_words(rr) + GetField(Nregs(rr + 1), multifields(ct), False)
                    Next ct
                    QSORT.XRegs(rr) = rr
                Next rr
            Else
                For rr = 0 To UBound(Nregs) - 1
                    data_words(rr) = GetField(Nregs(rr + 1), FieldN, False)
                    QSORT.XRegs(rr) = rr
                Next rr
            End If
            QSORT.varWords = (data_words)  'sort the words
            QSORT.ManualQSSA()
        Else
            ReDim data_doubles(UBound(Nregs) - 1)

            Select Case D(FieldN)
                Case 1
                    For rr = 0 To UBound(Nregs) - 1
                        data_doubles(rr) = GetShort(Nregs(rr + 1), FieldN)
                        QSORT.XRegs(rr) = rr
                    Next rr
                Case 2, 6 'SINGLE
                    If AForce Then
                        For rr = 0 To UBound(Nregs) - 1
                            data_doubles(rr) = Math.Abs(GetSingle(Nregs(rr + 1), FieldN))
                            QSORT.XRegs(rr) = rr
                        Next rr
                    Else
                        For rr = 0 To UBound(Nregs) - 1
                            data_doubles(rr) = GetSingle(Nregs(rr + 1), FieldN)
                            QSORT.XRegs(rr) = rr
                        Next rr
                    End If
                Case 4
                    For rr = 0 To UBound(Nregs) - 1
                        data_doubles(rr) = GetInteger(Nregs(rr + 1), FieldN)
                        QSORT.XRegs(rr) = rr
                    Next rr
                Case 3, 7, 80 To 85
                    If AForce Then
                        For rr = 0 To UBound(Nregs) - 1
                            data_doubles(rr) = Math.Abs(GetDouble(Nregs(rr + 1), FieldN))
                            QSORT.XRegs(rr) = rr
                        Next rr
                    Else
                        For rr = 0 To UBound(Nregs) - 1
                            data_doubles(rr) = GetDouble(Nregs(rr + 1), FieldN)
                            QSORT.XRegs(rr) = rr
                        Next rr
                    End If
                Case 65
                    For rr = 0 To UBound(Nregs) - 1
                        data_doubles(rr) = GetLong(Nregs(rr + 1), FieldN)
                        QSORT.XRegs(rr) = rr
                    Next rr
            End Select
            QSORT.varDoubles = data_doubles  'sort the numbers
            QSORT.ManualQSDA()
        End If
        ' XRegs(rr) is a 0-based position into the data arrays, matching Nregs(XRegs(rr) + 1). The
        ' copy keeps the old order readable while Nregs is overwritten.
        Array.Copy(Nregs, NewNregs, UBound(Nregs) + 1)
        ' For example, Nregs 5, 9, 12 with XRegs 2, 0, 1 gives 12, 5, 9, or 9, 5, 12 when
        ' reversed.
        If Reverse Then
            countr = UBound(Nregs)
            For rr = 0 To UBound(Nregs) - 1
                Nregs(countr) = NewNregs(QSORT.XRegs(rr) + 1)
                countr = countr - 1
            Next rr
        Else
            For rr = 0 To UBound(Nregs) - 1
                Nregs(rr + 1) = NewNregs(QSORT.XRegs(rr) + 1)
            Next rr
        End If
        Me.MoveFirst()
    End Sub

    ''' <summary>
    ''' Overwrites the key of entry node_pointer(Pcounter). When that entry is first in its node, it
    ''' repeats one level up, so every ancestor's first key stays the lowest key beneath it.
    ''' </summary>
    Private Sub substitute_key(ByRef idx As Integer, ByRef Pcounter As Integer, ByRef NewKey As String)
        Dim fromPtr As Integer
        ' replace a key entry with a different key content

        ' at the moment, there is no node rebalancing and therefore deleted keys are a waste of disk space
        If Pcounter < 0 Then Exit Sub 'the root has no key
        fromPtr = (index_size(idx) + 4) * node_pointer(Pcounter) + 4
        Call GetKeyData(key_file, KeyOffsets(Pcounter), Pcounter)
        ' Writes at most index_size characters, so the 4-byte pointer after the key is untouched.
        Mid(page_data(Pcounter), fromPtr, index_size(idx)) = NewKey
        Call PutKeyData(key_file, KeyOffsets(Pcounter), Page_Data(Pcounter))
        If node_pointer(Pcounter) = 0 Then substitute_key(idx, Pcounter - 1, newkey)
    End Sub

    Public Sub AddNew()

        ' Clearing m_FilterOn makes the next Sort rescan the file, so the new record is included.
        m_FilterOn = False
        M_EditMode = MEditMode.adEditAdd
        ReDim M_Fields(TP)

    End Sub

    Public Sub Edit()

        M_EditMode = MEditMode.adEditInProgress
        ReDim M_Fields(TP)
        ReDim M_FieldEdited(TP)

    End Sub

End Class
