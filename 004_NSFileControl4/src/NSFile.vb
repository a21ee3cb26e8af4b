Option Explicit On
Option Strict On

Imports System.Runtime.ExceptionServices

Partial Public Class NSFile
    Implements IDisposable

    Private SBX As System.Text.StringBuilder
    Public Version As New mVersion

    'Visual Basic Version for simple database Network handling
    'Version for .VB database: Release 4.0
    Const Mac As Boolean = False 'if true this version is for macintosh otherwise it is an Windows version

    Dim TabData As Byte()

    Dim AssemblyCodeBase As String

    Dim Success As Integer
    Dim SinAccentos As Boolean
    Dim IsRebuild As Boolean

    Dim ignore As Boolean


    Dim ActivateJSON As Boolean
    Dim ctrl() As Integer
    Dim XKeys() As String
    Dim IsLocked As Boolean
    Dim NL As Integer
    Dim KeysPerLevel() As Integer
    Dim PagePos() As Integer
    Dim FirstKey As List(Of Byte())
    Dim LastKey As List(Of Byte())
    Dim IsOpened As Boolean
    Dim FieldNames() As String
    Dim REGLEN As Integer ' longitud de los registros
    Dim File_Name As String
    '                TABLE STRUCTURE SAVED OUT OF PARAMETER AND ARRAYS
    Dim Nregs() As Integer

    Dim c() As String
    Dim CC() As Integer
    Dim D() As Integer
    Dim E() As Integer
    Dim O() As Integer
    Dim t() As Integer

    Dim TP As Integer

    Dim M_EditMode As MEditMode
    Dim Enlaces As List(Of Enlace)
    Dim M_EditedFields As New List(Of Integer)
    Dim M_EditedBFields As New List(Of Integer)
    Dim M_EditedIFields As Boolean

    Dim M_Fields() As String
    Dim M_FieldsB As New List(Of Byte())
    Dim M_FieldEdited() As Boolean
    Dim M_IsIndex() As Boolean

    Dim FilterCount As Integer
    Dim FilterCount1 As Integer
    Dim FilterCount2 As Integer
    Dim m_FilterOn As Boolean
    Dim NuCla As Integer
    Dim CMCLAVEN() As Integer
    Dim C1(,) As Integer
    Dim C2(,) As Integer
    Dim C3(,) As Integer
    Dim m_StartPos As Integer
    Dim m_MaxRegs As Integer

    Dim NREG As Integer

    Dim m_TableDir As String
    Dim m_TableName As String
    Dim m_TableDescripcion As String
    Dim Absolute As Boolean
    Dim UseMemo As Boolean
    Dim UsePDF As Boolean
    Dim m_CurrentPositionPercent As Integer

    'INDEX STRUCTURE
    Dim m_index As Integer = 1
    Dim KeyLen() As Integer
    Dim SavePosition As SpecialKeys
    Dim MustRestorePosition As Boolean

    'LOCK INDEXES AND FILES

    Dim m_IsPrimaryIndex() As Integer
    Dim m_IndexIsDate() As Boolean
    Dim m_LockStart As Long
    Dim m_LockLength As Long

    Dim m_LockOn As Boolean ' true if NSFile locked
    Dim LockCount As Integer
    Dim Anulado As Byte() = System.Text.Encoding.ASCII.GetBytes("ANULADO")

    Public Event Progress As ProgressEventHandler

    Private ErroIdx As Integer

    ' FICHEROS:
    Dim KeyFileName As String
    Dim KeyFStream As System.IO.FileStream
    Dim KeyBRead As System.IO.BinaryReader
    Dim KeyBWrite As System.IO.BinaryWriter
    Dim KeyBArray(1023) As Byte

    Dim DataFileName As String
    Dim DataFStream As System.IO.FileStream
    Dim DataBRead As System.IO.BinaryReader
    Dim DataBWrite As System.IO.BinaryWriter
    Dim DataBArray() As Byte

    Dim MemoFileName As String
    Dim Memo As Stream

    Dim PDFFileName As String
    Dim PDF As Stream


    ' managed-lock file:
    Dim LockFileName As String
    Dim LockFStream As System.IO.FileStream


    Private IdxErr As Integer

    Private IdxData As String
    Private NextPagePos As Integer

    Private IdxFile As String
    Private index_size() As Integer
    Private index_offset() As Integer
    Private MAX_IDXS_PER_PAGE() As Integer
    Private KeyOffsets(10) As Integer
    Private node_pointer(10) As Integer
    Private node_records(10) As Integer
    Private bottom_node As Integer
    Private KEY_SIZE As Integer
    Private DelNregCounter As Integer
    Private PageData As New List(Of Byte())
    ' Declare an instance of the structures
    Private mh As main_header
    Private ih As index_header
    Private CheckBottomRec As Boolean

    ' Flag: Has Dispose already been called? 
    Private disposed As Boolean
    Private m_DataWriteLocked As Boolean
    Private m_DataLockStart As Long
    Private m_DataLockLength As Long
    Public Shared Property LockTimeoutMilliseconds As Integer = 10000

    Private NRegA As Integer
    Private DataCached As Byte()
    Private RepairOn As Boolean

    Private Function HeldLocks() As String
        ' This builds lock tags for messages. With the key and data locks held it gives "NSC NSD
        ' ".
        Return (If(m_LockOn, "NSC ", "")) &
               (If(m_DataWriteLocked, "NSD ", "")) &
               (If(Memo IsNot Nothing AndAlso Memo.LockOwned, "NSW ", "")) &
               (If(PDF IsNot Nothing AndAlso PDF.LockOwned, "NSY", ""))
    End Function

    ''' <summary>
    ''' Only the first error is kept for rethrow. Later ones are traced by type and HResult only.
    ''' </summary>
    Private Shared Sub CleanupAttempt(ByVal action As Action, ByRef firstError As Exception)
        Try
            action()
        Catch ex As Exception
            If firstError Is Nothing Then
                firstError = ex
            Else
                Trace.TraceWarning("NSFile cleanup additional error: type={0}; hresult=0x{1:X8}", ex.GetType().Name, ex.HResult)
            End If
        End Try
    End Sub

    Private Shared Sub ReportCleanupError(ByVal firstError As Exception)
        If firstError IsNot Nothing Then
            ' The rethrow keeps the original stack trace.
            ExceptionDispatchInfo.Capture(firstError).Throw()
        End If
    End Sub

    Private Function BeginWriteTransaction(Optional ByVal LockKey As Boolean = True, Optional ByVal LockData As Boolean = True, Optional ByVal LockMemo As Boolean = True, Optional ByVal LockPdf As Boolean = True) As WriteTransactionState
        Dim state As New WriteTransactionState()
        Try
            ' A lock that is already held is neither taken nor recorded in state. A nested call
            ' therefore releases only what it took itself, and the outer holder keeps its locks.
            If LockKey AndAlso Not m_LockOn AndAlso Not IsNothing(KeyFStream) Then
                LockKeyFile()
                state.KeyLocked = True
            End If
            If LockData AndAlso Not m_DataWriteLocked AndAlso Not IsNothing(DataFStream) Then
                LockDataFile()
                state.DataLocked = True
            End If
            If LockMemo AndAlso UseMemo AndAlso Not IsNothing(Memo) Then
                ' The stream gets a way to list the locks this table already holds before it tries
                ' its own lock.
                Memo.HeldLockNames = AddressOf HeldLocks
                Memo.Lock(0, 0)
                state.MemoLocked = True
            End If
            If LockPdf AndAlso UsePDF AndAlso Not IsNothing(PDF) Then
                PDF.HeldLockNames = AddressOf HeldLocks
                PDF.Lock(0, 0)
                state.PdfLocked = True
            End If
            ' Streams are flushed only after the lock is held, so buffered state from before the
            ' lock is not carried into the locked work.
            If state.KeyLocked Then KeyFStream.Flush()
            If state.DataLocked Then
                DataFStream.Flush()
                ' This is reset only when this call newly takes the data lock.
                NRegA = 0
            End If
            If state.MemoLocked Then Memo.Flush()
            If state.PdfLocked Then PDF.Flush()
            Return state
        Catch
            Dim cleanupError As Exception = Nothing
            CleanupAttempt(Sub() EndWriteTransaction(state), cleanupError)
            If Not cleanupError Is Nothing Then Trace.TraceWarning("NSFile partial transaction cleanup failed: hresult=0x{0:X8}", cleanupError.HResult)
            Throw
        End Try
    End Function

    Private Sub EndWriteTransaction(ByVal state As WriteTransactionState)
        If state Is Nothing Then Return
        Dim firstError As Exception = Nothing
        ' Locks are released in the reverse of the order Begin takes them: pdf, memo, data, key.
        If state.PdfLocked AndAlso PDF IsNot Nothing Then CleanupAttempt(Sub() PDF.Unlock(0, 0), firstError)
        If state.MemoLocked AndAlso Memo IsNot Nothing Then CleanupAttempt(Sub() Memo.Unlock(0, 0), firstError)
        If state.DataLocked Then CleanupAttempt(AddressOf UnlockDataFile, firstError)
        If state.KeyLocked Then CleanupAttempt(AddressOf UnlockKeyFile, firstError)
        ' Flags are cleared even when an unlock failed, so a repeated call does not try again. The
        ' first error is rethrown only after every release was attempted.
        state.PdfLocked = False
        state.MemoLocked = False
        state.DataLocked = False
        state.KeyLocked = False
        NRegA = 0
        ReportCleanupError(firstError)
    End Sub

    Private Sub FlushWriteTransaction()
        If Not IsNothing(DataBWrite) Then DataBWrite.Flush()
        If Not IsNothing(KeyBWrite) Then KeyBWrite.Flush()
        If UseMemo AndAlso Not IsNothing(Memo) Then Memo.Flush()
        If UsePDF AndAlso Not IsNothing(PDF) Then PDF.Flush()
    End Sub

    Private Sub LockDataFile()
        If m_DataWriteLocked Then Return
        Dim lockRetry As New LockRetryState(DataFileName, "NSD", "LockDataFile", AddressOf HeldLocks)
        ' Exclusive write lock covering the whole data file.
        Const LOCK_FOR_EXCLUSIVE_LOCK As Long = &H7FFFFFFFFFFFFFFFL
        ' The loop ends only on success or when Retry throws.
        While True
            Try
                DataFStream.Lock(0, LOCK_FOR_EXCLUSIVE_LOCK)
                m_DataLockStart = 0
                m_DataLockLength = LOCK_FOR_EXCLUSIVE_LOCK
                m_DataWriteLocked = True
                Exit While
            Catch ex As Exception
                lockRetry.Retry(ex)
            End Try
        End While
    End Sub

    Private Sub UnlockDataFile()
        If Not m_DataWriteLocked Then Return
        Dim firstError As Exception = Nothing
        Try
            ' Buffered writes are flushed while the lock is still held, so other users never read
            ' a half-written record.
            If DataBWrite IsNot Nothing Then CleanupAttempt(Sub() DataBWrite.Flush(), firstError)
            If DataFStream IsNot Nothing Then
                CleanupAttempt(Sub() DataFStream.Flush(), firstError)
                Try
                    DataFStream.Unlock(m_DataLockStart, m_DataLockLength)
                Catch ex As Exception
                    If firstError Is Nothing Then firstError = ex
                    ' If unlocking fails, the stream is disposed, because closing the handle also
                    ' drops its locks.
                    CleanupAttempt(Sub() DataFStream.Dispose(), firstError)
                End Try
            End If
        Finally
            ' The lock fields are reset in Finally, so they never stay set after a failed unlock.
            m_DataWriteLocked = False
            m_DataLockStart = 0
            m_DataLockLength = 0
        End Try
        ReportCleanupError(firstError)
    End Sub

    Private Function GetRecordCountLong() As Long
        If IsNothing(DataFStream) OrElse REGLEN <= 0 Then Return 0
        ' Integer division ignores a trailing partial record. For example, 1050 bytes with REGLEN
        ' 100 gives 10.
        Return DataFStream.Length \ REGLEN
    End Function

    Private Function GetRecordCountInt() As Integer
        Dim RecordCount As Long = GetRecordCountLong
        ' Record numbers are Integer throughout, so larger files are refused with error 50240.
        If RecordCount > Integer.MaxValue Then Err.Raise(50240, , "La base de datos supera el máximo de registros soportado")
        Return CInt(RecordCount)
    End Function

    Private Sub EnsureSupportedFileSize(ByVal NewLength As Long, ByVal Description As String)
        If NewLength < 0 Then Err.Raise(50241, , Description & " tiene un tamaño inválido")
        ' Files over Integer.MaxValue bytes are refused, because offsets are kept as Integer.
        If NewLength > Integer.MaxValue Then Err.Raise(50242, , Description & " supera el tamaño máximo soportado")
    End Sub

    ' Implement IDisposable. 
    ' Do not make this method virtual. 
    ' A derived class should not be able To override this method. 
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off the Finalization queue 
        ' to prevent finalization code for this object 
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ' Dispose(disposing As Boolean) executes in two distinct scenarios. 
    ' If disposing equals true, the method has been called directly 
    ' or indirectly by a user's code. Managed and unmanaged resources 
    ' can be disposed. 
    ' If disposing equals false, the method has been called by the 
    ' runtime from inside the finalizer and you should not reference 
    ' other objects. Only unmanaged resources can be disposed.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Check to see If Dispose has already been called. 
        If Not Me.disposed Then
            Try
                ' If disposing equals true, dispose all managed 
                ' and unmanaged resources. 
                If disposing Then
                    ' Dispose managed resources.
                    CloseDB()
                Else
                    ' On the finalizer path, errors from CloseDB are collected and never rethrown.
                    Dim firstError As Exception = Nothing
                    CleanupAttempt(AddressOf CloseDB, firstError)
                End If
            Finally
                ' This is set even if CloseDB throws, so a failed close is not attempted again.
                Me.disposed = True
            End Try

        End If
    End Sub

    Public Property BookMark() As Integer
        Get

            ' With a filter on, this returns the record at the current filter position.
            If m_FilterOn Then
                BookMark = Nregs(FilterCount)
            Else
                If NREG = 0 Then
                    BookMark = NREG
                Else
                    ' Reading the bookmark of a deleted record also resets NREG to 0.
                    If Me.IsAnulado(NREG) Then
                        NREG = 0
                        BookMark = NREG
                    Else
                        BookMark = NREG
                    End If
                End If
            End If
        End Get
        Set(ByVal Value As Integer)

            If m_FilterOn Then
                Dim i As Integer
                ' Filtered record numbers start at index 1. A value not in the filtered set sets
                ' NREG to 0 and leaves FilterCount unchanged.
                For i = 1 To UBound(Nregs)
                    If Nregs(i) = Value Then
                        FilterCount = i
                        NREG = Nregs(FilterCount)
                        Exit Property
                    End If
                Next
                NREG = 0
            Else
                ' A number beyond the record count, or a deleted record, leaves no current record
                ' (0).
                If Value > CInt(DataFStream.Length / REGLEN) Then
                    NREG = 0
                Else
                    If Me.IsAnulado(Value) Then
                        NREG = 0
                    Else
                        NREG = Value
                    End If
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property CurrentPositionPercent() As Integer
        Get
            Return m_CurrentPositionPercent
        End Get
    End Property

    Default Public ReadOnly Property FieldLength(ByVal Number As Integer) As Integer
        Get
            FieldLength = E(Number)
        End Get
    End Property

    Public ReadOnly Property RecordLength() As Integer
        Get

            RecordLength = REGLEN
        End Get
    End Property


    Public Property FieldType(ByVal Number As Integer) As Integer
        Get
            FieldType = D(Number)
        End Get
        Set(ByVal Value As Integer)
            D(Number) = Value
        End Set
    End Property

    Public Function sum(ByVal NField As String) As Double

        ' Without an active filter the sum is 0.
        If m_FilterOn = False Then Exit Function
        Dim NFieldNo As Integer = GetFieldNo(NField)
        sum = sum(NFieldNo)

    End Function

    Public Function sum(ByVal FieldNo As Integer) As Double
        Dim i, reg As Integer

        If m_FilterOn = False Then Exit Function
        ' The sum runs over every record in the filtered set, starting at index 1.
        For i = 1 To UBound(Nregs)
            reg = Nregs(i)

            Select Case D(FieldNo)
                'D stores the current type for each field
                Case 1 ' Short
                    sum += GetShort(reg, FieldNo)

                Case 2, 6 ' Single
                    sum += GetSingle(reg, FieldNo)

                Case 4 ' Integer
                    sum += GetInteger(reg, FieldNo)

                Case 3, 7, 80 To 85 ' Double
                    sum += GetDouble(reg, FieldNo)

                Case Else
                    ' Other types are summed as text through Val. Non-numeric text adds 0, and
                    ' "12abc" adds 12.
                    sum += Val(Me.GetField(reg, FieldNo, False))
            End Select

        Next
    End Function

    ''' <summary>
    ''' return field number for key number
    ''' </summary>
    Public ReadOnly Property GetKeyField(ByVal Key As Integer) As Integer
        Get

            GetKeyField = t(Key)
        End Get
    End Property

    Private Function CorrectType(ByVal KeyField As Integer, ByVal KeyValue As String, ByVal ToUpper As Boolean) As Byte()
        Select Case D(KeyField)
            Case 1 ' Short
                ' Non-numeric key text becomes 0. A numeric value outside the Short range still
                ' raises in CShort.
                If Not IsNumeric(KeyValue) Then
                    KeyValue = "0"
                End If

                Return BitConverter.GetBytes(CShort(KeyValue))

            Case 2, 6 ' Single
                If Not IsNumeric(KeyValue) Then
                    KeyValue = "0"
                End If

                Return BitConverter.GetBytes(CType(KeyValue, Single))

            Case 3, 7, 80 To 85 ' Double
                If Not IsNumeric(KeyValue) Then
                    KeyValue = "0"
                End If

                ' The value is rounded with RoundF for this field before being encoded as a Double
                ' key.
                Return BitConverter.GetBytes(CType(RoundF(CDbl(KeyValue), KeyField), Double))

            Case 4 ' Integer
                If Not IsNumeric(KeyValue) Then
                    KeyValue = "0"
                End If

                Return BitConverter.GetBytes(CInt(KeyValue))

            Case 5 ' Date
                KeyValue = CFECHA(KeyValue)
                Return Encod.GetBytes(KeyValue)

            Case 62

                ' Blank or whitespace-only input gives an empty key.
                If KeyValue.Trim = "" Then
                    Return Encod.GetBytes("")
                Else
                    Return Encod.GetBytes(KeyValue)
                End If

            Case Else

                ' Text keys are upper-cased only when ToUpper is set.
                If ToUpper Then
                    Return Encod.GetBytes(KeyValue.ToUpper)
                Else
                    Return Encod.GetBytes(KeyValue)
                End If

        End Select
    End Function
    '---------------------------------------------------
    'FILTRAJE                  22 JUL 96
    'retorna un ARRAY NNREGS con los registros que
    'cumplen las condiciones pasadas en Parametros

    '
    ''' <summary>
    ''' PRE: Se pasa por parametro un string con una serie de
    '''         condiciones, esboza la saturacion de parentesis
    ''' POST La funcion se hace reiterativa, llamandose a si misma
    '''      hasta que llega al nivel de parentesis de ordenes
    '''      compuestas, haciendose luego llamadas a la funcion
    '''      de dos en dos hacia el interior
    '''      Bajo la saturacion de parentesis secundarios ( si hay )
    '''      existe otro bucle iterativo ya que mas abajo hay una
    '''      llamadas a la funcion Str = filterProcess(Str, NNREGS)
    '''      la previene el caso de un segundo nivel de profundidad
    '''      para el cual la multiplicidad de parentesis no puede
    '''      soportarla la primera parte de esta funcion.
    ''' </summary>
    ''' <remarks>
    ''' Se adiciona a las condiciones SINO ( O ) el ida, visio
    ''' Solo se puede anidar en dos niveles, esto es:
    ''' ((estau<'c') o ((estau = 'c') y(cli = 'b' o cli = 'e')))
    ''' </remarks>
    Private Function Doparens(ByVal Parametros As String) As ArrayList
        'cuando tiene subordenes "parentizadas else llama a FilterProcess
        'para las subordenes vigentes
        Dim NNREGS1 As New ArrayList
        Dim NNREGS2 As ArrayList
        Dim OrderIdx As Integer ''?OrderIdx Decides A La Condicion Para La Busqueda
        Dim isOR As Integer
        Dim pos As Integer
        Dim restante As String
        Dim P As String = ""
        ' ahora buscamos los parentesis


        OrderIdx = 0
        ' quitamos espacios
        Parametros = Trim(Parametros)

        If Left(Parametros, 1) = ("(") Then 'caso de ( al principio de la sentencia
            'estripa par. kko left o mal, si parametros comienza con "((..","(" sola y solo uno
            Parametros = Trim(Mid(Parametros, 2))
        Else
            ' buscamos el primer parentesis
            P = Trim(Left(Parametros, InStr(Parametros, "(") - 1))
            ' The last three characters before the first parenthesis are read as the operator that
            ' joins the leading plain condition to the group.
            restante = Right(P, 3)

            OrderIdx = VariosIdx.GetCondition(restante)
            '+/- 3 posiciones del operador sobrantes al registrar la posicion
            'de apertura
            P = Trim(Left(P, InStrRev(P, " ")))

            NNREGS1 = FilterProcess(P, NNREGS1, 0)

            Parametros = Mid(Parametros, InStr(Parametros, "(") + 1)
        End If


        ' ahora buscamos el segundo parentesis
        pos = InStr(Parametros, ")")

        ' Each pass filters one parenthesized group and merges it into NNREGS1 with the operator
        ' read before it.
        While pos > 0
            P = Mid(Parametros, 1, pos - 1)
            NNREGS2 = New ArrayList
            NNREGS2 = FilterProcess(P, NNREGS2, 0)


            NNREGS1 = CompareNNREGS(NNREGS1, NNREGS2, OrderIdx)

            Parametros = Trim(Mid(Parametros, pos + 1))
            If Parametros = "" Then
                Exit While
            End If
            ' After a closing parenthesis, the next three characters are read as the operator
            ' joining the following group.
            restante = Left(Parametros, 3)
            OrderIdx = VariosIdx.GetCondition(restante)
            isOR = InStr(Parametros, "(")
            If isOR > 0 Then

                Parametros = Trim(Mid(Parametros, isOR + 1))
                pos = InStr(Parametros, ")")
                ' An opening parenthesis with no matching ")" after it raises 50232 with the
                ' remaining filter text.
                If pos = 0 Then
                    Err.Raise(50232, ,
                                    "Error en filtro: " & Parametros)
                End If
            Else
                Exit While
            End If
        End While


        If Len(Trim(Parametros)) > 0 Then
            Return FilterProcess(Trim(Mid(Parametros, InStr(Parametros, " ") + 1)), NNREGS1, OrderIdx)
        End If

        Return NNREGS1
    End Function

    ''' <summary>
    ''' This merges two record-number lists into a new list in ascending record order.
    ''' </summary>
    Private Function CompareNNREGS(ByVal NNREGS1 As ArrayList, ByVal NNREGS2 As ArrayList, ByVal Condition As Integer) As ArrayList
        Dim tempLong As Integer
        Dim NNREGS3 As New ArrayList

        tempLong = CInt(DataFStream.Length / REGLEN)
        ' The array has one slot for each record number from 0 to the record count, so every
        ' number in both lists must be in that range or the count step raises.
        Dim AexL(tempLong), j As Integer

        For Each k As Integer In NNREGS1
            AexL(k) += 1
        Next

        For Each k As Integer In NNREGS2
            AexL(k) += 1
        Next

        Select Case Condition
            Case 1
                ' AND
                For j = 0 To tempLong

                    If AexL(j) = 2 Then
                        NNREGS3.Add(j)
                    End If
                Next

            Case Else
                'OR
                For j = 0 To tempLong

                    If AexL(j) > 0 Then
                        NNREGS3.Add(j)
                    End If
                Next
        End Select
        Return NNREGS3
    End Function

    Public ReadOnly Property Bof() As Boolean
        Get
            ' ErroIdx 16 sets both Bof and Eof.
            If ErroIdx = 13 Or ErroIdx = 16 Then
                Bof = True
            End If
        End Get
    End Property

    Public ReadOnly Property Eof() As Boolean
        Get
            If ErroIdx = 15 Or ErroIdx = 16 Then
                Eof = True
            End If
        End Get
    End Property

    Public ReadOnly Property LastError() As Integer

        Get
            Return ErroIdx
        End Get
    End Property

    Public Property Index() As Integer
        Get
            Index = m_index
        End Get

        Set(ByVal Value As Integer)

            ' Numbers above the table's index count are ignored, and the current index is kept.
            If Value > mh.indexes Then Exit Property
            m_index = Value

        End Set
    End Property

End Class
