' Reads and writes typed fields inside fixed-length records of the data file, maintains the key
' file's lock and streams, and runs record insertion and deletion along with date-string and
' maintenance helpers. Every field read or write is placed by GetNPos, which multiplies the record
' number by REGLEN and adds the field offset O(Field). Every typed Put routine converts its value
' to bytes and funnels into the byte overload of PutField. Insertion and deletion run inside a
' write transaction: the record is written or marked first, then the keys are updated, with
' flushes between the steps. The key file must be locked before the data-file write lock is taken.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Web.Script.Serialization

Partial Public Class NSFile
    Implements IDisposable

#Region "Private Members Declarations"

#End Region
#Region "Data Type Readers and Writers"
    ''' <summary>
    ''' Decodes a 12-byte field: the first 8 bytes are a Double offset and the next 4 are an Int32
    ''' length, as laid out by PutPDFData. The stored offset is one more than the real position, so
    ''' 0 means no content.
    ''' </summary>
    Private Function GetPDFData(NNreg As Integer, Field As Integer) As PDFData
        Dim Result As New PDFData
        ' A field of eight spaces means no binary value was ever written, so it is reported as an
        ' empty range rather than decoded as a Double.
        Dim ZZ() As Byte = New Byte() {32, 32, 32, 32, 32, 32, 32, 32}
        Dim X() As Byte = GetBinaryData(NNreg, Field)
        Dim dd As Byte() = New Byte(7) {}
        Dim ll As Byte() = New Byte(3) {}
        Array.Copy(X, dd, 8)
        Array.Copy(X, 8, ll, 0, 4)
        If ZZ.SequenceEqual(dd) Then
            Result.Offset = 0
            Result.Length = 0
            Return Result
        End If

        Result.Offset = BitConverter.ToDouble(dd, 0)
        Result.Length = BitConverter.ToInt32(ll, 0)
        ' Offsets that are NaN, strictly between 0 and 1, or so large or small that they print in
        ' E notation are treated as empty ranges.
        If Double.IsNaN(Result.Offset) Then
            Result.Offset = 0
            Result.Length = 0
        ElseIf Result.Offset < 1 And Result.Offset > 0 Then
            Result.Offset = 0
            Result.Length = 0
        ElseIf Result.Offset.ToString.Contains("E") Then
            Result.Offset = 0
            Result.Length = 0
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Decodes the field bytes with Encod and can upper-case the result. With ActivateJSON on, any
    ''' byte below 32 makes the text go through JSON string escaping, so control characters come
    ''' back as escape sequences such as \n.
    ''' </summary>
    Private Function GetField(NNreg As Integer, Field As Integer, Optional ToUCASE As Boolean = False) As String
        Dim X As Byte() = GetBinaryData(NNreg, Field)
        If ActivateJSON Then
            Dim IsJ As Boolean = False
            Dim bb As Byte
            For i As Integer = 0 To X.Length - 1
                bb = X(i)
                If bb < 32 Then
                    IsJ = True
                    Exit For
                End If
            Next
            If IsJ Then
                Dim K As String = Encod.GetString(X)
                Dim J As New JavaScriptSerializer()
                J.MaxJsonLength = Int32.MaxValue
                K = J.Serialize(K)
                ' Serialize wraps the string in double quotes; removing every quote character
                ' drops that wrapper.
                K = K.Replace(Chr(34), "")
                If ToUCASE Then
                    Return UCase(K)
                Else
                    Return K
                End If
            End If
        End If

        If ToUCASE Then
            Return UCase(Encod.GetString(X))
        Else
            Return Encod.GetString(X)
        End If

    End Function

    ''' <summary>
    ''' A value whose text form uses E notation is rounded to 5 decimals, so tiny values such as
    ''' 1.5E-07 become 0. NaN is returned as 0.
    ''' </summary>
    Private Function GetSingle(NNreg As Integer, Field As Integer) As Single
        Dim Result As Single = BitConverter.ToSingle(GetBinaryData(NNreg, Field), 0)
        If Single.IsNaN(Result) Then
            Return 0
        ElseIf Result.ToString.Contains("E") Then
            Return Math.Round(Result, 5)
        Else
            Return Result
        End If
    End Function

    Private Function GetDateTime(NNreg As Integer, Field As Integer) As DateTime
        ' The field holds an OLE Automation date as a Double, the format PutDateTime writes.
        Return DateTime.FromOADate(BitConverter.ToDouble(GetBinaryData(NNreg, Field), 0))
    End Function

    ''' <summary>
    ''' Returns the absolute byte position of a field, or -1 when the record number is 0, the field
    ''' number exceeds TP, or the position is negative or too far past the end. Example: REGLEN 100,
    ''' record 3, O(Field) 10 gives 2*100+10 = 210.
    ''' </summary>
    Private Function GetNPos(NNreg As Integer, Field As Integer) As Long
        If NNreg = 0 Then
            Return -1
        End If
        If Field > TP Then
            Return -1
        End If

        Dim Result As Long = CLng(NNreg - 1) * REGLEN + O(Field)
        ' An empty data file also resets the filter, the current record number and sets ErroIdx to
        ' 16, the code DELCore later treats as acceptable.
        If DataFStream.Length = 0 Then
            m_FilterOn = False
            ErroIdx = 16
            NREG = 0
            Return -1
        End If
        ' Positions up to one record length past the current end are allowed, so a field of the
        ' record just after the last one can be written to append it.
        If Result > DataFStream.Length + (REGLEN - 1) Then
            Return -1
        ElseIf Result < 0 Then
            Result = -1
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Collects the external byte ranges a record owns, so they can be blanked after the record is
    ''' deleted. Type 62 fields point into the Memo file and types 74 and 75 into the PDF file.
    ''' </summary>
    Private Function GetDeletePayloadRanges(DNreg As Integer) As List(Of PayloadRange)
        Dim Result As New List(Of PayloadRange)
        For Field As Integer = 1 To TP
            Select Case D(Field)
                Case 62
                    If UseMemo AndAlso Not IsNothing(Memo) Then
                        Dim TextPos As Long = GetLongInteger(DNreg, Field)
                        ' The stored memo position is 1-based. At that position there is an Int32
                        ' text length, an Int32 owning record number and a 255 marker byte, which
                        ' together make the 9 extra bytes in the range.
                        If TextPos > 0 AndAlso TextPos <= Memo.FStream.Length Then
                            Memo.Read.BaseStream.Seek(TextPos - 1, SeekOrigin.Begin)
                            Dim TextLen As Integer = Memo.Read.ReadInt32()
                            ' The range is taken only when the owner number and marker match this
                            ' record, so text belonging to another record is never cleared.
                            If TextLen > 0 AndAlso Memo.Read.ReadInt32() = DNreg AndAlso Memo.Read.ReadByte = 255 Then
                                Result.Add(New PayloadRange(Memo, TextPos - 1, TextLen + 9))
                            End If
                        End If
                    End If
                Case 74, 75
                    If UsePDF AndAlso Not IsNothing(PDF) Then
                        Dim PDFD As PDFData = GetPDFData(DNreg, Field)
                        If PDFD.Length > 0 AndAlso PDFD.Offset > 0 Then
                            ' The stored PDF offset is 1-based, so 1 is subtracted to get the
                            ' stream position.
                            Result.Add(New PayloadRange(PDF, CLng(PDFD.Offset - 1), PDFD.Length))
                        End If
                    End If
            End Select
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Overwrites a payload with zero bytes, clipped to the end of the target stream. Example:
    ''' offset 90, length 20, stream length 100 gives a count of 10. A null target, negative offset,
    ''' or offset at or past the end does nothing.
    ''' </summary>
    Private Sub ClearPayloadRange(payload As PayloadRange)
        If IsNothing(payload) OrElse IsNothing(payload.Target) OrElse payload.Length < 1 Then Return
        If payload.Offset < 0 OrElse payload.Offset >= payload.Target.FStream.Length Then Return
        Dim Count As Integer = payload.Length
        If payload.Offset + Count > payload.Target.FStream.Length Then Count = CInt(payload.Target.FStream.Length - payload.Offset)
        If Count < 1 Then Return
        Dim B(Count - 1) As Byte
        payload.Target.Write(B, payload.Offset)
    End Sub

    Private Sub DEL(DNreg As Integer)
        ' The transaction wraps the whole delete, so marking the record, updating keys and
        ' clearing payloads happen under one transaction and end even when DELCore throws.
        Dim TransactionState As WriteTransactionState = BeginWriteTransaction(True, True, True, True)
        Try
            DELCore(DNreg, True, False)
        Finally
            EndWriteTransaction(TransactionState)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one record. Its keys and payload ranges are gathered first, while the record still
    ''' holds its contents. The record is then marked ANULADO, the keys are removed, the ANULADO
    ''' marker is written at the start of the record, and the external payloads are zeroed. An
    ''' already deleted record or a record number of 0 or less is ignored.
    ''' </summary>
    Private Sub DELCore(DNreg As Integer, FlushBeforeIndex As Boolean, ManageKeyLock As Boolean)
        ' Records whether the key lock was held on entry, so only a lock acquired during this call
        ' is released at the end.
        Dim PrevLock As Boolean = m_LockOn
        Dim N As Long
        Dim JustKeysB As List(Of Byte())
        Dim DeletePayloadRanges As List(Of PayloadRange)
        Try
            N = (CLng(DNreg) - 1) * REGLEN
            If DNreg > 0 Then
                If Not IsAnulado(CLng(DNreg)) Then
                    'Marcamos ANULADO
                    JustKeysB = GetJustKeysB(DNreg)
                    DeletePayloadRanges = GetDeletePayloadRanges(DNreg)
                    MarkAnulado(DNreg)
                    ' Flushing before the index update puts the deletion mark on disk before the
                    ' keys change.
                    If FlushBeforeIndex Then FlushWriteTransaction()
                    If ManageKeyLock Then LockKeyFile()
                    Try
                        delete_key(JustKeysB, DNreg)
                    Finally
                        If ManageKeyLock AndAlso Not PrevLock Then UnlockKeyFile()
                    End Try
                    'BORRAR FISICAMENTE EL REGISTRO
                    If ErroIdx <> 16 Then
                        DataBWrite.BaseStream.Seek(N, SeekOrigin.Begin)
                        DataBWrite.Write(Anulado)
                    End If
                    For Each payloadRange In DeletePayloadRanges
                        ClearPayloadRange(payloadRange)
                    Next
                    ' Any other index error flags the file for reindexing and raises error 50220
                    ' with the record number.
                    Select Case ErroIdx
                        Case 0, 16
                            'OK
                        Case Else
                            SetMustReindex(1, "DEL()")
                            Err.Raise(50220, , DNreg)
                    End Select
                End If
            End If
        Finally
            If Not PrevLock AndAlso m_LockOn Then UnlockKeyFile()
        End Try
    End Sub


