' Supporting types for NSFile: a cursor walk that copies chosen fields from records next to a
' bookmarked one, byte-range file locking with bounded retry, a paging store for filtered record
' numbers, key sorting with accent folding, and random-byte helpers. Stream.Lock builds a
' LockRetryState and passes each failed FileStream.Lock to Retry, which either sleeps and lets the
' loop try again or throws LockTimeoutException once the timeout has passed. FilterPreserve keeps
' a header and the full record-number list in a side file. Each navigation call reads the stored
' page position and writes the moved one back, so the next call continues from there.
' KeyValueGroup.Sort sets the key slot on every item before sorting, because comparison reads that
' slot.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

Partial Public Class NSFile : Implements IDisposable

    Public Delegate Sub ProgressEventHandler(Percentage As Integer)

    ''' <summary>
    ''' Locates the bookmarked record through its own key in index Index, then walks Registers
    ''' records forward (positive) or Abs(Registers) backward (negative). Each walked record adds
    ''' one String array holding the listed fields. An annulled bookmark gives an empty list.
    ''' </summary>
    Public Function GetIndexSeriesOld(BookMark1 As Integer, Index As Integer, Registers As Integer, FieldNumbers() As Integer) As List(Of Array)
        Dim B As List(Of Array) = New List(Of Array)
        Dim A As Byte()()
        If Not IsAnulado(BookMark1) Then
            A = GetKeysFromFile(BookMark1)
        Else
            Return B
        End If
        ' The key for Index comes from the bookmarked record's own key set, so the search lands on
        ' that record's position in the index.
        NREG = search_EXACT_KEY(Index, A(Index), BookMark1)
        M_EditMode = MEditMode.adEditNone
        If Registers > 0 Then
            ' The first row is taken after get_next has moved past the search result, so the
            ' bookmarked record itself is not included.
            NREG = get_next()
            For I = 1 To Registers
                If Eof Then Exit For
                ' Sized to the upper bound of FieldNumbers, so Campos(J) holds the field named by
                ' FieldNumbers(J), in the same order.
                Dim Campos(FieldNumbers.GetUpperBound(0)) As String
                For J = 0 To FieldNumbers.GetUpperBound(0)
                    Campos(J) = Fields(FieldNumbers(J))
                Next
                B.Add(Campos)
                NREG = get_next()
            Next
        Else
            ' Registers = 0 also comes here: the cursor moves back once, but the loop runs zero
            ' times and the list stays empty.
            NREG = GET_previous()
            For I = 1 To Math.Abs(Registers)
                If Bof Then Exit For
                Dim Campos(FieldNumbers.GetUpperBound(0)) As String
                For J = 0 To FieldNumbers.GetUpperBound(0)
                    Campos(J) = Fields(FieldNumbers(J))
                Next
                B.Add(Campos)
                NREG = GET_previous()
            Next
        End If
        Return B
    End Function

    ''' <summary>
    ''' Derives from IOException, so callers that already catch IOException also catch lock
    ''' timeouts.
    ''' </summary>
    Public Class LockTimeoutException
        Inherits IOException

        Public Sub New(message As String, cause As Exception)
            MyBase.New(message, cause)
        End Sub
    End Class

    ''' <summary>
    ''' One instance covers a single lock acquisition. The stopwatch starts at construction, so
    ''' every retry of that acquisition shares one time budget.
    ''' </summary>
    Private Class LockRetryState
        Private ReadOnly clock As Stopwatch
        Private ReadOnly table As String
        Private ReadOnly resource As String
        Private ReadOnly operation As String
        Private ReadOnly held As Func(Of String)
        Private ReadOnly timeout As Integer
        Private attempts As Integer

        Public Sub New(table As String, resource As String, operation As String, Optional held As Func(Of String) = Nothing)
            clock = Stopwatch.StartNew()
            Me.table = table
            Me.resource = resource
            Me.operation = operation
            Me.held = held
            ' Clamped to at least 1 ms, so a zero or negative setting still allows one wait before
            ' timing out.
            timeout = Math.Max(1, NSFile.LockTimeoutMilliseconds)
        End Sub

        Public Sub Retry(cause As Exception)
            ' Only the two HResult values tested here are retried. Any other exception is rethrown
            ' at once with its original stack trace.
            If cause.HResult <> -2147024864 AndAlso Not (cause.HResult = -2147024863) Then ExceptionDispatchInfo.Capture(cause).Throw()
            ' Counted before the timeout check, so the attempts figure in the message includes the
            ' failure that triggered it.
            attempts += 1
            Dim Delay As Integer
            If Not (clock.ElapsedMilliseconds < timeout) Then
                Dim HeldNames As String = If(held Is Nothing, "unknown", held.Invoke())
                ' The message records table, resource, operation, the lock names reported by held
                ' (or "unknown"), thread, elapsed time, attempts and the HResult as eight hex
                ' digits.
                Dim Message As String = String.Format(CultureInfo.InvariantCulture, "NSFile lock timeout: table={0}; resource={1}; operation={2}; order=NSC>NSD>NSW>NSY; held={3}; thread={4}; elapsedMs={5}; attempts={6}; hresult=0x{7:X8}", New Object() {table, resource, operation, HeldNames, Thread.CurrentThread.ManagedThreadId, clock.ElapsedMilliseconds, attempts, cause.HResult})
                Trace.TraceWarning(Message)
                Throw New NSFile.LockTimeoutException(Message, cause)
            End If
            ' Backoff grows by 5 ms per attempt plus a per-thread offset of 0 to 10, and is capped
            ' at 100 ms. Example: attempt 3 on thread 14 gives 10 + 15 + 3 = 28 ms.
            Delay = Math.Min(100, 10 + attempts * 5 + Thread.CurrentThread.ManagedThreadId Mod 11)
            ' The sleep never runs past the remaining budget, but lasts at least 1 ms. With 12 ms
            ' left and a 28 ms delay it sleeps 12 ms.
            Thread.Sleep(CInt(Math.Min(CLng(Delay), Math.Max(1L, timeout - clock.ElapsedMilliseconds))))
        End Sub
    End Class

    Private Class WriteTransactionState
        Public DataLocked As Boolean
        Public KeyLocked As Boolean
        Public MemoLocked As Boolean
        Public PdfLocked As Boolean
    End Class

    ''' <summary>
    ''' Length is an Integer, so a single range covers fewer than 2^31 bytes even though Offset is a
    ''' Long.
    ''' </summary>
    Private Class PayloadRange
        Public Target As NSFile.Stream
        Public Offset As Long
        Public Length As Integer

        Public Sub New(Target As NSFile.Stream, Offset As Long, Length As Integer)
            Me.Target = Target
            Me.Offset = Offset
            Me.Length = Length
        End Sub
    End Class

    Public Class mVersion
        Private ver() As Integer

        Public Sub New()
            ' Four slots, 0 to 3. SetVersion with any other index throws IndexOutOfRangeException,
            ' and the properties read slots 0, 1 and 2.
            ver = New Integer(3) {}
        End Sub

        Friend Sub SetVersion(ver1 As Integer, version As Integer)
            ver(ver1) = version
        End Sub

        Public ReadOnly Property Table As Integer
            Get
                Return ver(0)
            End Get
        End Property

        Public ReadOnly Property DBTable As Integer
            Get
                Return ver(2)
            End Get
        End Property

        Public ReadOnly Property DBNSFile As Integer
            Get
                Return ver(1)
            End Get
        End Property

        ''' <summary>
        ''' Reads the executing assembly's version and ignores the values stored by SetVersion.
        ''' </summary>
        Public ReadOnly Property NSFile As String
            Get
                Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
            End Get
        End Property
    End Class

    Friend Class Enlace
        Public Number As Integer = 0
        Public Table As String = ""
        Public TableName As String = ""
        Public LocalFields As List(Of Integer) = New List(Of Integer)
        Public RemoteFields As List(Of Integer) = New List(Of Integer)
        Public RemoteFieldCount As Integer = 0
        Public RemoteReturnFields() As Integer
        Public RemoteReturnFieldNames() As String
        Public RemoteReturnFieldTypes() As Integer
        Public RemoteReturnFieldLengths() As Integer
        Public RemoteIndex As Integer = 0
        Public RecordCount As Integer = 0
        Public Parent As Boolean = False

        ''' <summary>
        ''' Lists and arrays are duplicated, so changing the copy's collections does not touch the
        ''' source. Arrays that are Nothing stay Nothing in the copy.
        ''' </summary>
        Public Function Copy() As NSFile.Enlace
            Dim Result As NSFile.Enlace = New NSFile.Enlace()
            Result.Number = Number
            Result.Table = Table
            Result.TableName = TableName
            Result.LocalFields = New List(Of Integer)(LocalFields)
            Result.RemoteFields = New List(Of Integer)(RemoteFields)
            Result.RemoteFieldCount = RemoteFieldCount
            If RemoteReturnFields IsNot Nothing Then Result.RemoteReturnFields = DirectCast(RemoteReturnFields.Clone(), Integer())
            If RemoteReturnFieldNames IsNot Nothing Then Result.RemoteReturnFieldNames = DirectCast(RemoteReturnFieldNames.Clone(), String())
            If RemoteReturnFieldTypes IsNot Nothing Then Result.RemoteReturnFieldTypes = DirectCast(RemoteReturnFieldTypes.Clone(), Integer())
            If RemoteReturnFieldLengths IsNot Nothing Then Result.RemoteReturnFieldLengths = DirectCast(RemoteReturnFieldLengths.Clone(), Integer())
            Result.RemoteIndex = RemoteIndex
            Result.RecordCount = RecordCount
            Result.Parent = Parent
            Return Result
        End Function
    End Class

    Private Class BadKeys
        Public Nreg As Integer
        Public Count As Integer
        Public Value As String
    End Class

    Private Class SpecialKeys
        Public Index As Integer
        Public Nreg As Integer
        Public Key As String
    End Class

    Friend Class GetData
        Public Numero As Integer = 0
        Public Field As Integer = 0
        Public Tipo As Integer = 0
        Public Enlace As NSFile.Enlace
        Public NSF As NSFile
    End Class

    ''' <summary>
    ''' Side file layout: Int32 Position at offset 0, Int32 PageRecords at 4, Int32 Total at 8, then
    ''' one Int32 record number per entry from offset 12. Position is the 1-based index one past the
    ''' last record of the current page.
    ''' </summary>
    Private Class FilterPreserve
        Private FName As String = ""
        Public CurrentPositionPercent As Integer = 0

        Public Sub New(DataFileName As String, ID As String)
            ' Drops the last four characters of the data file name (its extension) and appends ID
            ' and ".nsff", so each ID gets its own file.
            FName = DataFileName.Substring(0, DataFileName.Length - 4) & ID & ".nsff"
        End Sub

        ''' <summary>
        ''' Rewrites the whole side file from RetRegs, stores the end position of the page that
        ''' starts at StartPos, and returns that page via GetFilterRepeat.
        ''' </summary>
        Public Function SetFilter(StartPos As Integer, MaxRecords As Integer, RetRegs As ArrayList) As Integer()
            Dim Total As Integer
            Using Writer As New BinaryWriter(IO.File.Open(FName, FileMode.Create))
                Total = RetRegs.Count
                If StartPos = 0 Then StartPos = 1
                ' Example with 100 records and 20 per page: StartPos 1 stores 21 (records 1 to
                ' 20). StartPos 90 would pass the end, so 101 is stored and the page read back is
                ' records 81 to 100.
                If StartPos + MaxRecords > RetRegs.Count Then
                    Writer.Write(Total + 1)
                Else
                    Writer.Write(StartPos + MaxRecords)
                End If
                ' With fewer records than a page, the page size shrinks to Total, so offsets never
                ' point before record 1.
                If MaxRecords > Total Then MaxRecords = Total
                Writer.Write(MaxRecords)
                Writer.Write(Total)
                For Each Reg As Integer In RetRegs
                    Writer.Write(Reg)
                Next
                CurrentPositionPercent = GetPositionPercent(StartPos, MaxRecords, Total)
            End Using
            Return GetFilterRepeat()
        End Function

        ''' <summary>
        ''' Regs is treated as 1-based: element 0 is skipped and Total is Length - 1. Otherwise this
        ''' works like SetFilter.
        ''' </summary>
        Public Function SetFilterSort(StartPos As Integer, MaxRecords As Integer, Regs() As Integer) As Integer()
            Using Writer As New BinaryWriter(IO.File.Open(FName, FileMode.Create))
                Dim Total As Integer = Regs.Length - 1
                If StartPos = 0 Then StartPos = 1
                If StartPos + MaxRecords > Regs.Length Then
                    Writer.Write(Total + 1)
                Else
                    Writer.Write(StartPos + MaxRecords)
                End If
                If MaxRecords > Total Then MaxRecords = Total
                Writer.Write(MaxRecords)
                Writer.Write(Total)
                For I = 1 To Total
                    Writer.Write(Regs(I))
                Next
                CurrentPositionPercent = GetPositionPercent(StartPos, MaxRecords, Total)
            End Using
            Return GetFilterRepeat()
        End Function

        ''' <summary>
        ''' Reads the page ending at the stored Position without moving it.
        ''' </summary>
        Public Function GetFilterRepeat() As Integer()
            Dim Result As Integer()
            Using Reader As New BinaryReader(IO.File.Open(FName, FileMode.OpenOrCreate))
                Reader.BaseStream.Seek(0L, SeekOrigin.Begin)
                Dim Position As Integer = Reader.ReadInt32()
                Dim PageRecords As Integer = Reader.ReadInt32()
                Dim Total As Integer = Reader.ReadInt32()
                ' Page start in bytes. Position 61 with 20 per page gives 12 + 40 * 4 = 172, so
                ' the page holds records 41 to 60.
                Dim Offset As Integer = 12 + (Position - (PageRecords + 1)) * 4
                Reader.BaseStream.Seek(Offset, SeekOrigin.Begin)
                ' Results are 1-based: slot 0 stays 0 and slots 1 to PageRecords hold record
                ' numbers.
                Result = New Integer(PageRecords) {}
                For I = 1 To PageRecords
                    Result(I) = Reader.ReadInt32()
                Next
                CurrentPositionPercent = GetPositionPercent(Position, PageRecords, Total)
            End Using
            Return Result
        End Function

        Public Function GetFilterPercentage(Percentage As Integer) As Integer()
            Dim Result As Integer()
            Dim Position As Integer = 0
            Using Reader As New BinaryReader(IO.File.Open(FName, FileMode.OpenOrCreate))
                Reader.BaseStream.Seek(0L, SeekOrigin.Begin)
                Position = Reader.ReadInt32()
                Dim PageRecords As Integer = Reader.ReadInt32()
                Dim Total As Integer = Reader.ReadInt32()
                ' Maps 0 to 100 percent onto a page end position. Total 100, PageRecords 20 and 50
                ' percent give 40 + 20 + 1 = 61, so records 41 to 60 are read from offset 172. CInt
                ' rounds halves to even.
                Position = CInt((Total - PageRecords) * (Percentage * 0.01)) + PageRecords + 1
                ' A position equal to PageRecords would point one before the first page. Adding
                ' one makes the offset exactly 12.
                If Position = PageRecords Then Position = PageRecords + 1
                Dim Offset As Integer = 12 + (Position - (PageRecords + 1)) * 4
                If Offset < 12 Then Debugger.Break()
                Reader.BaseStream.Seek(Offset, SeekOrigin.Begin)
                Result = New Integer(PageRecords) {}
                For I = 1 To PageRecords
                    Result(I) = Reader.ReadInt32()
                Next
                CurrentPositionPercent = GetPositionPercent(Position, PageRecords, Total)
            End Using
            ' The reader must be closed first: File.Open without a share argument denies sharing,
            ' so a second handle would fail while the reader is open. Only the first four bytes
            ' (Position) are overwritten.
            Using Writer As New BinaryWriter(IO.File.Open(FName, FileMode.Open))
                Writer.Write(Position)
            End Using
            Return Result
        End Function

        ''' <summary>
        ''' Converts a page end position into a 0 to 100 style scroll value. VB's / divides in
        ''' floating point and CInt rounds halves to even.
        ''' </summary>
        Private Function GetPositionPercent(StartPos As Integer, Maxrecords As Integer, TotalRecords As Integer) As Integer
            ' Everything fits on one page. Returning 0 also avoids dividing by zero.
            If TotalRecords - Maxrecords = 0 Then
                Return 0
            Else
                ' Example: Total 100, 20 per page, position 61 gives 41 / 80 * 100 = 51.25, so 51.
                Dim Percent As Integer = CInt((StartPos - Maxrecords) / (TotalRecords - Maxrecords) * 100)
                ' Keeps a non-zero value once the position is more than ten records past the first
                ' page, even if the ratio rounds to 0. Example: Total 10000, 20 per page, position
                ' 35 gives 0.15, so 1.
                If Percent = 0 And StartPos > Maxrecords + 10 Then
                    Return 1
                ElseIf Percent > 99 And StartPos - TotalRecords < 1 Then
                    Return 99
                Else
                    Return Percent
                End If
            End If
        End Function

        ''' <summary>
        ''' Moves the window back by Records (default one page). It returns the first Records record
        ''' numbers of the new page, in 1-based slots, and stores the new Position.
        ''' </summary>
        Public Function GetFilterPrevious(Optional Records As Integer = -1) As Integer()
            Dim Position As Integer
            Dim Result As Integer()
            Using Reader As New BinaryReader(IO.File.Open(FName, FileMode.OpenOrCreate))
                Reader.BaseStream.Seek(0L, SeekOrigin.Begin)
                Position = Reader.ReadInt32()
                Dim PageRecords As Integer = Reader.ReadInt32()
                If Records = -1 Then Records = PageRecords
                Dim Total As Integer = Reader.ReadInt32()
                ' The move back is clamped so the new page never starts before record 1. Example:
                ' position 31 with 20 per page and 20 requested becomes 10.
                If Position - 1 - PageRecords - Records < 0 Then Records = Position - 1 - PageRecords
                ' Already on the first page: returns an array with only slot 0 and leaves the
                ' stored Position unchanged.
                If Position - PageRecords - Records < 0 Or Records = 0 Then
                    CurrentPositionPercent = 0
                    Result = New Integer(0) {}
                    Return Result
                End If
                ' The new page starts at record Position - PageRecords - Records. Position 61 with
                ' 20 and 20 gives offset 92, so record 21, and records 21 to 40 are read.
                Dim Offset As Integer = 12 + 4 * (Position - 1 - (PageRecords + Records))
                Reader.BaseStream.Seek(Offset, SeekOrigin.Begin)
                Result = New Integer(Records) {}
                For I = 1 To Records
                    Result(I) = Reader.ReadInt32()
                Next
                Position = Position - Records
                CurrentPositionPercent = GetPositionPercent(Position, PageRecords, Total)
            End Using
            Using Writer As New BinaryWriter(IO.File.Open(FName, FileMode.Open))
                Writer.Write(Position)
            End Using
            Return Result
        End Function

        ''' <summary>
        ''' Reads up to Records entries (default one page) that follow the current page, then
        ''' advances the stored Position past them.
        ''' </summary>
        Public Function GetFilterNext(Optional Records As Integer = -1) As Integer()
            Dim Position As Integer
            Dim Result As Integer()
            Using Reader As New BinaryReader(IO.File.Open(FName, FileMode.OpenOrCreate))
                Reader.BaseStream.Seek(0L, SeekOrigin.Begin)
                Position = Reader.ReadInt32()
                Dim PageRecords As Integer = Reader.ReadInt32()
                If Records = -1 Then Records = PageRecords
                Dim Total As Integer = Reader.ReadInt32()
                ' Clamped to what is left. Example: position 21, 20 requested, Total 30 gives 10
                ' records (21 to 30) and position 31. The next call finds 0 left, returns only
                ' slot 0 and reports 100.
                If Position + Records - 1 > Total Then
                    Records = Total - Position + 1
                    If Not (Records > 0) Then
                        CurrentPositionPercent = 100
                        Result = New Integer(0) {}
                        Return Result
                    End If
                End If
                ' The record at index Position is the first one after the current page.
                Dim Offset As Integer = 12 + (Position - 1) * 4
                Reader.BaseStream.Seek(Offset, SeekOrigin.Begin)
                Result = New Integer(Records) {}
                For I = 1 To Records
                    Try
                        Result(I) = Reader.ReadInt32()
                    Catch ex As Exception
                        Debugger.Break()
                    End Try
                Next
                Position = Position + Records
                CurrentPositionPercent = GetPositionPercent(Position, PageRecords, Total)
            End Using
            Using Writer As New BinaryWriter(IO.File.Open(FName, FileMode.Open))
                Writer.Write(Position)
            End Using
            Return Result
        End Function
    End Class

    ''' <summary>
    ''' Wraps one FileStream with a reader and a writer that share its position. Lock and Unlock
    ''' nest by depth, so only the outermost pair takes and releases the OS byte-range lock.
    ''' </summary>
    Private Class Stream
        Public FStream As FileStream
        Public Read As BinaryReader
        Public Writer As BinaryWriter
        Friend HeldLockNames As Func(Of String)
        Private LockStart As Long = 0L
        Private LockLength As Long = 0L
        Private LockCount As Integer = 0
        Private IsLocked As Boolean = False
        Private LockDepth As Integer = 0
        Private IsOpen As Boolean = False

        ''' <summary>
        ''' Takes the whole-file lock around the extend, seek and write. If the caller already holds
        ''' the lock, this only raises and lowers the nesting depth.
        ''' </summary>
        Public Sub Write(B As Byte(), Offset As Long)
            Lock(0L, 0L)
            Try
                ' The file is grown with SetLength before seeking, so writes past the current end
                ' land at the requested offset.
                If Offset + B.Length > FStream.Length Then
                    If Offset + B.Length > Double.MaxValue Then Err.Raise(50242, Nothing, "El archivo supera el tamaño máximo soportado")
                    FStream.SetLength(Offset + B.Length)
                End If
                Writer.BaseStream.Seek(Offset, SeekOrigin.Begin)
                Writer.Write(B)
            Finally
                Unlock(0L, 0L)
            End Try
        End Sub

        Public Sub New(Name As String, LockFile As Boolean)
            If IsOpen Then Debugger.Break()
            ' LockFile opens the file exclusively. Otherwise other handles may read and write, and
            ' access is coordinated through the byte-range locks. A missing file is created.
            If LockFile Then
                FStream = New FileStream(Name, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Else
                FStream = New FileStream(Name, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            End If
            Read = New BinaryReader(FStream)
            Writer = New BinaryWriter(FStream)
            IsOpen = True
        End Sub

        Public Sub Flush()
            If Not IsNothing(Writer) Then Writer.Flush()
            If Not IsNothing(FStream) Then FStream.Flush()
        End Sub

        ''' <summary>
        ''' Each flush and dispose step is attempted even if an earlier one fails. Collected errors
        ''' are reported only after all fields are reset.
        ''' </summary>
        Public Sub Close()
            Dim CleanupError As Exception = Nothing
            Try
                If Writer IsNot Nothing Then NSFile.CleanupAttempt(Sub() Writer.Flush(), CleanupError)
                If Writer IsNot Nothing Then NSFile.CleanupAttempt(Sub() Writer.Dispose(), CleanupError)
                If Read IsNot Nothing Then NSFile.CleanupAttempt(Sub() Read.Dispose(), CleanupError)
                If FStream IsNot Nothing Then NSFile.CleanupAttempt(Sub() FStream.Dispose(), CleanupError)
            Finally
                Writer = Nothing
                Read = Nothing
                FStream = Nothing
                IsOpen = False
                IsLocked = False
                LockDepth = 0
                LockStart = 0L
                LockLength = 0L
            End Try
            NSFile.ReportCleanupError(CleanupError)
        End Sub

        Friend ReadOnly Property LockOwned As Boolean
            Get
                Return IsLocked
            End Get
        End Property

        ''' <summary>
        ''' Nested calls only raise LockDepth, and the Start and Length of a nested call are
        ''' ignored. The first call retries FStream.Lock until it succeeds or LockRetryState throws.
        ''' </summary>
        Public Sub Lock(Optional Start As Long = 0L, Optional Length As Long = 0L)
            If IsLocked Then
                LockDepth += 1
            Else
                Dim RetryState As NSFile.LockRetryState = New NSFile.LockRetryState(FStream.Name, Path.GetExtension(FStream.Name), "Stream.Lock", HeldLockNames)
                ' Start 0 with Length 0 means the whole file (length Long.MaxValue). Any other
                ' range gets a length of at least 1 byte.
                Dim RangeLength As Long = If(Not (Start <> 0L OrElse Length <> 0L), Long.MaxValue, Math.Max(Length, 1L))
                Do
                    Try
                        FStream.Lock(Start, RangeLength)
                        LockStart = Start
                        LockLength = RangeLength
                        LockDepth = 1
                        IsLocked = True
                        Exit Do
                    Catch ex As Exception
                        ' Retry sleeps and returns for a retryable lock conflict, so the loop
                        ' tries again. Otherwise it throws, which leaves the loop.
                        RetryState.Retry(ex)
                    End Try
                Loop
            End If
        End Sub

        ''' <summary>
        ''' Arguments are ignored: release uses the range stored by Lock. Calling it without holding
        ''' the lock does nothing.
        ''' </summary>
        Public Sub Unlock(Optional Start As Long = 0L, Optional Length As Long = 0L)
            If Not IsLocked Then Return
            If LockDepth > 1 Then
                LockDepth -= 1
            Else
                Dim CleanupError As Exception = Nothing
                Try
                    ' Buffered writes are flushed before the range is released, so another handle
                    ' that takes the lock next sees them.
                    If Writer IsNot Nothing Then NSFile.CleanupAttempt(Sub() Writer.Flush(), CleanupError)
                    NSFile.CleanupAttempt(Sub() FStream.Flush(), CleanupError)
                    Try
                        FStream.Unlock(LockStart, LockLength)
                    Catch ex As Exception
                        If CleanupError Is Nothing Then CleanupError = ex
                        ' If unlocking fails, the stream is disposed, which ends the handle and
                        ' the lock it held. The state below is reset either way.
                        NSFile.CleanupAttempt(Sub() FStream.Dispose(), CleanupError)
                    End Try
                Finally
                    LockDepth = 0
                    IsLocked = False
                    LockStart = 0L
                    LockLength = 0L
                End Try
                NSFile.ReportCleanupError(CleanupError)
            End If
        End Sub

        ''' <summary>
        ''' Truncates, closes and deletes the file. A failed delete is tolerated only when the
        ''' remaining file is empty. Any other failure is rethrown.
        ''' </summary>
        Public Sub Kill()
            Try
                If FStream.CanWrite Then FStream.SetLength(0L)
                FStream.Close()
                FStream.Dispose()
                Try
                    If IO.File.Exists(FStream.Name) Then IO.File.Delete(FStream.Name)
                Catch ex As Exception
                    Dim Info As FileInfo = New FileInfo(FStream.Name)
                    If Info.Length > 0L Then Err.Raise(100, Nothing, "Error eliminado base de datos " & ex.Message)
                End Try
            Catch ex As Exception
                Debugger.Break()
                Throw
            End Try
        End Sub
    End Class

    Private Class PDFData
        Public Offset As Double
        Public Length As Integer
    End Class

    ''' <summary>
    ''' Holds rows of per-index key bytes so they can be ordered by any one index.
    ''' </summary>
    Private Class KeyValueGroup
        Public B1 As List(Of KeyValue) = New List(Of KeyValue)

        ''' <summary>
        ''' Index is 1-based and must lie within every item's key count, because CompareTo reads
        ''' slot Index - 1.
        ''' </summary>
        Public Sub Sort(Index As Integer)
            For Each Item As KeyValue In B1
                Item.Index = Index
            Next
            B1.Sort()
        End Sub

        Public Class KeyValue
            Implements IComparable(Of KeyValue)

            Private BB()() As Byte
            Private Nreg1 As Integer
            Public Index As Integer

            Public Sub New(MaxIdx As Integer)
                ' MaxIdx slots, stored 0-based. SetValue, the default property and Compare take
                ' 1-based indexes, while GetValue takes a 0-based one.
                BB = New Byte(MaxIdx - 1)() {}
            End Sub

            Public Function GetValue(Index As Integer) As String
                Return Encoding.Default.GetString(BB(Index)) & Nreg1.ToString().PadLeft(7)
            End Function

            Public Sub SetValue(Index As Integer, Key As Byte(), NNreg As Integer)
                ' ToUpper changes the caller's array in place. All slots share one record number,
                ' and it is overwritten on each call.
                BB(Index - 1) = ToUpper(Key)
                Nreg1 = NNreg
            End Sub

            Default Public ReadOnly Property BArray(KeyValueIndex As Integer) As Byte()
                Get
                    Return BB(KeyValueIndex - 1)
                End Get
            End Property

            Public ReadOnly Property Nreg As Integer
                Get
                    Return Nreg1
                End Get
            End Property

            ''' <summary>
            ''' The record number is left-padded to seven characters, so equal keys are ordered by
            ''' record number (for up to seven digits).
            ''' </summary>
            Private Function Compare() As String
                Return Encoding.Default.GetString(BB(Index - 1)) & Nreg1.ToString().PadLeft(7)
            End Function

            Public Function CompareTo(other As KeyValue) As Integer Implements IComparable(Of KeyValue).CompareTo
                ' String.CompareTo uses the current culture, so the order follows that culture's
                ' rules, not raw byte order.
                Return Compare().CompareTo(other.Compare())
            End Function

            ''' <summary>
            ''' ASCII a to z become A to Z by subtracting 32. Any byte above 127 sends the whole key
            ''' through Encod and QuitarAcentos, and a new array is returned.
            ''' </summary>
            Private Function ToUpper(B As Byte()) As Byte()
                Dim HasAccents As Boolean = False
                For I = 0 To B.Length - 1
                    Select Case B(I)
                        Case 97 To 122
                            B(I) = CByte(B(I) - 32)
                        Case Is > 127
                            HasAccents = True
                    End Select
                Next
                If HasAccents Then
                    Return Encod.GetBytes(QuitarAcentos(Encod.GetString(B)))
                Else
                    Return B
                End If
            End Function

            ''' <summary>
            ''' FormKD decomposition splits letters from their marks, and the marks are then
            ''' dropped. Example: "Ñ" becomes "N". Compatibility forms are also folded, so a single
            ''' ligature character becomes its separate letters.
            ''' </summary>
            Public Function QuitarAcentos(sender As String) As String
                Dim Builder As StringBuilder = New StringBuilder()
                Dim Normalized As String = sender.Normalize(NormalizationForm.FormKD)
                For Each C As Char In Normalized
                    Dim Category As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(C)
                    Select Case Category
                        Case UnicodeCategory.NonSpacingMark, UnicodeCategory.SpacingCombiningMark, UnicodeCategory.EnclosingMark
                            Continue For
                    End Select
                    Builder.Append(C)
                Next
                Return Builder.ToString()
            End Function
        End Class
    End Class

    Private Class NsFileHelpers
        Public Const PageSize As Integer = 1024
        Public Const CAT As Integer = 5
        Public Const ClNum As Integer = 10
        Public Const Sdate As String = "/"

        ''' <summary>
        ''' Returns bytes + 1 elements: slot 0 stays 0, and slots 1 to bytes hold random values from
        ''' 1 to 62. Other values are thrown away, so each kept value is equally likely. Count
        ''' carries over between refills until enough values are collected.
        ''' </summary>
        Public Shared Function GetRnd(bytes As Integer) As Byte()
            Dim I As Integer, Count As Integer
            Dim Result(bytes) As Byte
            Dim Buffer(1000) As Byte
            Using Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            Do
                Rng.GetBytes(Buffer)
                For I = 1 To 1000
                    ' Buffer(0) is never read, since the loop starts at 1.
                    Select Case Buffer(I)
                        Case 1 To 62
                            Count += 1
                            Result(Count) = Buffer(I)
                            If Count = bytes Then Exit For
                    End Select
                Next
                If Count = bytes Then Exit Do
            Loop
            End Using
            Return Result
        End Function

        Public Shared Function GetRandomValue() As Integer
            Dim Generator As Random = New Random()
            ' Returns a value from 0 to 24.
            Return Generator.Next(25)
        End Function
    End Class

    ''' <summary>
    ''' The values are distinct powers of two.
    ''' </summary>
    Public Enum SeekEnum As Integer
        adseekfirsteq = 1
        adSeekLastEQ = 2
        adSeekAfterEQ = 4
        adSeekAfter = 8
        adSeekBeforeEQ = 16
        adSeekBefore = 32
    End Enum

    Private Structure index_header
        Public index_lgth As Byte
        Public first_page As Integer
    End Structure

    Private Structure main_header
        Public indexes As Byte
        Public page_size As Short
        Public nreg_counter As Integer
        Public del_nreg_counter As Integer
        Public Version As Short
        Public MustReindex As Byte
        Public VersionTabla As Byte
    End Structure
End Class
