' Opens a fixed-width record table described by a binary layout file, reads field values from it,
' and adds, edits, deletes and browses records. OpenFile works out the sibling data, key, memo,
' PDF and lock file names and calls File. File runs LoadTableData to build the per-field width,
' offset and type arrays and the key and link definitions, then opens the data stream and the
' index; every later read depends on those arrays. Navigation moves the shared current record NREG
' either through a filtered list of record numbers or through the current index, and the Get
' helpers read a record's fields through a one-record cache. AddNew or Edit must come before
' setting field values, and the batch methods wrap groups of inserts or deletes in write
' transactions.
Option Strict Off
Imports System.IO.Compression
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Reflection

Partial Public Class NSFile
  Implements IDisposable

  ', Excluding Primary Keys(?).
  Private Const ExtensionTablas As String = ".nsa"

  ''' <summary>
  ''' Inserts records in batches, each in its own write transaction, and returns how many were
  ''' inserted. A batch closes at 64 records or once its field text reaches 4,194,304 characters.
  ''' The size is tested before each record is taken, so the record that crosses the limit still
  ''' joins that batch. Progress runs only after a batch's transaction has ended, once per bookmark,
  ''' in insertion order.
  ''' </summary>
  Public Function AddMany(ByVal Records As IEnumerable(Of String()), Optional ByVal Progress As Action(Of Integer) = Nothing) As Integer
    If Records Is Nothing Then Return 0
    Dim Total As Integer = 0
    Using Source As IEnumerator(Of String()) = Records.GetEnumerator()
      Do
        Dim Batch As New List(Of String())
        Dim BatchSize As Long = 0
        While Batch.Count < 64 AndAlso BatchSize < 4194304L AndAlso Source.MoveNext()
          Dim Record As String() = Source.Current
          Batch.Add(Record)
          If Record IsNot Nothing Then
            For Each FieldValue As String In Record
              If FieldValue IsNot Nothing Then BatchSize += FieldValue.Length
            Next
          End If
        End While
        If Batch.Count = 0 Then Exit Do
        Dim Added As New List(Of Integer)
        Dim State As WriteTransactionState = BeginWriteTransaction(True, True, True, True)
        Try
          For Each Record As String() In Batch
            ErroIdx = 0
            AddNew()
            ' Record element 0 goes to field 1, and elements beyond TP are ignored. A short or
            ' Nothing record leaves the remaining fields as AddNew reset them.
            If Record IsNot Nothing Then
              Dim LastField As Integer = Math.Min(TP, Record.Length)
              For FieldNo As Integer = 1 To LastField
                M_Fields(FieldNo) = Record(FieldNo - 1)
              Next
            End If
            InsCore(False)
            Total += 1
            ' The bookmark reported to Progress is whatever NREG holds once InsCore returns.
            Added.Add(NREG)
          Next
          FlushWriteTransaction()
        Finally
          ' Edit mode is reset even when an insert throws, so a failed batch does not leave the
          ' object in add mode. The exception then propagates, and earlier batches have already
          ' been flushed and ended.
          M_EditMode = MEditMode.adEditNone
          EndWriteTransaction(State)
        End Try
        If Progress IsNot Nothing Then
          For Each BookMark As Integer In Added
            Progress(BookMark)
          Next
        End If
        ' A one-millisecond sleep yields the thread before the next batch's transaction starts.
        Threading.Thread.Sleep(1)
      Loop
    End Using
    Return Total
  End Function

  ''' <summary>
  ''' Deletes records by number in batches of 64, each in its own write transaction, and returns the
  ''' count actually deleted. Numbers of zero or less, and records IsAnulado reports as deleted, are
  ''' skipped without error. Skipped numbers are neither counted nor passed to Progress, which runs
  ''' after each batch's transaction ends.
  ''' </summary>
  Public Function DeleteMany(ByVal BookMarks As IEnumerable(Of Integer), Optional ByVal Progress As Action(Of Integer) = Nothing) As Integer
    If BookMarks Is Nothing Then Return 0
    Dim Total As Integer = 0
    Using Source As IEnumerator(Of Integer) = BookMarks.GetEnumerator()
      Do
        Dim Batch As New List(Of Integer)
        While Batch.Count < 64 AndAlso Source.MoveNext()
          Batch.Add(Source.Current)
        End While
        If Batch.Count = 0 Then Exit Do
        Dim Deleted As New List(Of Integer)
        Dim State As WriteTransactionState = BeginWriteTransaction(True, True, True, True)
        Try
          For Each BookMark As Integer In Batch
            ErroIdx = 0
            If BookMark > 0 AndAlso Not IsAnulado(BookMark) Then
              DELCore(BookMark, False, False)
              Total += 1
              Deleted.Add(BookMark)
            End If
          Next
          FlushWriteTransaction()
        Finally
          EndWriteTransaction(State)
        End Try
        If Progress IsNot Nothing Then
          For Each BookMark As Integer In Deleted
            Progress(BookMark)
          Next
        End If
        Threading.Thread.Sleep(1)
      Loop
    End Using
    Return Total
  End Function

  ''' <summary>
  ''' Starts a new record: turns off any filter, switches to add mode, gives M_Fields TP+1 fresh
  ''' slots (fields are 1 to TP) and empties the byte-field buffer, so values set next belong to the
  ''' new record.
  ''' </summary>
  Public Sub AddNew()
    m_FilterOn = False
    M_EditMode = MEditMode.adEditAdd
    ReDim M_Fields(TP)
    M_FieldsB.Clear()
  End Sub

  ''' <summary>
  ''' Switches to edit mode with empty buffers and empty tracking lists, so only fields set
  ''' afterwards count as edited. With Check, a missing (NREG 0) or deleted current record raises
  ''' 50229 after NREG is reset to 0; the public overload always checks.
  ''' </summary>
  Private Sub Edit(ByVal Check As Boolean)
    If Check Then
      If NREG = 0 Or IsAnulado(NREG) Then
        NREG = 0
        Err.Raise(50229, , "No se puede editar un registro anulado o que no existe")
      End If
    End If
    M_EditMode = MEditMode.adEditInProgress
    ReDim M_Fields(TP)
    ReDim M_FieldEdited(TP)
    M_FieldsB.Clear()
    M_EditedFields.Clear()
    M_EditedBFields.Clear()
    M_EditedIFields = False
  End Sub

  Public Sub Edit()
    Edit(True)
  End Sub

  ''' <summary>
  ''' Loads the layout, opens the data file, opens the memo or PDF stream only when the layout has
  ''' such fields, then opens the index. A zero-length data file leaves ErroIdx at 16, which
  ''' OpenFile returns. On any failure CloseDB is attempted through CleanupAttempt, and the original
  ''' exception is rethrown with Throw.
  ''' </summary>
  Private Sub File(ByVal FiName As String)
    Try
      ' The layout is loaded by the stored table name; FiName is only kept in File_Name.
      LoadTableData(m_TableName)
      LockCount = 0
      If Not OpenDataFile(False) Then Throw New Exception("Error al abrir el archivo de datos")
      If UseMemo Then Memo = New Stream(MemoFileName, False)
      If UsePDF Then PDF = New Stream(PDFFileName, False)
      open_index()
      File_Name = FiName
      If DataFStream.Length = 0 Then ErroIdx = 16
    Catch ex As Exception
      Dim CleanupError As Exception = Nothing
      CleanupAttempt(New Action(AddressOf CloseDB), CleanupError)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Builds the in-memory schema from the table's layout bytes. With a table directory set, the
  ''' bytes come from the .nsa file there, and a trailing backslash is added when missing. Otherwise
  ''' TabData must already hold them, as the resource overload of OpenFile provides. A missing table
  ''' raises 50100 either way.
  ''' </summary>
  Private Sub LoadTableData(ByVal FiName As String)
    Dim NumFields As Integer, Offset As Integer
    Dim UsedKeys() As Boolean
    Dim FieldNo As Integer, KeyNo As Integer, Pos As Integer
    If m_TableDir > "" Then
      If Right(m_TableDir, 1) <> "\" Then
        m_TableDir &= "\"
      End If
      If Not IO.File.Exists(m_TableDir & FiName & ExtensionTablas) Then
        Err.Raise(50100, , "Error fatal: La tabla " & FiName & " no existe")
        Exit Sub
      End If
      TabData = IO.File.ReadAllBytes(m_TableDir & FiName & ExtensionTablas)
    End If
    If IsNothing(TabData) Then
      IsOpened = False
      Err.Raise(50100, , "Error fatal: La tabla " & FiName & " no existe")
    Else
      ' Header layout: version at offset 5, field count at offset 1, and a description from the 23
      ' bytes starting at offset 8.
      Version.SetVersion(0, CAS(TabData, 5))
      NumFields = CAS(TabData, 1)
      Offset = 0
      TP = NumFields
      ReDim c(NumFields)
      ReDim CC(NumFields)
      ReDim D(NumFields)
      ReDim E(NumFields)
      ReDim O(NumFields + 1)
      ReDim t(99)
      ReDim M_Fields(NumFields)
      ReDim M_IsIndex(NumFields)
      ReDim m_IsPrimaryIndex(NumFields)
      ReDim M_FieldEdited(NumFields)
      ReDim FieldNames(NumFields)
      ReDim UsedKeys(10)
      ' Key arrays allow key numbers 0 to 10 and up to 5 parts per key; a layout with more fails
      ' with an index error while parsing.
      ReDim C1(10, 5), C2(10, 5), C3(10, 5), m_IndexIsDate(10), index_size(10), index_offset(10), MAX_IDXS_PER_PAGE(10)
      Enlaces = New List(Of Enlace)
      Offset = 0
      m_TableDescripcion = Encod.GetString(TabData, 8, 23).Trim()
      Pos = 0
      ' Each field has a 33-byte descriptor at i*33+1, with its type code at +6, declared length
      ' at +4 and name at +7. Offsets O accumulate storage widths: widths 2, 4 and 8 give offsets
      ' 0, 2 and 6, REGLEN 14 and O(TP+1) 15.
      For i As Integer = 1 To NumFields
        Pos = i * 33 + 1
        D(i) = CAS(TabData, Pos + 6)
        E(i) = CAS(TabData, Pos + 4)
        ' Types 1, 2/4/6, 3/7/80-85 and 5 have fixed widths. Type 62 takes 4 bytes and turns on
        ' the memo file, types 74 and 75 take their declared length and turn on the PDF file, and
        ' all others use the declared length.
        Select Case D(i)
          Case 1
            CC(i) = 2
          Case 2, 4, 6
            CC(i) = 4
          Case 3, 7, 80 To 85
            CC(i) = 8
          Case 5
            CC(i) = 6
          Case 62
            CC(i) = 4
            UseMemo = True
          Case 75, 74
            CC(i) = E(i)
            UsePDF = True
          Case Else
            CC(i) = E(i)
        End Select
        c(i) = Space(CC(i))
        O(i) = Offset
        Offset += CC(i)
        ' t maps the number stored at +31 of a descriptor to that field's position; KField,
        ' KFieldB and key entries without a direct field number use it.
        t(CAS(TabData, Pos + 31)) = i
        FieldNames(i) = QuitarAcentos(Encod.GetString(TabData, Pos + 7, 23).Trim())
      Next
      FieldNames(0) = "Bookmark"
      O(NumFields + 1) = Offset + 1
      REGLEN = Offset
      ReDim KeyLen(10)
      ReDim CMCLAVEN(10)
      NuCla = 0
      ' Up to 30 entries of 33 bytes follow the fields at i*33, and parsing stops at the end of
      ' the layout bytes. An entry starting with byte 73 adds a part to a key, one starting with
      ' 69 adds a field pair to a link, and other entries are ignored.
      For i As Integer = TP + 1 To TP + 30
        Pos = i * 33
        If Not Pos < TabData.Length Then Exit Sub
        If TabData(Pos) = 73 Then
          FieldNo = CAS(TabData, Pos + 3)
          ' A key part names its field directly at +3, or, when that is 0, through t by the number
          ' at +32.
          If FieldNo = 0 Then FieldNo = t(CAS(TabData, Pos + 32))
          M_IsIndex(FieldNo) = True
          ' The key number is stored as an ASCII digit, so subtracting 48 gives its value.
          KeyNo = TabData(Pos + 1) - 48
          ' Only the first part seen for a key number records that key number in m_IsPrimaryIndex
          ' for its field.
          If Not UsedKeys(KeyNo) Then
            m_IsPrimaryIndex(FieldNo) = KeyNo
            UsedKeys(KeyNo) = True
          End If
          If D(FieldNo) = 5 Then m_IndexIsDate(KeyNo) = True
          CMCLAVEN(KeyNo) += 1
          ' C1 holds the part's field, C2 its 1-based start within the field and C3 its length,
          ' which GetOneKey passes to Mid.
          C1(KeyNo, CMCLAVEN(KeyNo)) = FieldNo
          C2(KeyNo, CMCLAVEN(KeyNo)) = CAS(TabData, Pos + 5)
          C3(KeyNo, CMCLAVEN(KeyNo)) = CAS(TabData, Pos + 7)
          If KeyNo > NuCla Then NuCla = KeyNo
          ' Each part adds its length C3 to the key length.
          KeyLen(KeyNo) += C3(KeyNo, CMCLAVEN(KeyNo))
        ElseIf TabData(Pos) = 69 Then
          Dim Found As Boolean = False
          ' Entries with the same link number merge into one Enlace, and later ones only add field
          ' pairs. The remote index, table code, table name (spaces turned into underscores) and
          ' Parent flag (byte 80 at +31) come from the first entry.
          Dim LinkNo As Integer = TabData(Pos + 1) - 48
          For Each Link As Enlace In Enlaces
            If Link.Number = LinkNo Then
              Link.LocalFields.Add(CAS(TabData, Pos + 3))
              Link.RemoteFields.Add(CAS(TabData, Pos + 5))
              Found = True
            End If
          Next
          If Not Found Then
            Dim NewLink As New Enlace
            NewLink.Number = LinkNo
            NewLink.LocalFields.Add(CAS(TabData, Pos + 3))
            NewLink.RemoteFields.Add(CAS(TabData, Pos + 5))
            NewLink.RemoteIndex = CAS(TabData, Pos + 7)
            NewLink.Table = Encod.GetString(TabData, Pos + 8, 5)
            NewLink.TableName = Encod.GetString(TabData, Pos + 16, 15).Trim().Replace(" ", "_")
            If TabData(Pos + 31) = 80 Then NewLink.Parent = True
            Enlaces.Add(NewLink)
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Reports the longest key length and the key count as "length/count". Keys of 10 and 14 bytes
  ''' with NuCla 2 give "14/2"; a layout with no keys gives "0/0".
  ''' </summary>
  Private Function GetClaveData() As String
    Dim MaxLength As Integer = 0
    Dim KeyLength As Integer, KeyNo As Integer, Part As Integer
    For KeyNo = 1 To NuCla
      KeyLength = 0
      For Part = 1 To CMCLAVEN(KeyNo)
        KeyLength += C3(KeyNo, Part)
      Next
      If KeyLength > MaxLength Then MaxLength = KeyLength
    Next
    Return CStr(MaxLength) & "/" & CStr(NuCla)
  End Function

  ''' <summary>
  ''' Concatenates, part by part, the Mid slice of each field at start C2 and length C3. Parts
  ''' (field 3, 1, 4) and (field 5, 2, 2), with "ABCDEF" and "XYZ" as field values, give "ABCDYZ".
  ''' </summary>
  Private Function GetOneKey() As String
    Dim Key As String = ""
    Dim Part As Integer
    For Part = 1 To CMCLAVEN(m_index)
      Key &= Mid(GetField(NREG, C1(m_index, Part), False), C2(m_index, Part), C3(m_index, Part))
    Next
    Return Key
  End Function

  ''' <summary>
  ''' With Confirm, empties the data, key and any memo and PDF files, closes the table, deletes the
  ''' key and data files, then disposes the readers, writers and lock stream; without Confirm
  ''' nothing happens. Truncating first means a file that cannot be deleted is left empty, which
  ''' tryDeleteFile accepts. Memo and PDF files are emptied but not deleted.
  ''' </summary>
  Public Sub KillDB(ByVal Confirm As Boolean)
    If Confirm Then
      DataFStream.SetLength(0)
      KeyFStream.SetLength(0)
      If UseMemo Then
        Memo.FStream.SetLength(0)
      End If
      If UsePDF Then
        PDF.FStream.SetLength(0)
      End If

      CloseDB()

      tryDeleteFile(KeyFileName)
      tryDeleteFile(DataFileName)

      If Not IsNothing(KeyBRead) Then
        KeyBRead.Close()
        KeyBRead.Dispose()
      End If
      If Not IsNothing(KeyBWrite) Then
        KeyBWrite.Close()
        KeyBWrite.Dispose()
      End If
      If Not IsNothing(DataBRead) Then
        DataBRead.Close()
        DataBRead.Dispose()
      End If
      If Not IsNothing(DataBWrite) Then
        DataBWrite.Close()
        DataBWrite.Dispose()
      End If

      LockFStream.Close()
      LockFStream.Dispose()
    End If
  End Sub
  ''' <summary>
  ''' When deletion throws, error 100 is raised only if the file still has content, so an emptied
  ''' file left behind by KillDB is tolerated.
  ''' </summary>
  Private Sub tryDeleteFile(ByVal Filename As String)
    Try
      If IO.File.Exists(Filename) Then
        IO.File.Delete(Filename)
      End If
    Catch ex As Exception
      Dim fi As New FileInfo(Filename)
      If fi.Length > 0 Then
        Err.Raise(100, , "Error eliminado base de datos " & ex.Message)
      End If
    End Try

  End Sub
  ''' <summary>
  ''' With a filter, reads Nregs from index 1 and skips deleted entries. ErroIdx becomes 15 when
  ''' every listed record is deleted, and 16 with NREG 0 when the list is empty. Without a filter,
  ''' it asks the current index for its first entry under the key-file lock.
  ''' </summary>
  Public Sub MoveFirst()
    Dim LockOn As Boolean = m_LockOn
    Try
      If m_FilterOn Then
        If UBound(Nregs, 1) > 0 Then
          FilterCount = 1
          NREG = Nregs(1)
          ErroIdx = 0
          Do While IsAnulado(NREG)
            FilterCount += 1
            If FilterCount <= Nregs.GetUpperBound(0) Then
              NREG = Nregs(FilterCount)
            Else
              ErroIdx = 15
            End If
            If ErroIdx = 15 Then
              Exit Do
            End If
          Loop
        Else
          FilterCount = 0
          NREG = 0
          ErroIdx = 16
        End If
      Else
        If Not IsOpened Then
          Err.Raise(50555, , "File is closed")
        End If
        LockKeyFile()
        ErroIdx = 0
        NREG = get_first(m_index)
        ' A new position ends the browse that a Delete or Update set to resume.
        MustRestorePosition = False
        ' The lock is released here only when the caller did not already hold it, so a caller's
        ' lock survives the call.
        If Not LockOn Then UnlockKeyFile()
        ' Any other nonzero code closes the table and raises 50000 plus the code, so code 7
        ' becomes error 50007.
        Select Case ErroIdx
          Case 0
          Case 15, 16 ' Significa que está vacío
          Case Else
            CloseDB()
            Err.Raise(50000 + ErroIdx, , "Error Indexados " & ErroIdx)
        End Select
      End If
    Finally
      ' If an exception strikes between LockKeyFile and the unlock above, a lock taken by this
      ' call is still released here.
      If Not LockOn Then If m_LockOn Then UnlockKeyFile()
    End Try
  End Sub

  ''' <summary>
  ''' Looks for the layout among the assembly's embedded resources. The name is the upper-cased file
  ''' name minus its last six characters plus ".NSA", so "C:\DATA\PLANC01.NSD" looks for
  ''' "PLANC.NSA". Up to 20000 bytes of each matching resource are read, and the last match wins.
  ''' The bytes are used only while no table directory is set, and the method returns 1 whatever the
  ''' inner OpenFile returns.
  ''' </summary>
  Public Function OpenFile(ByVal FileName As String, ByVal Assembly As Assembly) As Integer
    Dim TableFile As String = FileName.Substring(FileName.LastIndexOf("\") + 1).ToUpper()
    TableFile = TableFile.Substring(0, TableFile.Length - 6) & ".NSA"
    AssemblyCodeBase = Assembly.CodeBase
    Dim ResourceNames As String() = Assembly.GetManifestResourceNames()
    For Each ResourceName As String In ResourceNames
      If ResourceName.ToUpper().Contains(TableFile) Then
        Using Reader As New BinaryReader(Assembly.GetManifestResourceStream(ResourceName))
          TabData = Reader.ReadBytes(20000)
        End Using
      End If
    Next
    OpenFile(FileName, "")
    Return 1
  End Function

  ''' <summary>
  ''' Returns 52 without opening anything unless the name ends in .NSD; otherwise it returns
  ''' ErroIdx, which is 16 for an empty data file. A table that is already open is closed first.
  ''' </summary>
  Public Function OpenFile(ByVal FileName As String, Optional ByVal TableDirectory As String = "") As Integer
    If Not FileName.ToUpper().EndsWith(".NSD") Then Return 52
    ' Callers spell a table's name in either case; on a case-sensitive disk one spelling finds
    ' the same files: the name in capitals ("PLANC01.NSD", "PLANC01.nsc").
    Dim NameStart As Integer = FileName.LastIndexOfAny({"\"c, "/"c}) + 1
    FileName = FileName.Substring(0, NameStart) & FileName.Substring(NameStart).ToUpper()
    ' Doubled backslashes collapse to one, except at the start of a UNC path.
    If Not FileName.StartsWith("\\") Then FileName = FileName.Replace("\\", "\")
    If Not IsNothing(TableDirectory) Then
      If Not TableDirectory.StartsWith("\\") Then TableDirectory = TableDirectory.Replace("\\", "\")
    End If
    ' Field text is read and written as Windows-1252.
    Encod = Encoding.GetEncoding(1252)
    If IsOpened Then
      CloseDB()
    Else
      IsOpened = True
    End If
    ' PageData is refilled with ten entries that all refer to the single 1024-byte array Page.
    PageData.Clear()
    Dim Page(1023) As Byte
    Dim BaseName As String
    For i As Integer = 1 To 10
      PageData.Add(Page)
    Next
    m_FilterOn = False
    ' The table name is the five characters after the last backslash, such as "PLANC" for
    ' "PLANC01.NSD"; the sibling files share the data file's path minus its extension.
    m_TableName = FileName.Substring(FileName.LastIndexOf("\") + 1, 5)
    BaseName = FileName.Substring(0, FileName.Length - 4)
    KeyFileName = BaseName & ".nsc"
    DataFileName = FileName
    MemoFileName = BaseName & ".nsw"
    PDFFileName = BaseName & ".nsy"
    LockFileName = BaseName & ".lock"
    ' An empty directory keeps any m_TableDir set earlier.
    If TableDirectory <> "" Then m_TableDir = TableDirectory
    File(m_TableName)
    Return ErroIdx
  End Function

  ''' <summary>
  ''' Returns the text MissingKeys collects in SBX over keys 1 to NuCla; with no keys it is empty.
  ''' </summary>
  Public Function CheckKeys() As String
    SBX = New System.Text.StringBuilder
    For KeyNo As Integer = 1 To NuCla
      MissingKeys(KeyNo, -1, True)
    Next
    Return SBX.ToString()
  End Function

  ''' <summary>
  ''' With a filter, steps through Nregs and, when CheckDeleted is set, skips deleted entries, with
  ''' ErroIdx 15 at the end. Without a filter it works under the key-file lock. That lock is
  ''' released afterwards only if neither IsLocked nor the caller's m_LockOn held it before.
  ''' </summary>
  Public Sub MoveNext(Optional ByVal CheckDeleted As Boolean = True)
    Dim LockOn As Boolean = m_LockOn
    Try
      If m_FilterOn Then
        If FilterCount < UBound(Nregs, 1) Then
          FilterCount += 1
          NREG = Nregs(FilterCount)
          If CheckDeleted Then
            Do While IsAnulado(NREG)
              FilterCount += 1
              If FilterCount > UBound(Nregs, 1) Then
                ErroIdx = 15
                Exit Do
              End If
              NREG = Nregs(FilterCount)
            Loop
          End If
        Else
          ErroIdx = 15
        End If
      Else
        Dim WasLocked As Boolean = CBool(IIf(IsLocked, True, False))
        If Not WasLocked Then LockKeyFile()
        ' After a Delete or Update saved a position, browsing resumes at the first entry after the
        ' saved index, key and record number. This path skips no deleted records.
        If MustRestorePosition Then
          NREG = search_next_after(SavePosition.Index, Encod.GetBytes(SavePosition.Key), SavePosition.Nreg)
          MustRestorePosition = False
        Else
          ' ErroIdx 13 left by the previous call makes the walk restart at the index's first
          ' entry.
          If ErroIdx = 13 Then
            NREG = get_first(m_index)
          Else
            NREG = get_next(Nothing, Nothing)
          End If
          ' Deleted records are passed over until ErroIdx becomes 15.
          Do While IsAnulado(NREG)
            NREG = get_next(Nothing, Nothing)
            If ErroIdx = 15 Then
              Exit Do
            End If
          Loop
        End If
        If Not WasLocked AndAlso Not LockOn Then UnlockKeyFile()
      End If
    Finally
      If Not LockOn Then If m_LockOn Then UnlockKeyFile()
    End Try
  End Sub

  ''' <summary>
  ''' Outside edit mode, reads the current record: memo bytes for type 62, image bytes for types 74
  ''' and 75, otherwise raw fixed-width bytes, and Nothing when there is no current record. During
  ''' Edit or AddNew it returns the buffered value, which stays Nothing until set.
  ''' </summary>
  Public Property FieldsB(ByVal FieldNo As Integer, Optional ByVal Offset As Integer = 0) As Byte()
    Get
      Dim NoData As Byte() = Nothing
      If M_EditMode = MEditMode.adEditNone Then
        If NREG = 0 Then Return NoData
        Select Case D(FieldNo)
          Case 62
            Return GetMemoB(NREG, FieldNo, True)
          Case 74, 75
            Return GetImagenB(NREG, FieldNo)
          Case Else
            Return GetBinaryData(NREG, FieldNo)
        End Select
      End If
      ' The buffer is filled lazily with TP+1 Nothing slots, so field numbers index it directly.
      If M_FieldsB.Count < 1 Then
        For i As Integer = 0 To TP
          M_FieldsB.Add(NoData)
        Next
      End If
      Return M_FieldsB(FieldNo)
    End Get
    Set(ByVal Value As Byte())
      ' Field 0 is the bookmark and is silently ignored; other numbers outside 1 to TP raise
      ' 50202.
      If FieldNo = 0 Then Exit Property
      If FieldNo < 1 Or FieldNo > TP Then
        Err.Raise(50202, , "El campo " & CStr(FieldNo) & " de la clave " & CStr(FieldNo) & " está fuera de rango")
      Else
        If M_FieldsB.Count < 1 Then
          Dim NoData As Byte() = Nothing
          For i As Integer = 0 To TP
            M_FieldsB.Add(NoData)
          Next
        End If
        Select Case M_EditMode
          Case MEditMode.adEditInProgress
            If NREG = 0 Then
              Err.Raise(50201, , "No hay un registro activo para editar")
            Else
              M_FieldsB(FieldNo) = Value
              M_FieldEdited(FieldNo) = True
              ' Each set appends the field number, so setting one field twice lists it twice.
              M_EditedBFields.Add(FieldNo)
            End If
          Case MEditMode.adEditAdd
            M_FieldsB(FieldNo) = Value
          Case Else
            Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
        End Select
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reaches a field through t by the number its layout descriptor carries, plus Offset: if t(12)
  ''' is 3, KFieldB(12, 2) reaches field 5.
  ''' </summary>
  Public Property KFieldB(ByVal FieldNo As Integer, Optional ByVal Offset As Integer = 0) As Byte()
    Get
      Return FieldsB(t(FieldNo) + Offset, Offset)
    End Get
    Set(ByVal value As Byte())
      FieldsB(t(FieldNo) + Offset, Offset) = value
    End Set
  End Property

  ''' <summary>
  ''' Uses the same mapping as KFieldB, through Fields. A number that maps to 0 raises 50234, which
  ''' happens when no descriptor carried that number and Offset is 0.
  ''' </summary>
  Public Property KField(ByVal FieldNo As Integer, Optional ByVal Offset As Integer = 0) As String
    Get
      If t(FieldNo) + Offset = 0 Then Err.Raise(50234, , TableName & " KField(" & CStr(FieldNo) & ") no existe")
      Return Fields(t(FieldNo) + Offset)
    End Get
    Set(ByVal Value As String)
      If t(FieldNo) + Offset = 0 Then Err.Raise(50234, , TableName & " KField(" & CStr(FieldNo) & ") no existe")
      Fields(t(FieldNo) + Offset) = Value
    End Set
  End Property

  ''' <summary>
  ''' Reads one field as text straight from the data file. A closed table gives "", and a record
  ''' GetNPos cannot place (-1) gives spaces of the field's width.
  ''' </summary>
  Private Function GetStringData(ByVal NNreg As Integer, ByVal Field As Integer) As String
    Dim Result As String
    Dim LockRetry As New LockRetryState(DataFileName, "NSD", "GetStringData", AddressOf HeldLocks)
    If Not IsOpened Then
      Result = ""
    Else
      Dim Pos As Long = GetNPos(NNreg, Field)
      If Pos = -1 Then
        Result = Space(CC(Field))
      Else
        LockCount = 0
        ' Any read error goes to LockRetry.Retry and the read runs again; the loop exits only
        ' after a successful read, so ending it on lasting failure is left to Retry.
        Do
          Try
            DataBRead.BaseStream.Seek(Pos, SeekOrigin.Begin)
            Result = Encod.GetString(DataBRead.ReadBytes(CC(Field)))
          Catch ex As Exception
            LockRetry.Retry(ex)
            Continue Do
          End Try
          Exit Do
        Loop
      End If
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Returns a field's bytes from a cached copy of the whole record. Record 0 gives zeros of the
  ''' field's width, and a closed table gives a single zero byte.
  ''' </summary>
  Private Function GetBinaryData(ByVal NNreg As Integer, ByVal Field As Integer) As Byte()
    Dim LockRetry As New LockRetryState(DataFileName, "NSD", "GetBinaryData", AddressOf HeldLocks)
    Dim Result As Byte()
    If NNreg = 0 Then
      Dim Blank(CC(Field) - 1) As Byte
      Return Blank
    Else
      If Not IsOpened Then Return New Byte(0) {}
      ' The whole REGLEN-byte record is read into DataCached, and NRegA is set only after the read
      ' succeeds, so further fields of that record come from memory.
      If Not NRegA = NNreg Then
        Dim Pos As Long = GetNPos(NNreg, 0)
        If Pos = -1 Then Return New Byte(CC(Field) - 1) {}
        LockCount = 0
        Do
          Try
            DataBRead.BaseStream.Seek(Pos, SeekOrigin.Begin)
            DataCached = DataBRead.ReadBytes(REGLEN)
            NRegA = NNreg
          Catch ex As Exception
            LockRetry.Retry(ex)
            Continue Do
          End Try
          Exit Do
        Loop
      End If
      ReDim Result(CC(Field) - 1)
      ' A record shorter than the field's end yields zeros: with O 6 and width 8, a 10-byte record
      ' gives 14 > 10 and the blank result.
      If O(Field) + Result.Length > DataCached.Length Then
        Return Result
      Else
        Array.Copy(DataCached, O(Field), Result, 0, CC(Field))
        Return Result
      End If
    End If
  End Function

  ''' <summary>
  ''' Reads only the field's own bytes at the position from GetNPos, bypassing the record cache. Its
  ''' blank results match GetBinaryData's, and its retry loop matches GetStringData's.
  ''' </summary>
  Private Function GetBinaryDataOld(ByVal NNreg As Integer, ByVal Field As Integer) As Byte()
    Dim Result As Byte()
    Dim LockRetry As New LockRetryState(DataFileName, "NSD", "GetBinaryDataOld", AddressOf HeldLocks)
    Dim Pos As Long
    If Not IsOpened Then
      Dim Blank(0) As Byte
      Result = Blank
    Else
      Pos = GetNPos(NNreg, Field)
      If Pos = -1 Then
        Dim Blank(CC(Field) - 1) As Byte
        Result = Blank
      Else
        LockCount = 0
        Do
          Try
            DataBRead.BaseStream.Seek(Pos, SeekOrigin.Begin)
            Result = DataBRead.ReadBytes(CC(Field))
          Catch ex As Exception
            LockRetry.Retry(ex)
            Continue Do
          End Try
          Exit Do
        Loop
      End If
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Converts in the machine's byte order; BitConverter throws when the field is narrower than 2
  ''' bytes here, 4 for GetInteger and GetLongInteger, or 8 for GetLong and GetDouble.
  ''' </summary>
  Private Function GetShort(ByVal NNreg As Integer, ByVal Field As Integer) As Short
    Return BitConverter.ToInt16(GetBinaryData(NNreg, Field), 0)
  End Function

  Private Function GetInteger(ByVal NNreg As Integer, ByVal Field As Integer) As Integer
    Return BitConverter.ToInt32(GetBinaryData(NNreg, Field), 0)
  End Function

  ''' <summary>
  ''' Reads 4 bytes as unsigned: a stored -1 becomes 4294967295 by adding 2^32.
  ''' </summary>
  Private Function GetLongInteger(ByVal NNreg As Integer, ByVal Field As Integer) As Long
    Dim Value As Integer = BitConverter.ToInt32(GetBinaryData(NNreg, Field), 0)
    If Value < 0 Then Return Value + 4294967296L Else Return Value
  End Function

  Private Function GetLong(ByVal NNreg As Integer, ByVal Field As Integer) As Long
    Return BitConverter.ToInt64(GetBinaryData(NNreg, Field), 0)
  End Function

  ''' <summary>
  ''' Rounds through RoundF for the field, then returns the magnitude when Absolute is set.
  ''' </summary>
  Private Function GetDouble(ByVal NNreg As Integer, ByVal Field As Integer) As Double
    Dim Value As Double = BitConverter.ToDouble(GetBinaryData(NNreg, Field), 0)
    Value = RoundF(Value, Field)
    If Absolute Then Return Math.Abs(Value) Else Return Value
  End Function

End Class