#End Region
#Region "String Manipulation"
    ''' <summary>
    ''' Reads a two-digit ASCII number ending at index Pos. A byte below '0' on either side is
    ''' ignored: "07" gives 7, " 7" gives 7 and "7 " gives 7. If both bytes are below '0' the result
    ''' is 0.
    ''' </summary>
    Private Function CAS(B() As Byte, Pos As Integer) As Integer
        Dim N1 As Integer = B(Pos - 1) - 48
        Dim N2 As Integer = B(Pos) - 48
        If N1 < 0 Then
            If N2 > 0 Then
                Return N2
            Else
                Return 0
            End If
        End If
        If N2 < 0 Then
            Return N1
        Else
            Return (N1 * 10) + N2
        End If
    End Function
    ''' <summary>
    ''' Converts between date text and the compact six-character form. In that form a leading letter
    ''' replaces the two-digit 20xx decade prefix, made by adding 17 to the decade digit's character
    ''' code. Example: "25/12/2015" gives "B51225", and "B51225" gives "25/12/2015" back.
    ''' </summary>
    Private Function LFECHA(fh As String) As String
        Dim D As String = ""
        Select Case Len(fh)
            Case 10
                Select Case Mid(fh, 7, 2)
                    Case "19"
                        ' For 19xx years the plain digits are kept: "25/12/1999" gives "991225".
                        ' Other centuries leave the result empty.
                        D = Right(fh, 2) & Mid(fh, 4, 2) & Mid(fh, 1, 2)
                    Case "20"
                        D = Chr(Asc(Mid(fh, 9, 1)) + 17) & Mid(fh, 10, 1) & Mid(fh, 4, 2) & Mid(fh, 1, 2)
                End Select
            Case 9
                ' The century digits are taken from the current system date (characters 7 and 8 of
                ' DateString).
                D = Mid(fh, 4, 2) & "/" & Mid(fh, 1, 2) & "/" & Mid(DateString, 7, 2) & Mid(fh, 7, 2)
            Case 8
                D = Right(fh, 2) & Mid(fh, 4, 2) & Left(fh, 2)
            Case 7
                ' Expects d/mm/yy with a one-digit day, which is padded with a zero: "5/12/15"
                ' gives "151205".
                D = Right(fh, 2) & Mid(fh, 3, 2) & "0" & Left(fh, 1)
            Case 6
                If Asc(Left(fh, 1)) > 64 Then
                    D = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/20" & Chr(Asc(Left(fh, 1)) - 17) & Mid(fh, 2, 1)
                Else
                    Dim A As Integer = CInt(Left(fh, 2))
                    ' A numeric year prefix below 60 is read as 20xx and anything else as 19xx, so
                    ' "991231" gives "31/12/1999".
                    If A < 60 Then
                        D = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/20" & Left(fh, 2)
                    Else
                        D = Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/19" & Left(fh, 2)
                    End If
                End If
            Case Else
                D = "ERROR"
        End Select
        Return D
    End Function
    ''' <summary>
    ''' Works like LFECHA but keeps two-digit years. An eight-character dd/mm/yy is packed, using
    ''' the decade letter when the year text sorts below "60": "25/12/15" gives "B51225". A
    ''' six-character packed value is unpacked to dd/mm/yy. Other parseable dates are reformatted as
    ''' dd/MM/yy and run through again.
    ''' </summary>
    Private Function CFECHA(fh As String) As String
        Select Case Len(fh)
            Case 8
                If Right(fh, 2) < "60" Then
                    Return Chr(Asc(Mid(fh, 7, 1)) + 17) & Right(fh, 1) & Mid(fh, 4, 2) & Left(fh, 2)
                Else
                    Return Right(fh, 2) & Mid(fh, 4, 2) & Left(fh, 2)
                End If
            Case 6
                If InStr(fh, "/") > 0 Then
                    If IsDate(fh) Then
                        Return CFECHA(Format(CDate(fh), "dd/MM/yy"))
                    Else
                        Return "ERROR"
                    End If
                Else
                    ' A packed value starting with a zero byte counts as an unset date.
                    If Asc(fh) = 0 Then
                        Return "00/00/00"
                    Else
                        If Asc(Left(fh, 1)) > 64 Then
                            Return Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/" & Chr(Asc(Left(fh, 1)) - 17) & Mid(fh, 2, 1)
                        Else
                            Return Right(fh, 2) & "/" & Mid(fh, 3, 2) & "/" & Left(fh, 2)
                        End If
                    End If
                End If
            Case Else
                If IsDate(fh) Then
                    Return CFECHA(Format(CDate(fh), "dd/MM/yy"))
                Else
                    Return "ERROR"
                End If
        End Select
    End Function
