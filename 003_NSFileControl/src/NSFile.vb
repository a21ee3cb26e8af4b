' Keeps the state of a fixed-length record file opened under file number FI, in which record n
' starts at byte (n-1)*REGLEN+1, along with per-field type codes, lengths and widths and a list of
' record numbers picked by a filter. BookMark moves the current record NREG, either directly or
' through the filter list. It clears NREG when the position lies past the end of the file or the
' record begins with the ANULADO marker. Filter text is split into parenthesised groups by
' Doparens and into field, operator code and value by FilterGetCondition, and CompareNNREGS merges
' the groups' record lists. Sum totals one field over the filtered records, reading each value
' according to its type code.
Partial Public Class NSFile

    Private NL As Integer

    Private KeysPerLevel() As Integer

    Private PagePos() As Integer

    Private FirstKey() As String

    Private LastKey() As String

    Private IsOpened As Boolean

    ''' <summary>
    ''' File number passed to LOF and FileGet for the data file.
    ''' </summary>
    Private FI As Integer

    Private FieldNames() As String

    Private Const MaxFiles As Integer = 1

    ''' <summary>
    ''' Record length in bytes; every record offset and the record count in CompareNNREGS are
    ''' derived from it.
    ''' </summary>
    Private REGLEN As Integer

    Private File_Name As String

    ''' <summary>
    ''' Record numbers selected by the filter, read from index 1 upward; FilterCount is the current
    ''' position in it.
    ''' </summary>
    Private Nregs() As Integer

    Private c() As String

    Private CC() As Integer

    ''' <summary>
    ''' Per-field type codes. 1 is read as Short, 2 and 6 as Single, 4 as Integer, 3, 7 and 80 to 85
    ''' as Double, 5 goes through CorFecha, and anything else is text.
    ''' </summary>
    Private D() As Integer

    ''' <summary>
    ''' Per-field lengths, exposed through the default FieldLength property.
    ''' </summary>
    Private E() As Integer

    Private O() As Integer

    Private t() As Integer

    Private TP As Integer

    Private M_EditMode As [Global].MEditMode

    Private M_Fields() As String

    Private M_FieldEdited() As Boolean

    Private M_IsIndex() As Boolean

    Private FilterCount As Integer

    Private FilterCount1 As Integer

    Private FilterCount2 As Integer

    Private m_FilterOn As Boolean

    Private Const ClNum As Integer = 10

    Private Const CAT As Integer = 5

    Private NuCla As Integer

    Private CMCLAVEN() As Integer

    Private m_StartPos As Integer

    Private m_MaxRegs As Integer

    ''' <summary>
    ''' Status of the last operation. 13 reports Bof, 15 reports Eof, and 16 reports both.
    ''' </summary>
    Private Erro As Integer

    ''' <summary>
    ''' Current record number, 1-based; 0 means there is no valid current record.
    ''' </summary>
    Private NREG As Integer

    Private text As String

    Private Comun As String

    Private Direc As String

    Private m_TableDir As String

    Private Const Sdate As String = "/"

    Private ExtensionDatos As String

    Private ExtensionClaves As String

    Private ExtensionTablas As String

    Private m_TableName As String

    Private m_TableDescripcion As String

    Private LockIt As Integer

    ''' <summary>
    ''' When set, an "=" comparison on a numeric field becomes condition 8 in FilterGetCondition.
    ''' </summary>
    Private Absolute As Boolean

    Private KeyLen() As Integer

    Private SavePosition As String

    Private MustRestorePosition As Boolean

    Private m_IsPrimaryIndex() As Integer

    Private HasBeenOpened As Boolean

    Private Const FOF_NOCONFIRMATION As Integer = &H10
    Private Const FO_DELETE As Integer = &H3
    Private Const FOF_ALLOWUNDO As Integer = &H40

    Public Event Progress As ProgressEventHandler

    Private ErroIdx As Integer

    Private Key_File As Integer

    Private IdxErr As Integer

    Private IdxData As String

    Private NextPagePos As Integer

    Private InMemory As Boolean

    Private IdxFile As String

    Private bottom_node As Integer

    Private KEY_SIZE As Integer

    Private idx_file_name As String

    Private finum As Integer

    Private DelNregCounter As Integer

    Private Const PageSize As Integer = 1024

    Private mh As Main_header

    Private ih As index_header

    Private CheckBottomRec As Boolean

    Private IdxTableDir As String

    Public Property BookMark() As Integer
        Get
            ' With a filter on, the bookmark is the record number at the filter cursor, not NREG.
            If m_FilterOn = True Then
                Return Me.Nregs(Me.FilterCount)
            Else
                Return NREG
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Searches the filter list for the value. If it is not there, FilterCount stays put
            ' and NREG falls back to the record already under the cursor.
            If m_FilterOn = True Then
                Dim i As Integer
                For i = 1 To UBound(Me.Nregs, 1)
                    If Me.Nregs(i) = Value Then
                        Me.FilterCount = i
                        Exit For
                    End If
                Next
                Me.NREG = Me.Nregs(Me.FilterCount)
            Else
                Me.NREG = Value
            End If
            If Me.NREG > 0 Then
                ' For example, NREG 3 with REGLEN 100 gives byte 201, the first byte of the third
                ' record.
                Dim position As Integer = ((Me.NREG - 1) * Me.REGLEN) + 1
                ' A record starting past the end of the file cannot exist, so the bookmark is
                ' cleared instead of reading beyond LOF.
                If position > LOF(Me.FI) Then
                    Me.NREG = 0
                    Exit Property
                End If
                ' The buffer is 7 characters long, so FileGet reads exactly the length of the
                ' ANULADO marker.
                Dim Control As String = New String(Chr(0), 7)
                FileGet(Me.FI, Control, position)
                If Control = "ANULADO" Then
                    Me.NREG = 0
                End If
            End If
        End Set
    End Property

    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" ( _
        ByVal lpszPath As String, _
        ByVal lpPrefixString As String, _
        ByVal wUnique As Integer, _
        ByVal lpTempFileName As String) As Integer

    Private Declare Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationA" ( _
        ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    Default Public ReadOnly Property FieldLength(ByVal Number As Integer) As Integer
        Get
            Return E(Number)
        End Get
    End Property

    Public ReadOnly Property RecordLength() As Integer
        Get
            Return REGLEN
        End Get
    End Property

    Public Property FieldType(ByVal Number As Integer) As Integer
        Get
            Return D(Number)
        End Get
        Set(ByVal Value As Integer)
            D(Number) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 unless a filter is active, because only the filtered list is summed.
    ''' </summary>
    Public Function Sum(ByVal NField As String) As Double
        Dim Total As Double
        If m_FilterOn Then
            Dim FieldNo As Integer = GetFieldNo(NField)
            Total = Sum(FieldNo)
        End If
        Return Total
    End Function

    Public Function Sum(ByVal FieldNo As Integer) As Double
        Dim Total As Double
        If m_FilterOn Then
            Dim RecNo As Integer
            Dim i As Integer
            ' Index 0 of Nregs is skipped; only entries 1 to UBound are totalled.
            For i = 1 To UBound(Nregs, 1)
                RecNo = Nregs(i)
                Select Case D(FieldNo)
                    Case 1
                        Total += GetShort(RecNo, FieldNo)
                    Case 2, 6
                        Total += GetSingle(RecNo, FieldNo)
                    Case 4
                        Total += GetInteger(RecNo, FieldNo)
                    Case 3, 7, 80 To 85
                        Total += GetDouble(RecNo, FieldNo)
                    ' Fields of other types are read as text, and Val turns non-numeric text into
                    ' 0.
                    Case Else
                        Total += Val(GetField(RecNo, FieldNo, False))
                End Select
            Next
        End If
        Return Total
    End Function

    Public ReadOnly Property GetKeyField(ByVal Key As Integer) As Integer
        Get
            Return t(Key)
        End Get
    End Property

    ''' <summary>
    ''' Converts a key typed as text into the binary form stored for that field type, using the same
    ''' type mapping as Sum. Text types are returned unchanged, and the CShort/CSng/CDbl/CInt
    ''' conversions fail on text that does not convert.
    ''' </summary>
    Private Function CorrectType(ByVal KeyField As Integer, ByVal KeyValue As String) As String
        Select Case D(KeyField)
            Case 1
                Return CVDMKD.MKI(CShort(KeyValue))
            Case 2, 6
                Return CVDMKD.MKS(CSng(KeyValue))
            Case 3, 7, 80 To 85
                Return CVDMKD.MKD(CDbl(KeyValue))
            Case 4
                Return CVDMKD.MKL(CInt(KeyValue))
            Case Else
                Return KeyValue
        End Select
    End Function

    ''' <summary>
    ''' Evaluates a filter made of parenthesised groups joined by connector words, where the three
    ''' characters after each ")" select the condition for the next merge. Each group's records come
    ''' from FilterProcess and are merged into the running list through CompareNNREGS.
    ''' </summary>
    Private Function Doparens(ByVal Parametros As String) As ArrayList
        Dim NNREGS As New ArrayList
        Dim Filtro As String = ""
        Dim Condition As Integer = 0
        Parametros = Trim(Parametros)
        Dim OpenPos As Integer
        Dim ClosePos As Integer
        If Left(Parametros, 1) = "(" Then
            Parametros = Trim(Mid(Parametros, 2))
        Else
            ' Text before the first "(" is a leading comparison followed by a connector word. Its
            ' last three characters give the condition, and the text before its last space is the
            ' comparison itself.
            Filtro = Trim(Left(Parametros, InStr(Parametros, "(") - 1))
            Condition = VariosIdx.GetCondition(Right(Filtro, 3))
            Filtro = Trim(Left(Filtro, InStrRev(Filtro, " ")))
            NNREGS = FilterProcess(Filtro, NNREGS, 0)
            Parametros = Mid(Parametros, InStr(Parametros, "(") + 1)
        End If
        ClosePos = InStr(Parametros, ")")
        Do While ClosePos > 0
            Filtro = Mid(Parametros, 1, ClosePos - 1)
            Dim NNREGS2 As New ArrayList
            NNREGS2 = FilterProcess(Filtro, NNREGS2, 0)
            ' When the text starts with "(", Condition is 0 and NNREGS is empty, so the first
            ' merge keeps each record that appears once in the group, which is the group's own
            ' list.
            NNREGS = CompareNNREGS(NNREGS, NNREGS2, Condition)
            Parametros = Trim(Mid(Parametros, ClosePos + 1))
            If Parametros = "" Then
                Exit Do
            End If
            Condition = VariosIdx.GetCondition(Left(Parametros, 3))
            OpenPos = InStr(Parametros, "(")
            If OpenPos > 0 Then
                Parametros = Trim(Mid(Parametros, OpenPos + 1))
                ClosePos = InStr(Parametros, ")")
                ' A group opened without a matching ")" raises error 50232 rather than being read
                ' to the end of the string.
                If ClosePos = 0 Then Err.Raise(50232, , "Error en filtro: " & Parametros)
            Else
                Exit Do
            End If
        Loop
        If Len(Trim(Parametros)) > 0 Then
            ' A trailing comparison with no parentheses is applied after the first space, which
            ' skips the connector word, and it is combined with the accumulated list under the
            ' last condition.
            Return FilterProcess(Trim(Mid(Parametros, InStr(Parametros, " ") + 1)), NNREGS, Condition)
        Else
            Return NNREGS
        End If
    End Function

    ''' <summary>
    ''' Counts how often each record number appears across both lists, in an array sized to the
    ''' record count. Condition 1 keeps numbers seen twice, condition 0 keeps numbers seen exactly
    ''' once, and any other condition yields an empty list. Results come out in ascending order.
    ''' </summary>
    Private Function CompareNNREGS(ByVal NNREGS1 As ArrayList, ByVal NNREGS2 As ArrayList, ByVal Condition As Integer) As ArrayList
        Dim Result As New ArrayList
        ' CInt rounds, so a 1000-byte file with REGLEN 100 gives MaxReg 10 and the slots 0 to 10.
        Dim MaxReg As Integer = CInt(LOF(FI) / REGLEN)
        Dim Counts(MaxReg) As Integer
        Dim Reg As Integer
        For Each Item As Object In NNREGS1
            Reg = CInt(Item)
            Counts(Reg) += 1
        Next
        For Each Item As Object In NNREGS2
            Counts(CInt(Item)) += 1
        Next
        Select Case Condition
            Case 1
                For i As Integer = 0 To MaxReg
                    If Counts(i) = 2 Then Result.Add(i)
                Next
            Case 0
                For i As Integer = 0 To MaxReg
                    If Counts(i) = 1 Then Result.Add(i)
                Next
        End Select
        Return Result
    End Function

    Public ReadOnly Property Bof() As Boolean
        Get
            Dim Result As Boolean
            If Erro = 13 Or Erro = 16 Then Result = True
            Return Result
        End Get
    End Property

    Public ReadOnly Property Eof() As Boolean
        Get
            Dim Result As Boolean
            If Erro = 15 Or Erro = 16 Then Result = True
            Return Result
        End Get
    End Property

    Public ReadOnly Property LastError() As Integer
        Get
            Return Erro
        End Get
    End Property

    Public Property Index() As Integer
        Get
            Return m_index
        End Get
        Set(ByVal Value As Integer)
            m_index = Value
        End Set
    End Property

    ''' <summary>
    ''' Splits one comparison into a field number, an operator code and a value. If no operator is
    ''' found, the ByRef outputs stay as the caller passed them.
    ''' </summary>
    Private Sub FilterGetCondition(ByVal Parametros As String, ByRef KeyField As Integer, ByRef Condition As Integer, ByRef KeyValue As String)
        Dim Pos As Integer
        Dim OldValue As String
        If InStr(Parametros, "LIKE") > 0 Then
            Condition = 6
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "LIKE") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "LIKE") + 4)))
        ElseIf InStr(Parametros, "=>") > 0 Or InStr(Parametros, ">=") > 0 Then
            Condition = 1
            Pos = VariosIdx.FirstPos(Parametros, "=", ">")
            ' For two-character operators, the field name is taken up to two characters before Pos
            ' and the value from two characters after it.
            KeyField = GetFieldNo(Trim(Left(Parametros, Pos - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, Pos + 2)))
        ElseIf InStr(Parametros, "=<") > 0 Or InStr(Parametros, "<=") > 0 Then
            Condition = 2
            Pos = VariosIdx.FirstPos(Parametros, "=", "<")
            KeyField = GetFieldNo(Trim(Left(Parametros, Pos - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, Pos + 2)))
        ElseIf InStr(Parametros, "=") > 0 Then
            Condition = 3
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "=") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "=") + 1)))
            If InStr(Parametros, "*") > 0 Then
                ' A "*" at the end of the value or right after "=" turns equality into the pattern
                ' condition 6.
                If Right(Parametros, 1) = "*" Or InStr(Parametros, "=*") > 0 Or InStr(Parametros, "= *") > 0 Then Condition = 6
            ElseIf Absolute Then
                Select Case D(KeyField)
                    Case 1, 2, 3, 4, 6, 80 To 85
                        If Absolute Then Condition = 8
                End Select
            End If
        ElseIf InStr(Parametros, "<>") > 0 Or InStr(Parametros, "><") > 0 Then
            Condition = 7
            Pos = VariosIdx.FirstPos(Parametros, ">", "<")
            KeyField = GetFieldNo(Trim(Left(Parametros, Pos - 2)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, Pos + 2)))
        ElseIf InStr(Parametros, ">") > 0 Then
            Condition = 4
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, ">") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, ">") + 1)))
        ElseIf InStr(Parametros, "<") > 0 Then
            Condition = 5
            KeyField = GetFieldNo(Trim(Left(Parametros, InStr(Parametros, "<") - 1)))
            KeyValue = VariosIdx.CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "<") + 1)))
        End If
        ' KeyField -1 skips the type-based adjustment of the value.
        If KeyField <> -1 Then
            Select Case D(KeyField)
                Case 1, 2, 3, 4, 6, 80 To 85
                Case 5
                    KeyValue = CorFecha(KeyValue)
                Case 65, 62
                Case Else
                    ' Text keys are padded or cut to the field width CC so they compare like
                    ' stored fixed-width text. With CC 10, "ABC" becomes "ABC" followed by seven
                    ' spaces. Field 0 and pattern comparisons keep their raw value.
                    If KeyField <> 0 And Not (Condition = 6) Then
                        OldValue = KeyValue
                        KeyValue = Space(CC(KeyField))
                        KeyValue = LSet(OldValue, Len(KeyValue))
                    End If
            End Select
        End If
    End Sub

End Class
