' Selects records from a file of fixed-length records and maintains its key file. DoSearch scans
' the data file, and DoSearchMem scans the memo file, for a byte pattern; both append 1-based
' record numbers to the ArrayList they are given and return it. FilterProcess splits a condition
' string on AND/OR and passes the list through FilterAndProcess or FilterOrProcess one segment at
' a time, each returning the records that pass. CreateIndex writes an empty key-file layout.
' delete_key removes a record's keys, or empties the files when a key cannot be found.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports NSFileControl4.NSFile

Partial Public Class NSFile

    Implements IDisposable


#Region "Functions"

    ''' <summary>
    ''' Pages results through the fields FilterCount1 and FilterCount2, which are not reset here.
    ''' The first m_StartPos calls add nothing, the next m_MaxRegs calls add NNreg, and later calls
    ''' return False without adding. With m_StartPos 10 and m_MaxRegs 5, calls 1 to 10 are skipped,
    ''' calls 11 to 15 add, and call 16 returns False.
    ''' </summary>
    Private Function AddRegs(ByVal NNregs As ArrayList, ByVal NNreg As Integer) As Boolean

        FilterCount1 += 1
        If (FilterCount1 > m_StartPos) Then
            FilterCount2 += 1
            If (FilterCount2 > m_MaxRegs) Then
                Return False
            Else
                NNregs.Add(NNreg)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Scans the whole data file for SearchBTxt and adds the 1-based number of each matching record
    ''' to NNregs. KeyField 0 accepts a hit anywhere that InBounds allows. Any other KeyField
    ''' accepts only hits lying between O(KeyField) and O(KeyField + 1). IsText is passed straight
    ''' to FindBAinBA.
    ''' </summary>
    Private Function DoSearch(ByVal KeyField As Integer, ByVal SearchBTxt() As Byte, ByVal NNregs As ArrayList, ByVal IsText As Boolean) As ArrayList
        Dim LastPos As Long
        Dim RegsPerBlock As Integer
        Dim BlockSize As Integer
        Dim pBuffer() As Byte
        Dim Pos As Integer
        Dim PosNReg As Long
        Dim PosR As Long
        Dim pNReg As Long
        Dim NReg As Integer
        Dim TotalReadCount As Long

        ' The block holds a whole number of records, so reads split only at record boundaries and
        ' a match inside a record never straddles two reads. CInt rounds the Double quotient: with
        ' REGLEN 100, 32767 / 100 = 327.67 gives 328 records and a 32800-byte block.
        RegsPerBlock = CInt(32767 / REGLEN)
        BlockSize = RegsPerBlock * REGLEN
        ReDim pBuffer(0 To BlockSize)
        ' Rewinds the reader. The KeyField 0 branch then relies on each ReadBytes continuing where
        ' the previous one stopped, while the other branch seeks before each block.
        DataBRead.BaseStream.Seek(0, SeekOrigin.Begin)

        TotalReadCount = 0

        If KeyField = 0 Then


            While TotalReadCount < DataFStream.Length


                ' The final ReadBytes returns only the bytes left, so pBuffer can be shorter than
                ' BlockSize.
                pBuffer = DataBRead.ReadBytes(BlockSize)

                LastPos = 0
                Do
                    Pos = FindBAinBA(pBuffer, SearchBTxt, IsText, LastPos)
                    If Pos = -1 Then Exit Do
                    ' Turns the buffer offset into a 1-based record number and an offset inside
                    ' that record. With REGLEN 100, TotalReadCount 32800 and Pos 250, the file
                    ' offset 33050 gives record 331 and PosR 50.
                    NReg = CInt((TotalReadCount + Pos) \ REGLEN) + 1
                    PosR = TotalReadCount + Pos - ((TotalReadCount + Pos) \ REGLEN) * REGLEN

                    ' The hit is kept only if InBounds accepts the in-record offset plus 2
                    ' together with the pattern length.
                    If InBounds(PosR + 2, SearchBTxt.Length) Then
                        NNregs.Add(NReg)
                    End If

                    ' Restarts at the start of the next record whether or not the hit was kept, so
                    ' only the first occurrence in each record is tested.
                    LastPos = NReg * REGLEN - TotalReadCount

                Loop

                TotalReadCount += BlockSize

            End While

        Else


            While TotalReadCount < DataFStream.Length


                ' Seeks explicitly and trims the last block to the bytes remaining, so BlockSize
                ' stays a multiple of REGLEN until the final block.
                DataBRead.BaseStream.Seek(TotalReadCount, SeekOrigin.Begin)
                If TotalReadCount + BlockSize > DataFStream.Length Then
                    BlockSize = DataFStream.Length - TotalReadCount
                End If
                ReDim pBuffer(0 To BlockSize)
                pBuffer = DataBRead.ReadBytes(BlockSize)

                LastPos = 0
                Do
                    Pos = FindBAinBA(pBuffer, SearchBTxt, IsText, LastPos)
                    If Pos = -1 Then Exit Do
                    pNReg = CInt((TotalReadCount + Pos) \ REGLEN) + 1

                    PosR = Pos + TotalReadCount - (pNReg - 1) * REGLEN

                    'same field
                    PosNReg = pNReg
                    If PosR < 0 Then

                        PosR = REGLEN + PosR
                        PosNReg = pNReg
                        pNReg -= 1
                    End If

                    ' Keeps a hit only if its 1-based start PosR + 1 is above O(KeyField) and its
                    ' last byte is at or below O(KeyField + 1). With O(KeyField) 10, O(KeyField +
                    ' 1) 30 and a 5-byte pattern, PosR 10 to 25 pass.
                    If PosR + 1 > O(KeyField) And PosR + CInt(SearchBTxt.Length) <= O(KeyField + 1) Then
                        ' A record that ends more than half a record past the end of the file is
                        ' not added, but the search still moves on to the next record.
                        If PosNReg * REGLEN - DataFStream.Length > REGLEN / 2 Then
                        Else
                            NNregs.Add(pNReg)
                        End If

                        ' After an accepted position the search jumps to the next record.
                        ' Otherwise it moves on one byte, since the pattern may still occur later
                        ' within this record's bounds.
                        LastPos = PosNReg * REGLEN - TotalReadCount
                    Else
                        LastPos = Pos + 1
                    End If

                    ' Ends the scan of this block once the next start position lies beyond the
                    ' buffer.
                    If LastPos > pBuffer.Length Then Exit Do

                Loop

                TotalReadCount += BlockSize

            End While

        End If


        ' Returns the same list object that was passed in, now extended.
        DoSearch = NNregs
    End Function

    ''' <summary>
    ''' Adds CC(1), CC(2), up to CC(TP) to a running boundary that starts at 1, and stops at the
    ''' first boundary greater than OffSet. It returns True only if OffSet + Length is less than
    ''' that boundary + 2, and returns False when no boundary exceeds OffSet. Example: CC(1) 10 and
    ''' CC(2) 20 give boundaries 11 and 31; OffSet 12 with Length 5 stops at 31 and passes, since 17
    ''' &lt; 33.
    ''' </summary>
    Private Function InBounds(ByVal OffSet As Long, ByVal Length As Long) As Boolean
        Dim i As Integer
        Dim AckOffset As Integer
        AckOffset = 1
        For i = 0 To CInt(TP - 1)
            AckOffset += CC(i + 1)
            If OffSet < AckOffset Then
                If OffSet + Length < AckOffset + 2 Then
                    InBounds = True
                End If
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' Scans the memo file in blocks of up to 64 KB and maps each hit back to a record number. The
    ''' checks expect each entry to start with an 8-byte header, whose last 4 bytes hold an Int32
    ''' record number, followed by a 0xFF byte. A hit counts only when GetInteger for that record
    ''' and field KeyField equals the header's 1-based file position. Record numbers above the data
    ''' file's record count are dropped, and a key equal to the last one added is not added again.
    ''' </summary>
    Private Function DoSearchMem(ByVal KeyField As Integer, ByVal SearchTxt() As Byte, ByVal NNregs As ArrayList) As ArrayList
        Dim lastPos As Integer = 0
        Dim pBuffer() As Byte
        Dim pos, last, NextOnePos As Integer
        Dim LastKey As Integer
        Dim BlockSize2 As Integer = 65536
        Dim IsLastOne As Boolean
        Dim BAString() As Byte
        Dim FirstBool As Boolean = False
        Dim TotalReadCount As Integer
        Dim Key As Integer
        Dim _Last As Integer

        ' A file smaller than the block is read in a single block.
        If BlockSize2 > Memo.FStream.Length Then BlockSize2 = CInt(Memo.FStream.Length)
        ReDim BAString(0)
        ' One-byte pattern used to find the next 0xFF separator.
        BAString(0) = CByte(255)

        TotalReadCount = 0
        Dim MinKey As Integer = 0
        Dim BlockFileStart As Integer = 0

        While TotalReadCount < Memo.FStream.Length
            Memo.Read.BaseStream.Seek(TotalReadCount, SeekOrigin.Begin)
            pBuffer = Memo.Read.ReadBytes(BlockSize2)

            ' Start of the last entry header in the block, 8 bytes before the last 0xFF. Values
            ' below -1 mean the block has no 0xFF at index 7 or later.
            NextOnePos = GetLast(pBuffer, 255, pBuffer.Length - 1) - 8
            ' While FirstBool is set, a block with no such header is skipped whole.
            If NextOnePos < -1 And FirstBool Then
                TotalReadCount += pBuffer.Length
            Else

                If NextOnePos > -1 Then
                    ' Keeps the record number and 1-based file position of that header. Hits with
                    ' no 0xFF after index 4 before them fall back to these values.
                    MinKey = BitConverter.ToInt32(pBuffer, NextOnePos + 4)
                    BlockFileStart = NextOnePos + TotalReadCount + 1
                    If MinKey < 1 Then MinKey = 0
                    If FirstBool Then
                        ' While FirstBool is set, scanning starts just after the first 0xFF in the
                        ' block, and FirstBool is cleared once one is found.
                        lastPos = GetFirst(pBuffer, 255) + 1
                        If lastPos > 0 Then FirstBool = False
                        If lastPos > NextOnePos Then NextOnePos = pBuffer.Length
                    Else
                        ' NextOnePos caps where hits are accepted. It is widened to the whole
                        ' buffer when there is no usable header, for the last block, or when this
                        ' read reaches the end of the file.
                        If NextOnePos < 1 Or IsLastOne Or Memo.FStream.Length <= TotalReadCount + pBuffer.Length Then NextOnePos = pBuffer.Length
                        lastPos = 0
                    End If
                Else
                    If NextOnePos < 1 Or IsLastOne Or Memo.FStream.Length <= TotalReadCount + pBuffer.Length Then NextOnePos = pBuffer.Length
                    lastPos = 0
                End If
                Do

                    pos = FindBAinBA(pBuffer, SearchTxt, True, lastPos)
                    ' Stops when there is no further hit or the hit lies past the last header,
                    ' which is left for the next read.
                    If pos = -1 Or pos > NextOnePos Then Exit Do

                    ' Finds the separator before the hit; the four bytes just before it hold the
                    ' candidate record number.
                    _Last = GetLast(pBuffer, &HFF, pos)

                    Dim found_it As Boolean = False

                    If _Last > 4 Then
                        Key = BitConverter.ToInt32(pBuffer, _Last - 4)
                        If Key > 0 Then
                            ' The record must point back at this entry. _Last - 8 is the header
                            ' start within the buffer, so TotalReadCount + _Last - 7 is its
                            ' 1-based file position.
                            If GetInteger(Key, KeyField) = TotalReadCount + _Last - 7 Then
                                found_it = True
                            End If
                        End If
                    Else
                        Key = MinKey
                        If GetInteger(Key, KeyField) = BlockFileStart Then found_it = True
                    End If


                    ' Skips a repeat of the record just added, so several hits in one entry add it
                    ' once.
                    If LastKey <> Key And found_it Then
                        ' DataFStream.Length / REGLEN is the record count; a 1000-byte file with
                        ' REGLEN 100 accepts keys up to 10.
                        If Key <= DataFStream.Length / REGLEN Then
                            NNregs.Add(Key)
                        End If
                        LastKey = Key
                        FirstBool = True
                    End If

                    ' Moves the search to the header of the next entry, 8 bytes before the next
                    ' 0xFF after the hit. The inner loop steps pos forward while that header would
                    ' lie at or before the hit. It leaves this block's scan when the result is 0
                    ' or less.
                    lastPos = FindBAinBA(pBuffer, BAString, False, pos + 1) - 8

                    While Not lastPos > pos
                        If lastPos <= 0 Then Exit Do
                        pos = pos + 1

                        lastPos = FindBAinBA(pBuffer, BAString, False, pos) - 8

                    End While

                Loop


                ' The final, shortened block ends the scan.
                If IsLastOne Then Exit While

                ' When the scan stopped with a hit at or before the last header, the next read
                ' starts at that header, so an entry cut off by the block end is read again whole.
                ' Otherwise the whole block is consumed.
                last = GetLast(pBuffer, 255, pBuffer.Length - 1) - 8
                If last < pos Or pos = -1 Then
                    TotalReadCount += pBuffer.Length
                Else
                    TotalReadCount += last
                End If

            End If
            ' When the next full block would pass the end of the file, it is shortened to the
            ' remaining bytes and marked as the last.
            If Memo.FStream.Length - TotalReadCount > 0 Then
                If TotalReadCount + pBuffer.Length > Memo.FStream.Length Then
                    BlockSize2 = Memo.FStream.Length - TotalReadCount
                    IsLastOne = True
                End If
            End If
        End While
        DoSearchMem = NNregs

    End Function

    ''' <summary>
    ''' Returns the index of the last c at or before StartPos, scanning backwards, or -1 if there is
    ''' none. StartPos must be below B.Length. With StartPos -1, as for an empty array, the loop
    ''' does not run and -1 is returned.
    ''' </summary>
    Private Function GetLast(ByVal B() As Byte, ByVal c As Byte, ByVal StartPos As Integer) As Integer
        Dim i As Integer
        Dim j As Integer
        j = StartPos

        For i = j To 0 Step -1
            If (B(i) = c) Then
                GetLast = i
                Exit Function
            End If
        Next
        GetLast = -1
    End Function
    ''' <summary>
    ''' Returns the index of the first c in B, or -1 if there is none; an empty array gives -1.
    ''' </summary>
    Private Function GetFirst(ByVal B() As Byte, ByVal c As Byte) As Integer
        Dim i As Integer
        Dim j As Integer
        j = B.Length - 1

        For i = 0 To j
            If (B(i) = c) Then
                GetFirst = i
                Exit Function
            End If
        Next
        GetFirst = -1
    End Function
    ''' <summary>
    ''' Keeps the records whose sum of several Double fields compares with Keyvalue by Condition: 1
    ''' &gt;=, 2 &lt;=, 3 =, 4 &gt;, 5 &lt;, 7 &lt;&gt;. Any other code keeps nothing. The field
    ''' numbers are the comma-separated integers between the first { and the first } of Parametros,
    ''' so "{3,5}" sums fields 3 and 5.
    ''' </summary>
    Private Function FilterSUMProcess(ByVal Parametros As String, ByVal NNregs As ArrayList, ByVal Condition As Integer, ByVal Keyvalue As String) As ArrayList
        Dim NewList As New ArrayList
        Dim pos1 As Integer = Parametros.IndexOf("{") + 1
        Dim lth As Integer = Parametros.IndexOf("}") - pos1
        ' Without a } after the {, the length is negative and Substring throws. A non-numeric item
        ' makes CInt throw.
        Dim FieldsString() As String = Parametros.Substring(pos1, lth).Split(CChar(","))
        Dim amount As Integer = FieldsString.GetUpperBound(0)
        Dim FieldsArray(amount) As Integer
        For i As Integer = 0 To amount

            FieldsArray(i) = CInt(FieldsString(i))
        Next
        ' CDbl parses with the current culture's number format.
        Dim KeyAmount As Double = CDbl(Keyvalue)
        Dim sum As Double = 0
        For Each nreg As Integer In NNregs
            sum = 0
            For ii As Integer = 0 To amount
                sum += GetDouble(nreg, FieldsArray(ii))
            Next
            ' The sum is rounded to 2 decimals before comparing. Values 1.234 and 2.5 sum to 3.734
            ' and become 3.73, which equals a Keyvalue of 3.73 under Condition 3.
            sum = Math.Round(sum, 2)
            Select Case Condition
                Case 1
                    If sum >= KeyAmount Then NewList.Add(nreg)
                Case 2
                    If sum <= KeyAmount Then NewList.Add(nreg)
                Case 3
                    If sum = KeyAmount Then NewList.Add(nreg)
                Case 4
                    If sum > KeyAmount Then NewList.Add(nreg)
                Case 5
                    If sum < KeyAmount Then NewList.Add(nreg)
                Case 7
                    If sum <> KeyAmount Then NewList.Add(nreg)
            End Select
        Next


        Return NewList
    End Function


    ''' <summary>
    ''' Applies one condition to each record in NNregs and returns those that pass, in input order.
    ''' FilterGetCondition supplies the field number i, the comparison code j and the key text. The
    ''' codes are 1 &gt;=, 2 &lt;=, 3 =, 4 &gt;, 5 &lt;, 6 pattern and 7 &lt;&gt;; any other j
    ''' returns an empty list.
    ''' </summary>
    Private Function FilterAndProcess(ByVal Parametros As String, ByVal NNregs As ArrayList) As ArrayList
        Dim i As Integer
        Dim key As String = ""
        Dim j As Integer
        Dim k As Integer
        Dim NewList As New ArrayList
        Dim justone As Boolean
        Dim Multi As Integer
        Dim p As Short
        Dim a As Integer
        Dim sngKey As Single
        Dim n As Double
        Dim f As Date
        Dim num As Integer
        ' Lists over 2000 records raise Progress at each 1%. Multi is 1% of the count converted to
        ' Integer, so 2500 gives 25 and Progress receives 1 to 100.
        If NNregs.Count > 2000 Then
            justone = True
            Multi = NNregs.Count * 0.01
        End If
        num = 0
        FilterGetCondition(Parametros, i, j, key)
        ' i = -2 marks a sum condition, which FilterSUMProcess handles with j as its comparison
        ' code.
        If i = -2 Then
            Return FilterSUMProcess(Parametros, NNregs, j, key)
        End If

        ' Parses key once, by the value of D(i): 1 as Short, 2 and 6 as Single, 4 as Integer, 3, 7
        ' and 80 to 85 as Double rounded by RoundF for field i, 65 as Date. Other values compare
        ' as text. A key that does not convert throws here.
        Select Case D(i)
            Case 1
                p = CShort(key)
            Case 2, 6 'single
                sngKey = CSng(key)
            Case 4 'Integer
                a = CInt(key)
            Case 3, 7, 80 To 85 'Double
                n = RoundF(CDbl(key), i)
            Case 65 'Date
                f = CDate(key)
        End Select


        Select Case j
            Case 1
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False

                    Select Case D(i)
                        Case 1
                            If Not GetShort(k, i) < p Then bIsinsideAndProcess = True
                        Case 2, 6
                            If (GetSingle(k, i) >= sngKey) Then bIsinsideAndProcess = True
                        Case 4
                            If Not GetInteger(k, i) < a Then bIsinsideAndProcess = True

                        Case 3, 7, 80 To 85

                            If (GetDouble(k, i) >= n) Then bIsinsideAndProcess = True
                        Case 65
                            If Not GetDateTime(k, i) < f Then bIsinsideAndProcess = True
                        Case Else
                            ' The field text is uppercased before comparing but key is compared as
                            ' given.
                            If GetField(k, i, False).ToUpper >= key Then
                                bIsinsideAndProcess = True
                            End If
                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(num \ Multi)
                    End If
                Next
            Case 2
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False
                    Select Case D(i)
                        Case 1
                            If Not GetShort(k, i) > p Then bIsinsideAndProcess = True
                        Case 4
                            If Not GetInteger(k, i) > a Then bIsinsideAndProcess = True
                        Case 2, 6
                            If (GetSingle(k, i) <= sngKey) Then bIsinsideAndProcess = True
                        Case 3, 7, 80 To 85
                            If (GetDouble(k, i) <= n) Then bIsinsideAndProcess = True
                        Case 65
                            If Not GetDateTime(k, i) > f Then bIsinsideAndProcess = True
                        Case Else

                            If GetField(k, i, False).ToUpper <= key Then bIsinsideAndProcess = True

                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(num \ Multi)
                    End If
                Next
            Case 3
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False

                    Select Case D(i)
                        Case 1
                            If GetShort(k, i) = p Then bIsinsideAndProcess = True
                        Case 4
                            If GetInteger(k, i) = a Then bIsinsideAndProcess = True
                        Case 2, 6
                            If (GetSingle(k, i) = sngKey) Then bIsinsideAndProcess = True
                        Case 3, 7, 80 To 85
                            If (GetDouble(k, i) = n) Then bIsinsideAndProcess = True
                        Case 65
                            If GetDateTime(k, i) = f Then bIsinsideAndProcess = True
                        Case Else

                            If GetField(k, i, False).ToUpper = key Then bIsinsideAndProcess = True

                    End Select

                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(num \ Multi)
                    End If
                Next
            Case 4
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False

                    Select Case D(i)
                        Case 1
                            If GetShort(k, i) > p Then bIsinsideAndProcess = True
                        Case 4
                            If GetInteger(k, i) > a Then bIsinsideAndProcess = True
                        Case 2, 6
                            If GetSingle(k, i) > sngKey Then bIsinsideAndProcess = True
                        Case 3, 7, 80 To 85
                            If (GetDouble(k, i) > n) Then bIsinsideAndProcess = True
                        Case 65
                            If GetDateTime(k, i) > f Then bIsinsideAndProcess = True
                        Case Else
                            If GetField(k, i, False).ToUpper > key Then bIsinsideAndProcess = True
                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(num \ Multi)
                    End If
                Next
            Case 5
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False
                    Select Case D(i)
                        Case 1
                            If GetShort(k, i) < p Then bIsinsideAndProcess = True
                        Case 4
                            If GetInteger(k, i) < a Then bIsinsideAndProcess = True
                        Case 2, 6
                            If GetSingle(k, i) < sngKey Then bIsinsideAndProcess = True
                        Case 3, 7, 80 To 85

                            If (GetDouble(k, i) < n) Then bIsinsideAndProcess = True
                        Case 65
                            If GetDateTime(k, i) < f Then bIsinsideAndProcess = True
                        Case Else
                            If GetField(k, i, False).ToUpper < key Then bIsinsideAndProcess = True
                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(CInt(num / Multi))
                    End If
                Next
            Case 6
                ' Case 6 trims key and uses it as a Like pattern against each value's string form,
                ' so "AB*" matches any text starting with AB.
                key = Trim(key)
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    Dim bIsinsideAndProcess As Boolean = False
                    Select Case D(i)
                        Case 1
                            If CStr(GetShort(k, i)) Like key Then bIsinsideAndProcess = True
                        Case 4
                            If CStr(GetInteger(k, i)) Like key Then bIsinsideAndProcess = True
                        Case 2, 6
                            If CStr(GetSingle(k, i)) Like key Then bIsinsideAndProcess = True
                        Case 3, 7, 80 To 85

                            If CStr(GetDouble(k, i)) Like key Then bIsinsideAndProcess = True
                        Case 65
                            If CStr(GetDateTime(k, i)) Like key Then bIsinsideAndProcess = True
                        Case 62
                            ' Memo fields (62) use a plain substring test instead of Like, so
                            ' wildcards in key are treated literally there.
                            If GetMemo(k, i).ToUpper.Contains(key) Then bIsinsideAndProcess = True
                        Case Else

                            If UCase(GetField(k, i, False)) Like key Then bIsinsideAndProcess = True
                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(num \ Multi)
                    End If
                Next
            Case 7
                For Each NNreg As Integer In NNregs
                    k = NNreg
                    ' Case 7 starts each record as kept and drops it on equality. Numeric keys are
                    ' converted from key again for each record, so the Double branch uses
                    ' CDbl(key) without the RoundF rounding that case 3 applies.
                    Dim bIsinsideAndProcess As Boolean = True
                    Select Case D(i)
                        Case 1
                            If GetShort(k, i) = CInt(key) Then bIsinsideAndProcess = False
                        Case 2, 6
                            If GetSingle(k, i) = CSng(key) Then
                                bIsinsideAndProcess = False
                            End If
                        Case 4
                            If GetInteger(k, i) = CInt(key) Then
                                bIsinsideAndProcess = False
                            End If
                        Case 3, 7, 80 To 85
                            If (GetDouble(k, i) = CDbl(key)) Then
                                bIsinsideAndProcess = False
                            End If
                        Case 65
                            ' Dates compare with the f parsed before the loop.
                            If GetDateTime(k, i) = f Then bIsinsideAndProcess = False
                        Case Else
                            If GetField(k, i, False).ToUpper = key Then bIsinsideAndProcess = False
                    End Select
                    If bIsinsideAndProcess Then NewList.Add(NNreg)

                    If justone Then
                        num += 1
                        If num Mod Multi = 0 Then RaiseEvent Progress(CInt(num / Multi))
                    End If
                Next
        End Select

        Return NewList
    End Function
    ''' <summary>
    ''' Evaluates a condition string from left to right, with no precedence between AND and OR. Each
    ''' segment is applied to the list produced so far: through FilterAndProcess when the connector
    ''' before it is AND, and FilterOrProcess when it is OR. The first segment follows the caller's
    ''' Condition, where 0 means OR. With Condition 1, "A OR B AND C" runs A with FilterAndProcess,
    ''' B with FilterOrProcess, then C with FilterAndProcess.
    ''' </summary>
    Private Function FilterProcess(ByVal Parametros As String, ByVal NNregs As ArrayList, ByVal Condition As Integer) As ArrayList
        Dim ii As String

        Dim i As Integer
        Dim j As Integer
        ' InStr is 1-based and returns 0 when absent. The separators are matched literally and in
        ' upper case, so " and " does not split a condition but a value containing " AND " does.
        i = InStr(Parametros, " AND ")
        j = InStr(Parametros, " OR ")
        Do
            ' i > j And j is a bitwise And of True (-1) with j, so it holds when both connectors
            ' occur and OR comes first.
            If i > j And j Then
                ii = Trim(Microsoft.VisualBasic.Left(Parametros, (j - 1)))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(ii, NNregs)
                Else
                    NNregs = FilterAndProcess(ii, NNregs)
                End If

                ' j + 3 skips " OR" but keeps the following space, whereas the AND branches trim
                ' the remainder.
                Parametros = Mid(Parametros, j + 3)
                Condition = 0
            ElseIf j > i And i Then


                ii = Trim(Microsoft.VisualBasic.Left(Parametros, (i - 1)))


                If Condition = 0 Then
                    NNregs = FilterOrProcess(ii, NNregs)
                Else
                    NNregs = FilterAndProcess(ii, NNregs)
                End If
                Parametros = Trim(Mid(Parametros, (i + 4)))
                Condition = 1
            ElseIf i > 0 Then
                ii = Trim(Microsoft.VisualBasic.Left(Parametros, (i - 1)))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(ii, NNregs)
                Else
                    NNregs = FilterAndProcess(ii, NNregs)
                End If
                Parametros = Trim(Mid(Parametros, (i + 4)))
                Condition = 1
            ElseIf j > 0 Then
                ii = Trim(Microsoft.VisualBasic.Left(Parametros, (j - 1)))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(ii, NNregs)
                Else
                    NNregs = FilterAndProcess(ii, NNregs)
                End If
                Parametros = Mid(Parametros, j + 3)
                Condition = 0
            Else
                Exit Do
            End If
            i = InStr(Parametros, " AND ")
            j = InStr(Parametros, " OR ")

        Loop

        ' Whatever follows the last connector, or the whole string when there is none, is applied
        ' last.
        If Len(Parametros) > 0 Then
            If Condition = 0 Then
                NNregs = FilterOrProcess(Parametros, NNregs)
            Else
                NNregs = FilterAndProcess(Parametros, NNregs)
            End If
        End If
        Return NNregs
    End Function

#End Region


    'maintained for legacy reasons
    Private Sub CreateIndex(ByVal NumIndex As Integer, ByVal idx_size() As Integer, ByVal NumRecs As Integer)
        'cria indice;numero de indices;comprimentos dos indexes
        Dim end_main_header As Integer
        ' Layout written below, in 1-based positions: the mh record, then NumIndex ih records,
        ' then one page per index starting at esta_pos. With Len(mh) M, Len(ih) H and two indexes,
        ' index 1 starts at M + 2H + 1 and index 2 starts PageSize later.
        Dim esta_pos As Integer
        Dim y As Integer
        Dim NSMSgr As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        Dim ZeroPage(0 To 1023) As Byte
        Dim i As Integer

        ' All ten PageData slots receive the same ZeroPage array reference, not separate copies.
        For i = 0 To 9
            PageData(i) = ZeroPage
        Next
        ' Truncates the key file before the header and pages are rewritten.
        KeyFStream.SetLength(0)

        mh.indexes = CByte(NumIndex)
        mh.page_size = NsFileHelpers.PageSize
        mh.nreg_counter = NumRecs
        mh.del_nreg_counter = 0
        mh.Version = 4
        mh.MustReindex = 0
        mh.VersionTabla = CByte(Version.Table)

        PutKeyDataMH(mh)

        end_main_header = Len(mh) + 1
        esta_pos = NumIndex * Len(ih) + Len(mh) + 1

        For y = 1 To NumIndex
            i = (y - 1) * NsFileHelpers.PageSize + esta_pos

            ' idx_size is read from index 1 up, so it needs NumIndex + 1 elements and element 0 is
            ' unused. CByte throws for a size above 255.
            ih.index_lgth = CByte(idx_size(y))
            ih.first_page = i

            PutKeyDataIH(end_main_header, ih)
            end_main_header += Len(ih)

            index_size(y) = idx_size(y)
            index_offset(y) = i
            ' Entries per page are 1021 \ (size + 4), so a 16-byte key gives 51.
            MAX_IDXS_PER_PAGE(y) = 1021 \ (index_size(y) + 4)
        Next

        For i = 1 To NumIndex
            ' Each index's first page is written as 1024 zero bytes.
            PutKeyDataB(index_offset(i), ZeroPage)
        Next

        ' NextPagePos is left at the first page of the last index.
        NextPagePos = index_offset(NumIndex)
    End Sub


#Region "Subs"

    Private Sub delete_key(ByVal bKeys As List(Of Byte()), ByVal RecNo As Integer)
        ' apaga a ref ao registo nas keys

        Dim i As Integer
        Dim bKey2() As Byte
        Dim TrueRealRef As Integer
        Dim j As Integer
        Dim BuzzNewReg As Integer
        ' Handles each index i from 1 to bKeys.Count - 1 with bKeys(i) as its key; bKeys(0) is not
        ' used.
        For i = 1 To CInt(bKeys.Count - 1) 'mh.indexes
            ' If the exact key and record are found, remove_key is called. Otherwise the key
            ' stored for RecNo is fetched with GetNregKey and tried instead. SetMustReindex(1,
            ' ...) is called when that also fails or no key comes back.
            TrueRealRef = search_EXACT_KEY(i, bKeys(i), RecNo)

            If TrueRealRef = RecNo Then
                remove_key(i, bottom_node)
            Else


                bKey2 = GetNregKey(i, RecNo)
                If Not IsNothing(bKey2) Then
                    BuzzNewReg = search_EXACT_KEY(i, bKey2, RecNo)
                    If RecNo = BuzzNewReg Then 'e la que existe permite mecher nela
                        remove_key(i, bottom_node)
                        ' A successful second attempt clears a KeyToDeleteNotFound value in
                        ' ErroIdx.
                        If ErroIdx = NSFileErroIdx.KeyToDeleteNotFound Then ErroIdx = NSFileErroIdx.NO_ERRO

                    Else
                        SetMustReindex(1, "delete-key() 1")
                    End If

                Else
                    SetMustReindex(1, "delete-key() 2")
                End If
            End If
        Next


        ' If KeyToDeleteNotFound is still set after all indexes, the counters are zeroed, the key
        ' file is cut to one page and the data file is emptied. Otherwise RecNo is passed to
        ' save_deleted_key.
        If ErroIdx = NSFileErroIdx.KeyToDeleteNotFound Then

            mh = GetKeyDataMh()

            mh.nreg_counter = 0
            mh.del_nreg_counter = 0
            mh.MustReindex = 0

            PutKeyDataMH(mh)

            j = Len(mh) + (Len(ih) * mh.indexes)

            Dim Bzero() As Byte
            Dim Buzz_exception As System.Exception
            ' A failure to resize is caught and Debugger.Break is called; the zero blocks below
            ' are written either way.
            Try
                KeyFStream.SetLength(NsFileHelpers.PageSize)
                DataFStream.SetLength(0)
            Catch ex As System.Exception

                Buzz_exception = ex
            End Try

            If Buzz_exception IsNot Nothing Then
                Debugger.Break()

            End If

            ' i is the 1-based position just after the header records: 1 + Len(mh) + Len(ih) *
            ' mh.indexes.
            i = 1
            i = i + j
            ReDim Bzero(0 To 1023)

            ' Each pass writes 1024 zero bytes at position i.
            For j = 1 To mh.indexes
                PutKeyDataB(i, Bzero)
            Next

        Else
            save_deleted_key(RecNo)
        End If


    End Sub
#End Region

End Class