#End Region
#Region "File Handling"
    ''' <summary>
    ''' Keeps retrying the byte-range lock, leaving LockRetryState to decide between another attempt
    ''' and giving up. The length is raised to at least 1, and UnlockStream applies the same
    ''' adjustment so the unlocked range matches the locked one exactly.
    ''' </summary>
    Private Sub LockStream(Stream As FileStream, Start As Long, Length As Long)
        Dim RetryState As New LockRetryState(DataFileName, System.IO.Path.GetExtension(Stream.Name), NameOf(LockStream), AddressOf HeldLocks)
        Do
            Try
                Stream.Lock(Start, Math.Max(Length, 1))
                Exit Do
            Catch Ex As Exception
                RetryState.Retry(Ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' If the unlock fails, the stream is disposed before the exception is rethrown, so callers
    ''' must not reuse it afterwards.
    ''' </summary>
    Private Sub UnlockStream(Stream As FileStream, Start As Long, Length As Long)
        Try
            Stream.Unlock(Start, Math.Max(Length, 1))
        Catch
            ' this error should never happen; if it does,
            '   the file structure is corrupted
            ' close the file and throw the error
            Stream.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Locks the whole key file range, from 0 to Long.MaxValue, which also covers bytes appended
    ''' later. The call returns at once if the lock is already held. The fixed order of key file
    ''' before data write lock keeps two writers from each holding one lock while waiting for the
    ''' other.
    ''' </summary>
    Private Sub LockKeyFile()
        Dim ExclusiveLock As Boolean
        Dim Length As Long
        If m_LockOn Then
            Exit Sub
        End If

        If m_DataWriteLocked Then
            Throw New InvalidOperationException("NSC must be acquired before NSD")
        End If

        ExclusiveLock = False
        Length = Long.MaxValue
        LockStream(KeyFStream, 0, Length)
        m_LockStart = 0
        m_LockLength = Length

        m_LockOn = True
        IsLocked = True
    End Sub

    Private Sub UnlockKeyFile()
        If Not m_LockOn Then
            Exit Sub
        End If

        Try
            Dim IgnoreExceptions As Boolean = False
            Try
                ' The writer is flushed before the lock is released, so other processes see every
                ' key written under the lock.
                If KeyBWrite IsNot Nothing Then KeyBWrite.Flush()
            Finally
                If KeyFStream IsNot Nothing Then UnlockStream(KeyFStream, m_LockStart, m_LockLength)
            End Try
        Finally
            m_LockStart = Nothing
            m_LockLength = Nothing
            m_LockOn = False
            IsLocked = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the key file, creating it if needed, with no sharing when Locked is set and with
    ''' read/write sharing otherwise. After a failure any partly created streams are closed before
    ''' the retry, so a new attempt never leaves an older handle open.
    ''' </summary>
    Private Sub OpenKeyFile(Optional ByVal Locked As Boolean = False)
        Dim RetryState As New LockRetryState(DataFileName, "NSC", NameOf(OpenKeyFile), AddressOf HeldLocks)
        LockCount = 0
        Do
            Try
                If Locked Then
                    KeyFStream = New FileStream(KeyFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                Else
                    KeyFStream = New FileStream(KeyFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                End If
                KeyBRead = New BinaryReader(KeyFStream)
                KeyBWrite = New BinaryWriter(KeyFStream)
            Catch exc As Exception
                Dim CleanupException As Exception = Nothing
                CleanupAttempt(AddressOf CloseKeyFile, CleanupException)
                RetryState.Retry(exc)
                Continue Do
            End Try
            Exit Do
        Loop
        Success += 1
    End Sub

    ''' <summary>
    ''' Disposes the writer, then the reader, then the stream, each through its own CleanupAttempt
    ''' so one failure does not stop the others. The fields are always set to Nothing before any
    ''' collected error is reported.
    ''' </summary>
    Private Sub CloseKeyFile()
        Dim CleanupException As Exception = Nothing
        If KeyBWrite IsNot Nothing Then CleanupAttempt(Sub() KeyBWrite.Dispose(), CleanupException)
        If KeyBRead IsNot Nothing Then CleanupAttempt(Sub() KeyBRead.Dispose(), CleanupException)
        If KeyFStream IsNot Nothing Then CleanupAttempt(Sub() KeyFStream.Dispose(), CleanupException)
        KeyBWrite = Nothing
        KeyBRead = Nothing
        KeyFStream = Nothing
        ReportCleanupError(CleanupException)
    End Sub
#End Region
#Region "Insertion"
    Private Sub ins()
        Dim TransactionState As WriteTransactionState = BeginWriteTransaction(True, True, True, True)
        Try
            InsCore(True)
        Finally
            EndWriteTransaction(TransactionState)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the current record. Index fields held as bytes are first copied into M_Fields so
    ''' GetInsKeys builds keys from the current values. A record number is taken, the record is
    ''' written, and then the keys are added, with optional flushes after each step.
    ''' </summary>
    Private Sub InsCore(FlushEachRecord As Boolean)
        Dim JustKeys() As String
        If M_FieldsB.Count > 0 Then
            For i As Integer = 1 To TP
                If M_IsIndex(i) Then
                    If Not IsNothing(M_FieldsB(i)) Then
                        M_Fields(i) = Encod.GetString(M_FieldsB(i))
                    End If
                End If
            Next
        End If
        JustKeys = GetInsKeys(0)
        Dim NregTaken As Boolean = False
        Try
            NREG = get_next_available_key()
            NregTaken = True
            PutIns(NREG)
            If FlushEachRecord Then FlushWriteTransaction()
            insert_keys(JustKeys, NREG)
            If FlushEachRecord Then FlushWriteTransaction()
            ' An index error leaves the written record marked ANULADO, flags a reindex and raises
            ' error 50221.
            If ErroIdx <> 0 Then
                MarkAnulado(NREG)
                SetMustReindex(1, "ins()")
                Err.Raise(50221, , "Error indexados: " & Str(ErroIdx) & " insertando registro ")
            End If
        Catch ex As Exception
            ' Once a record number has been taken, a failure marks that record ANULADO so it is
            ' not left looking live without keys. This is skipped when the exception's HResult
            ' equals the value tested here, and any error during this cleanup is ignored so the
            ' original exception is the one rethrown.
            If NregTaken AndAlso NREG > 0 AndAlso ex.HResult <> -2146233088 Then
                Try
                    MarkAnulado(NREG)
                    FlushWriteTransaction()
                Catch
                End Try
            End If
            Throw
        End Try
    End Sub
#End Region
#Region "Writing to Data File Fields"
    Private Sub PutDouble(NNreg As Integer, Field As Integer, DCANT As Double)
        ' The value is rounded by RoundF, which uses the field number, before its 8 bytes are
        ' stored.
        PutField(NNreg, Field, BitConverter.GetBytes(RoundF(DCANT, Field)))
    End Sub

    Private Sub PutPDFData(NNreg As Integer, Field As Integer, Offset As Double, Length As Integer)
        If Double.IsNaN(Offset) Then
            Offset = 0
            Length = 0
        End If
        ' Offsets that print in E notation are rounded to a whole number before storing.
        If Offset.ToString.Contains("E") Then
            Offset = Math.Round(Offset, 0)
        End If
        ' Storing offset plus 1 lets 0 mean an empty field. GetDeletePayloadRanges subtracts the 1
        ' again.
        Offset += 1
        Dim ZZ(11) As Byte
        Array.Copy(BitConverter.GetBytes(Offset), ZZ, 8)
        Array.Copy(BitConverter.GetBytes(Length), 0, ZZ, 8, 4)
        PutField(NNreg, Field, ZZ)
    End Sub

    Private Sub PutDateTime(NNreg As Integer, Field As Integer, DDate As DateTime)
        PutField(NNreg, Field, BitConverter.GetBytes(DDate.ToOADate))
    End Sub

    Private Sub PutField(NNreg As Integer, Field As Integer, Variable As String)
        ' LSet pads with spaces or truncates to the field's width and keeps the result in
        ' c(Field).
        c(Field) = LSet(Variable, Len(c(Field)))
        PutField(NNreg, Field, Encod.GetBytes(c(Field)))
    End Sub

    ''' <summary>
    ''' Writes raw bytes at the field's position. Input that does not match the width CC(Field) is
    ''' truncated or padded with zero bytes. An invalid position (-1) makes the write a silent
    ''' no-op.
    ''' </summary>
    Private Sub PutField(NNreg As Integer, Field As Integer, B() As Byte)
        Dim RetryState As New LockRetryState(DataFileName, "NSD", NameOf(PutField), AddressOf HeldLocks)
        Dim NPos As Long = GetNPos(NNreg, Field)
        Dim LB As Integer
        If NPos = -1 Then Exit Sub
        ' The cached copy of the record is dropped, so later reads see this write.
        NRegA = 0
        LB = B.Length
        Dim bbLen As Integer = CC(Field)
        If LB <> bbLen Then
            ReDim Preserve B(bbLen - 1)
        End If
        LockCount = 0
        Do
            Try
                DataBWrite.BaseStream.Seek(NPos, SeekOrigin.Begin)
                DataBWrite.Write(B)
            Catch exc As Exception
                RetryState.Retry(exc)
                Continue Do
            End Try
            Exit Do
        Loop
    End Sub

    Private Sub PutSingle(NNreg As Integer, Field As Integer, SCANT As Single)
        PutField(NNreg, Field, BitConverter.GetBytes(SCANT))
    End Sub

    Private Sub PutShort(NNreg As Integer, Field As Integer, ICANT As Short)
        PutField(NNreg, Field, BitConverter.GetBytes(ICANT))
    End Sub

    Private Sub PutInteger(NNreg As Integer, Field As Integer, ICANT As Integer)
        PutField(NNreg, Field, BitConverter.GetBytes(ICANT))
    End Sub

    Private Sub PutInteger(NNreg As Integer, Field As Integer, LCANT As Long)
        ' Values from 2^31 up to 2^32-1 are reduced by 2^32, so an unsigned 32-bit number keeps
        ' its bit pattern: 4294967295 becomes -1. Values that still fall outside Int32 range make
        ' CInt throw an OverflowException.
        If LCANT > 2147483647 Then LCANT = LCANT - 4294967296
        PutField(NNreg, Field, BitConverter.GetBytes(CInt(LCANT)))
    End Sub

    Private Sub PutLong(NNreg As Integer, Field As Integer, LCANT As Long)
        PutField(NNreg, Field, BitConverter.GetBytes(LCANT))
    End Sub
#End Region
#Region "bit Manipulation"
    ''' <summary>
    ''' Int32I and Int32L are inverses of each other. Values from 2^31 to 2^32-1 map to -1 down to
    ''' -2147483648: 2^31 gives -1 and 4294967295 gives -2147483648. Values of 2^32 or more give 0.
    ''' </summary>
    Private Function Int32I(Value As Long) As Integer
        Dim Value1 As Long
        If Value >= 2 ^ 32 Then
            Return 0
        ElseIf Value >= 2 ^ 31 Then
            Value1 = 2 ^ 31 - (Value + 1)
            Return Value1
        Else
            Return CInt(Value)
        End If
    End Function
    Private Function Int32L(Value As Integer) As Long
        Dim Value1 As Long
        If Value > -1 Then
            Return Value
        Else
            ' A negative value maps back above 2^31-1: -1 gives 2147483648 and -2147483648 gives
            ' 4294967295.
            Value1 = 2 ^ 31 - (Value + 1)
            Return Value1
        End If
    End Function
#End Region
#Region "Maintenance"
    ''' <summary>
    ''' Scans backward, turning 255 and control bytes other than tab, LF and CR into spaces. It then
    ''' cuts the array after the last byte that is not a space. Example: {65,0,32,255} gives {65}.
    ''' An all-blank array keeps its length, with the replacements made in place in the caller's
    ''' array.
    ''' </summary>
    Private Function BTrim(B() As Byte) As Byte()
        If IsNothing(B) Then
            Return B
        End If

        Dim ActualLength As Integer = 0
        Dim FirstNonBlank As Boolean = False
        For i As Integer = B.Length - 1 To 0 Step -1
            Select Case B(i)
                Case 255
                    B(i) = 32
                Case 9, 10, 13, Is > 32
                    If Not FirstNonBlank Then
                        ActualLength = i
                        FirstNonBlank = True
                    End If
                Case Is < 32
                    B(i) = 32
                Case 32
                    'no action
            End Select
        Next
        If FirstNonBlank Then
            ReDim Preserve B(ActualLength)
        End If
        Return B
    End Function

    ''' <summary>
    ''' Replaces the destination file with the source file. Both streams are flushed to disk and
    ''' closed first, so the caller must reopen them. The old destination is kept as a .bak file
    ''' until the move succeeds and is restored if any step fails.
    ''' </summary>
    Private Sub ReplaceFileStream(Source As FileStream, Destination As FileStream)
        Dim sourceName As String = Source.Name
        Dim destName As String = Destination.Name
        Dim backupName As String = destName & ".bak"
        Dim backedUp As Boolean = False

        Source.Flush(True)
        Destination.Flush(True)
        Source.Close()
        Destination.Close()

        Try
            If IO.File.Exists(backupName) Then IO.File.Delete(backupName)
            If IO.File.Exists(destName) Then IO.File.Move(destName, backupName) : backedUp = True
            IO.File.Move(sourceName, destName)

            If Not IO.File.Exists(destName) OrElse New IO.FileInfo(destName).Length < 0 Then
                Err.Raise(50243, , "No se pudo reemplazar el archivo reconstruido")
            End If

            If IO.File.Exists(backupName) Then IO.File.Delete(backupName)
        Catch
            Try
                If backedUp AndAlso IO.File.Exists(destName) Then IO.File.Delete(destName)
                If backedUp AndAlso IO.File.Exists(backupName) Then IO.File.Move(backupName, destName)
            Catch
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the record starting at Offset in BA is bad. In numeric mode the first CC(1)
    ''' bytes may only be spaces or digits. Otherwise a record is bad if it is marked ANULADO or has
    ''' control bytes in its first CC(1)+1 bytes.
    ''' </summary>
    Private Function IsBad(BA() As Byte, Offset As Integer, Alfanumeric As Boolean, NumIdxs2 As Integer) As Boolean
        If Not Alfanumeric Then
            For j As Integer = 0 To CC(1) - 1
                Select Case BA(j + Offset)
                    Case 32
                        'ok
                    Case 48 To 57
                        'ok
                    Case Else
                        Return True
                End Select
            Next
            Return False
        End If
        If IsAnulado(BA, Offset) Then
            Return True
        End If
        For j As Integer = 0 To CC(1)
            If BA(j + Offset) < 32 Then
                Return True
            End If
        Next
        For i As Integer = 1 To NumIdxs2
            For ii As Integer = 1 To CMCLAVEN(i)
                ' Each key part covers field C1, starting at 1-based position C2 within that
                ' field, for C3 bytes. Example: O=10, C2=3, C3=4 checks bytes Offset+12 to
                ' Offset+15. Zero bytes are allowed here, and other control bytes make the record
                ' bad.
                For j As Integer = Offset + O(C1(i, ii)) + C2(i, ii) - 1 To Offset + O(C1(i, ii)) + C2(i, ii) + C3(i, ii) - 2
                    Select Case BA(j)
                        Case 0
                        Case Is < 32
                            Return True
                    End Select
                Next
            Next
        Next
        Return False
    End Function

    Private Function IsAnulado(NNReg As Long) As Boolean
        Dim RetryState As New LockRetryState(DataFileName, "NSD", NameOf(IsAnulado), AddressOf HeldLocks)
        ' Record 0, or a record starting at or past the end of the file, is reported as deleted.
        If NNReg = 0 Then Return True
        If (NNReg - 1) * REGLEN >= DataFStream.Length Then Return True
        Do
            Try
                DataBRead.BaseStream.Seek((NNReg - 1) * REGLEN, SeekOrigin.Begin)
                ' A record is deleted when its first 7 bytes equal Anulado.
                If Anulado.SequenceEqual(DataBRead.ReadBytes(7)) Then
                    Return True
                Else
                    Return False
                End If
            Catch exc As Exception
                RetryState.Retry(exc)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Compares seven bytes at Offset with fixed values, the bytes the branch comments call
    ''' ANULADO. Any mismatch leaves the result False.
    ''' </summary>
    Private Function IsAnulado(Ba() As Byte, Offset As Integer) As Boolean
        Dim Result As Boolean
        If Ba(Offset) = 65 Then
            If Ba(Offset + 1) = 78 Then
                If Ba(Offset + 2) = 85 Then
                    If Ba(Offset + 3) = 76 Then
                        If Ba(Offset + 4) = 65 Then
                            If Ba(Offset + 5) = 68 Then
                                If Ba(Offset + 6) = 79 Then
                                    Result = True
                                Else 'Not ANULADO
                                End If
                            Else 'Not ANULADO
                            End If
                        Else 'Not ANULADO
                        End If
                    Else 'Not ANULADO
                    End If
                Else 'Not ANULADO
                End If
            Else 'Not ANULADO
            End If
        Else ' Not ANULADO
        End If
        Return Result
    End Function

    ''' <summary>
    ''' The total key length of each index is the sum of its parts' C3 widths. The first of the ten
    ''' index slots with a total of zero ends the list: if indexes 1 and 2 have lengths and index 3
    ''' has none, the result is 2.
    ''' </summary>
    Private Function GetNumberOfIndexes() As Integer
        Dim A(10) As Integer
        For i As Integer = 1 To 10
            A(i) = 0
            For ii As Integer = 1 To CMCLAVEN(i)
                A(i) = A(i) + C3(i, ii)
            Next
            If A(i) = 0 Then
                Return i - 1
            End If
        Next
        Return 10
    End Function
#End Region
End Class
