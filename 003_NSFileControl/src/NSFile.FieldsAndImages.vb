' Keeps a table's records in a fixed-length binary file of REGLEN bytes per record, and images in
' a side ".nsy" file that a 12-byte field in the record points to. The navigation and edit members
' move NREG through either the filter list Nregs or through requests built in `text` and passed to
' Fabsp, whose result is read from Erro. Field values are read from disk in the edit mode
' adEditNone and from the M_Fields buffer otherwise. Key maintenance first reads the old key
' values into c with GetJustKeys and then compares them with the new values.
Imports System.Threading

Partial Public Class NSFile

    ''' <summary>
    ''' Read by ChangeKey, GetInsKeys and GetJustKeys as the field number of part k of key iii; C2
    ''' holds the start column and C3 the length of the slice taken from that field.
    ''' </summary>
    Private C1(ClNum, 5) As Integer

    Private C2(ClNum, 5) As Integer

    Private C3(ClNum, 5) As Integer

    ''' <summary>
    ''' Sent as the second element of the "L\" request in MoveLast.
    ''' </summary>
    Private m_index As Integer = 1

    Private index_size(10) As Integer

    Private index_offset(10) As Integer

    Private page_data(10) As String

    Private MAX_IDXS_PER_PAGE(10) As Integer
    ' POINTER KEY PARA CADA INDICE

    Private KeyOffsets(10) As Integer

    Private node_pointer(10) As Integer

    Private node_records(10) As Integer

    ''' <summary>
    ''' Delete takes its own BookMark parameter, so this property plays no part there.
    ''' </summary>
    Public Property BookMark As Integer


    Private Sub PutImage(ByVal xNreg As Integer,
                         ByVal Campo As Integer,
                         ByVal Texto As String)

        Dim Largo As Integer,
            FF As Integer,
            Offset As Double,
            i As Integer

        ' --------------------------------------------------------------
        ' ESTA FUNCION GRABA UNA IMAGEN EN EL CAMPO QUE SE QUIERA
        ' EL FORMATO EN QUE ENTREGA DISCO ES DE 12 BYTES INCLUYENDO
        ' 8 DE OFFSET AL PUNTERO DE LA IMAGEN Y 4 DE LARGO, NUMERICO
        ' --------------------------------------------------------------
        On Error GoTo sin

        ' The length is stored with the offset so that readers and UpdateImage know how many bytes
        ' belong to this image.
        Largo = Len(Texto)

        FF = FreeFile()

        FileOpen(FF, Direc & m_TableName & Comun & ".nsy", OpenMode.Binary, OpenAccess.Write, OpenShare.LockWrite)
        ' Images are always appended: with an existing .nsy of 500 bytes, Offset becomes 501, the
        ' 1-based position just past the end.
        Offset = LOF(FF) + 1
        Seek(FF, Offset)
        FilePut(FF, Texto)
        FileClose(FF)

        ' The pointer field is written only after the bytes are on disk, so a failed write leaves
        ' the old pointer in place.
        PutField(xNreg, Campo, MKD(Offset) & MKL(Largo))
        Exit Sub
' Retries the failing statement without limit, sleeping ClNum - i milliseconds so that later
' retries wait less, then ClNum once i reaches ClNum; every 2000 failures a message box is shown
' before the next retry.
sin:
        i = i + 1
        If i Mod 2000 = 0 Then
            MsgBox(Err.Description & vbCrLf & "PutImage", MsgBoxStyle.Exclamation)
            Resume
        End If
        If i < ClNum Then
            Thread.Sleep(ClNum - i)
        Else
            Thread.Sleep(ClNum)
        End If
        Resume
    End Sub


    Private Sub UpdateImage(ByVal xNreg As Integer,
                            ByVal Campo As Integer,
                            ByVal Texto As String)

        Dim Dato As String,
            Largo As Integer,
            FF As Integer,
            Offset As Double,
            LoGraba As Boolean,
            i As Integer

        '--------------------------------------------------------------
        ' ESTA FUNCION GRABA UNA IMAGEN TOTALMENTE EN EL CAMPO CUANDO
        ' YA EXISTE UNO
        ' FORMATO DE ENTREGA EN DISCO ASUMIDO: 12 BYTES INCLUYENDO 8 PARA
        ' OFFSET AL COMIENZO DE LA IMAGEN Y 4 PARA EL LARGO DE LA MISMA
        '--------------------------------------------------------------
        On Error GoTo sin
        ' Reads the current 12-byte pointer so that the old image can be reused in place or
        ' blanked.
        Dato = GetField(xNreg, Campo, False)

        Offset = CVD(Left(Dato, 8))
        Largo = CVL(Mid(Dato, 9, 4))

        ' A zero length means no image exists yet, so the new one is appended.
        If Largo = 0 Then
            LoGraba = False
        Else
            ' An old slot of 300 bytes takes a new image of 200 in place (LoGraba True); a new
            ' image of 400 gets the old 300 bytes zero-filled by DeleteImage and is appended at
            ' the end instead.
            If Largo < Len(Texto) Then
                DeleteImage(xNreg, Campo)
                LoGraba = False
            Else
                LoGraba = True
            End If
        End If

        ' The stored length is the new one, even when the image reuses a larger old slot.
        Largo = Len(Texto)

        If Largo > 0 Then
            FF = FreeFile()
            FileOpen(FF, Direc & m_TableName & Comun & ".nsy", OpenMode.Binary, OpenAccess.Write, OpenShare.LockWrite)
            If Not LoGraba Then Offset = LOF(FF) + 1
            Seek(FF, Offset)
            FilePut(FF, Texto)
            FileClose(FF)
        Else

            ' An empty image clears the pointer to offset 0 and length 0 without touching the .nsy
            ' file.
            Offset = 0.0
        End If
        PutField(xNreg, Campo, MKD(Offset) & MKL(Largo))
        Exit Sub
' Same retry pattern as PutImage, but every 2000 failures it raises error 60000 instead of showing
' a message.
sin:
        i = i + 1
        If i Mod 2000 = 0 Then
            Err.Raise(60000, , Err.Description & ": UpdateImage")
        End If
        If i < ClNum Then
            Thread.Sleep(ClNum - i)
        Else
            Thread.Sleep(ClNum)
        End If
        Resume
    End Sub


    Private Sub DeleteImage(ByVal xNreg As Integer,
                            ByVal Campo As Integer)

        Dim Dato As String,
            Largo As Integer,
            FF As Integer,
            Offset As Double,
            i As Integer

        ' -----------------------------------------------------------------
        ' ESTA FUNCION MARCA CON NULLS (\0) LOS DATOS DE LA IMAGEN A ELIMINAR
        ' EL PROGRAMA USUARIO DEBE MOVER LOS PUNTEROS AL ELIMINAR LAS IMAGENES
        ' -----------------------------------------------------------------
        On Error GoTo Sin

        Dato = GetField(xNreg, Campo, False)
        Offset = CVD(Left(Dato, 8))
        Largo = CVL(Mid(Dato, 9, 4))

        ' A zero length means there is nothing to blank; the pointer field itself is not changed
        ' here.
        If Largo = 0 Then Exit Sub
        ' The space is zero-filled, not reclaimed, so the .nsy file never shrinks; the caller must
        ' rewrite or clear the pointer field.
        Dato = New String(Chr(0), Largo)

        FF = FreeFile()
        FileOpen(FF, Direc & m_TableName & Comun & ".nsy", OpenMode.Binary, OpenAccess.Write, OpenShare.LockWrite)
        Seek(FF, Offset)
        FilePut(FF, Dato)
        FileClose(FF)
        Exit Sub
' Retries without limit with the same sleep schedule as PutImage, showing a message every 2000
' failures.
Sin:
        i = i + 1
        If i Mod 2000 = 0 Then
            MsgBox(Err.Description & vbCrLf & "DeleteImage", MsgBoxStyle.Exclamation)
            Resume
        End If
        If i < ClNum Then
            Thread.Sleep(ClNum - i)
        Else
            Thread.Sleep(ClNum)
        End If
        Resume
    End Sub

    Private Sub UpdateField(ByVal FI As Integer, ByVal NNreg As Integer, ByVal IndexField As Integer, ByVal NewString As String)

        ' ChangeKey must run before PutField: it reads the old key values from disk through
        ' GetJustKeys, and writing the field first would make old and new values equal, so the
        ' index would not be updated.
        Call ChangeKey(IndexField, NewString)
        Call PutField(NNreg, IndexField, NewString)

    End Sub

    Public Sub MoveLast()

        ' Nregs is used from index 1, so its upper bound is the number of filtered records and
        ' slot 0 is unused.
        If m_FilterOn Then
            FilterCount = UBound(Nregs, 1)
            If FilterCount > 0 Then
                NREG = Nregs(FilterCount)
                Erro = 0
            Else
                NREG = 0
                ' An empty filter leaves no current record and reports FOF_NOCONFIRMATION in Erro.
                Erro = FOF_NOCONFIRMATION
            End If

        Else
            ' Without a filter the move is done by Fabsp from an "L" request carrying m_index and
            ' the file number.
            text = "L\" & m_index & "\" & FI
            Call Fabsp()
        End If
    End Sub

    Public Sub MovePrevious()

        If m_FilterOn Then
            ' At the first filtered record the position stays put and Erro is set to 13.
            If FilterCount > 1 Then
                FilterCount -= 1
                NREG = Nregs(FilterCount)
                Erro = 0
            Else
                Erro = 13
            End If

        Else

            ' After Delete of a single record, the saved seek keys are replayed once with an "E"
            ' request instead of a plain "P" step, so the move goes from the deleted record's
            ' keys.
            If MustRestorePosition Then
                text = "E\" & SavePosition
                Call Fabsp()
                MustRestorePosition = False
            Else
                text = "P\" & FI
                Call Fabsp()
            End If
        End If
    End Sub


    Public ReadOnly Property RecordCount() As Integer
        Get
            If m_FilterOn Then
                RecordCount = UBound(Nregs, 1)

            Else
                ' The file length divided by the record length gives the slot count, e.g. 1000
                ' bytes with REGLEN 100 gives 10; slots overwritten by Delete are still counted.
                RecordCount = LOF(FI) / REGLEN
            End If
        End Get
    End Property


    Public ReadOnly Property FieldCount() As Integer
        Get
            FieldCount = TP
        End Get
    End Property

    Public Sub CloseDB()

        ' Closes the data file, then sends "K" through Fabsp so that the index side is closed too.
        If IsOpened Then
            If FI > 0 Then FileClose(FI)
            text = "K"
            Call Fabsp()
            IsOpened = False
        Else
            If Not HasBeenOpened Then FileClose(0)
        End If
    End Sub

    Public Property Fields(ByVal FieldName As String) As String
        Get
            Dim FieldNo As Integer

            ' Name lookup just maps to a field number and reuses the numeric overload for both get
            ' and set.
            FieldNo = GetFieldNo(FieldName)
            Fields = Me.Fields(FieldNo)
        End Get

        Set(ByVal Value As String)
            Dim FieldNo As Integer

            FieldNo = GetFieldNo(FieldName)
            Me.Fields(FieldNo) = Value
        End Set
    End Property

    Public Property Fields(ByVal FieldNo As Integer) As String
        Get
            ' When no edit is pending the value is decoded from disk for record NREG; during Edit
            ' or AddNew the buffered M_Fields value is returned, even if that field was never set.
            Select Case M_EditMode

                Case MEditMode.adEditNone
                    If NREG = 0 Then
                        Fields = ""
                        Exit Property
                    End If
                    If FieldNo < 1 Then
                        Fields = ""
                        Exit Property
                    End If
                    If FieldNo > UBound(D) Then
                        Fields = ""
                        Exit Property
                    End If

                    ' The code in D picks the decoder; types 74 and 75 go through GetImagen, which
                    ' reads the pointer written by PutImage.
                    Select Case D(FieldNo)
                        Case 1
                            Fields = CStr(GetShort(NREG, FieldNo))
                        Case 2, 6
                            Fields = CStr(GetSingle(NREG, FieldNo))
                        Case 3, 7, 80 To 85
                            Fields = CStr(GetDouble(NREG, FieldNo))
                        Case 4
                            Fields = CStr(GetInteger(NREG, FieldNo))
                        Case 5
                            Fields = CFECHA(GetField(NREG, FieldNo, False))
                        Case 62
                            Fields = GetMemo(NREG, FieldNo, 0)
                        Case 21
                            Fields = UnKripto(Trim(GetField(NREG, FieldNo, False)))
                        Case 75, 74
                            Fields = GetImagen(NREG, FieldNo)
                        Case 65
                            Fields = CStr(GetDateTime(NREG, FieldNo))
                        Case Else
                            Fields = GetField(NREG, FieldNo, False)
                    End Select
                Case Else
                    Fields = M_Fields(FieldNo)
            End Select
        End Get

        Set(ByVal Value As String)
            ' Field numbers outside 1 to TP are ignored silently, not raised.
            If FieldNo < 1 Or FieldNo > TP Then
                Exit Property
            End If
            Select Case M_EditMode

                ' In Edit mode M_FieldEdited records which fields changed; AddNew only buffers the
                ' value, since every field is written by PutIns.
                Case MEditMode.adEditInProgress
                    If NREG = 0 Then
                        Call Err.Raise(50201, , "No hay un registro activo para editar")
                        Exit Property
                    End If
                    M_Fields(FieldNo) = Value
                    M_FieldEdited(FieldNo) = True


                Case MEditMode.adEditAdd
                    M_Fields(FieldNo) = Value

                Case Else

                    Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
            End Select
        End Set
    End Property

    Public ReadOnly Property FieldName(ByVal Number As Integer) As String
        Get
            If Number <= TP Then
                FieldName = FieldNames(Number)
            Else
                FieldName = ""
            End If
        End Get

    End Property

    Public ReadOnly Property TableName() As String

        Get
            TableName = m_TableName
        End Get

    End Property

    Public ReadOnly Property TableDescripcion() As String
        Get
            TableDescripcion = m_TableDescripcion
        End Get
    End Property

    ''' <summary>
    ''' Adds AddValue to one numeric field of the current record and returns the value read back
    ''' after the write, so the result reflects what was stored.
    ''' </summary>
    Public Function AddToField(ByVal FieldN As String, ByVal AddValue As Double) As Double

        Dim FieldNo As Integer, Ini As Integer, FinC As Integer, Intentos As Integer,
            Bloqueado As Boolean

        FieldNo = GetFieldNo(FieldN)
        On Error GoTo L5
        ' Byte span of the field: with NREG 3, REGLEN 100 and O(FieldNo) 10, Ini is 200 + 1 + 10 =
        ' 211, and FinC ends where the next field starts at 200 + O(FieldNo + 1).
        Ini = ((NREG - 1) * REGLEN) + 1 + O(FieldNo)
        FinC = ((NREG - 1) * REGLEN) + O(FieldNo + 1)
        ' The lock is held across the read and the write so that another process cannot interleave
        ' its own update between them.
        Lock(FI, Ini)
        Bloqueado = True
        Select Case D(FieldNo)
            Case 1
                PutShort(NREG, FieldNo, CShort(GetShort(NREG, FieldNo) + CShort(AddValue)))
                AddToField = GetShort(NREG, FieldNo)

            Case 4
                PutInteger(NREG, FieldNo, GetInteger(NREG, FieldNo) + CInt(AddValue))
                AddToField = GetInteger(NREG, FieldNo)
            Case 2, 6
                PutSingle(NREG, FieldNo, GetSingle(NREG, FieldNo) + CSng(AddValue))
                AddToField = GetSingle(NREG, FieldNo)

            Case 3, 7, 80 To 85
                PutDouble(NREG, FieldNo, CDbl(GetDouble(NREG, FieldNo) + AddValue))
                AddToField = GetDouble(NREG, FieldNo)
            Case Else

                ' For other types the text is parsed with Val and rewritten with Str, so " 12"
                ' plus 3 is stored as " 15" with Str's leading sign space.
                PutField(NREG, FieldNo, Str(Val(GetField(NREG, FieldNo, False)) + AddValue))
                AddToField = Val(GetField(NREG, FieldNo, False))
        End Select

        Unlock(FI, Ini)
L4:
        Exit Function

L5:

        ' Waits 1, 2, 3 … milliseconds on successive failures; after 500 it releases any lock it
        ' holds and raises 50223 with the original description.
        Intentos += 1
        If Intentos > 500 Then
            If Bloqueado Then Unlock(FI, Ini)
            Call Err.Raise(50223, , Err.Description & "  intentando bloquear registro")
            Resume L4
        Else
            Thread.Sleep(Intentos) '  ESPERA ACTIVA DE DES-BLOQUEO DE OTROS PROCESOS
            Resume
        End If

    End Function

    ''' <summary>
    ''' Same read-add-write as AddToField, but the field number is t(Field) plus Offset, no lock is
    ''' taken and retries happen without sleeping.
    ''' </summary>
    Public Function AddToKField(ByVal Field As Integer, ByVal AddValue As Double, ByVal Offset As Integer) As Double

        Dim Inicio As Integer, Fin As Integer, Intentos As Integer

        Dim fn As Integer

        fn = t(Field) + Offset
        On Error GoTo L1
        Inicio = ((NREG - 1) * REGLEN) + 1 + O(fn)
        Fin = ((NREG - 1) * REGLEN) + O(fn + 1)
        Select Case D(fn)

            Case 3, 7, 80 To 85
                PutDouble(NREG, fn, CDbl(GetDouble(NREG, fn) + AddValue))
                AddToKField = GetDouble(NREG, fn)

            Case 1

                PutShort(NREG, fn, CShort(GetShort(NREG, fn) + CShort(AddValue)))
                AddToKField = GetShort(NREG, fn)
            Case 4
                PutInteger(NREG, fn, GetInteger(NREG, fn) + CInt(AddValue))
                AddToKField = GetInteger(NREG, fn)

            Case 2, 6
                PutSingle(NREG, fn, GetSingle(NREG, fn) + CSng(AddValue))
                AddToKField = GetSingle(NREG, fn)
            Case Else
                PutField(NREG, fn, Str(Val(GetField(NREG, fn, False)) + AddValue))
                AddToKField = Val(GetField(NREG, fn, False))
        End Select
L2:
        Exit Function

L1:

        ' Retries the failing statement immediately; after 500 failures it raises 50223.
        Intentos += 1
        If Intentos > 500 Then
            Call Err.Raise(50223, , Err.Description & "  intentando bloquear registro")
            Resume L2
        Else
            Resume
        End If

    End Function


    Public Property Position() As Integer
        Get
            If m_FilterOn Then
                Position = FilterCount
            Else
                Position = NREG
            End If
        End Get

        Set(ByVal Value As Integer)
            If m_FilterOn Then
                ' A position past the last filtered record clears NREG but leaves FilterCount as
                ' it was.
                If Value <= UBound(Nregs, 1) Then
                    FilterCount = Value
                    NREG = Nregs(FilterCount)
                Else
                    NREG = 0
                End If

            Else
                NREG = Value
            End If
        End Set
    End Property

    Public Sub Delete(ByVal BookMark As Integer)
        Dim i As Integer
        ' -1 deletes every record of the active filter; 0 is ignored; any other value deletes that
        ' single record.
        If BookMark = (-1) Then

            If m_FilterOn Then

                ' With more than 1000 filtered records each record is marked by writing "ANULADO"
                ' at its start and the table is rebuilt once, instead of one DEL per record.
                If UBound(Nregs, 1) > 1000 Then

                    Dim pos As Integer
                    Dim Nulos As String
                    Nulos = "ANULADO"
                    Try
                        ' Walks Nregs from the last entry to the first.
                        For i = UBound(Nregs, 1) To 1 Step -1
                            pos = (Nregs(i) - 1) * REGLEN + 1
                            FilePut(FI, Nulos, pos, False)
                        Next i
                        Rebuild()

                    Catch ex As Exception
                        Err.Raise(Err.Number, , ex.Message)
                    End Try

                Else
                    For i = UBound(Nregs, 1) To 1 Step -1
                        Call DEL(Nregs(i))
                    Next i
                    ' After deleting, the filter is dropped and the position cleared, since the
                    ' listed records are gone.
                    m_FilterOn = False
                    NREG = 0
                    ReDim Nregs(0)
                End If
            End If

        Else

            If BookMark = 0 Then
                Exit Sub
            Else
                ' The current record's keys are saved before DEL so that MovePrevious can later
                ' position relative to the deleted record.
                SavePosition = GetSpecialSeekKeys()
                If SavePosition <> vbNullString Then
                    MustRestorePosition = True
                End If
                Call DEL(BookMark)
            End If
        End If
    End Sub

    Public ReadOnly Property EditMode() As Integer
        Get
            EditMode = M_EditMode
        End Get
    End Property


    Private Sub ChangeKey(ByVal Field As Integer, ByVal NewValue As String)

        Dim k As Integer, m As Integer, iii As Integer,
            NV As String, OV As String, NuevosValores() As String, NP As Integer


        ' NREG is copied so that the request below names the record whose keys are changing.
        NP = NREG
        ReDim NuevosValores(TP)

        ' Called for its side effect: it reloads c with the on-disk values of every indexed field
        ' of the record.
        Call GetJustKeys(NP)


        For m = 1 To TP
            If M_IsIndex(m) Then NuevosValores(m) = c(m)
        Next

        ' The new value is padded or cut to the width of the old value, so key slices keep their
        ' columns.
        NuevosValores(Field) = LSet(NewValue, Len(NuevosValores(Field)))

        'recorre las claves
        For iii = 1 To NuCla
            'recorre los campos de la clave
            For k = 1 To CMCLAVEN(iii)
                ' a menos que sean iguales las claves viejas y nuevas
                If UCase(NuevosValores(C1(iii, k))) <> UCase(c(C1(iii, k))) Then
                    NV = ""
                    OV = ""

                    For m = 1 To CMCLAVEN(iii)
                        NV = NV & Mid(NuevosValores(C1(iii, m)), C2(iii, m), C3(iii, m))
                        OV = OV & Mid(c(C1(iii, m)), C2(iii, m), C3(iii, m)).ToUpper
                    Next

                    ' The request carries the key number, record, file, old key (upper-cased) and
                    ' new key; any non-zero Erro closes the table and raises 60000 plus Erro.
                    text = "R\" & iii & "\" & NP & "\" & FI & "\" & OV & "\" & NV
                    Call Fabsp()
                    If Erro Then
                        Dim Mess As String
                        Mess = "Error indexados " & Erro & " - " & text & " - " & m_TableName
                        Call CloseDB()
                        Call Err.Raise(60000 + Erro, , Mess)
                    End If
                    ' One mismatching part is enough to rewrite the whole key, so the scan of this
                    ' key's parts stops here.
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the key string for a new record from the M_Fields buffer, also refreshing c for
    ''' indexed fields as a side effect.
    ''' </summary>
    Private Function GetInsKeys(Optional ByVal Key As Integer = 0) As String

        Dim Ini As Integer, Fin As Integer, k As Integer, j As Integer

        Dim ClaveN As String

        ClaveN = ""

        For k = 1 To TP

            If M_IsIndex(k) Then

                Select Case D(k)

                    Case 5
                        c(k) = CorFecha(M_Fields(k))
                    Case Else
                        ' Values are padded to the current width of c(k), which keeps each key
                        ' slice at its fixed columns; date fields go through CorFecha instead.
                        c(k) = LSet(M_Fields(k), Len(c(k)))
                End Select
            End If
        Next

        ' Key 0 gives all keys and 1 to 10 gives one key, each segment prefixed by "\", e.g.
        ' "\AAA\BBB" for two keys; Key 11 or more returns an empty string.
        If Key < 11 Then
            If Key = 0 Then
                Ini = 1 : Fin = NuCla
            Else
                Ini = Key : Fin = Key
            End If
            For k = Ini To Fin
                ClaveN = ClaveN & "\"
                For j = 1 To CMCLAVEN(k)
                    ClaveN = ClaveN & Mid(c(C1(k, j)), C2(k, j), C3(k, j))
                Next
            Next
        End If
        Return ClaveN
    End Function

    Private Sub PutIns(ByVal NNreg As Integer)
        Dim Pos As Integer, k As Integer, w As Integer, l As Integer

        w = 0
        On Error GoTo L1
        ' Record NNreg starts at byte (NNreg - 1) * REGLEN + 1; the fields below are then written
        ' one after another from that point, each FilePut advancing the file position.
        Pos = ((NNreg - 1) * REGLEN) + 1
        Seek(FI, Pos + w)
        For k = 1 To TP
            Select Case D(k)
                Case 1
                    Select Case Val(M_Fields(k))
                        ' A value outside the Short range is stored as 0 rather than raising.
                        Case Is > 32767, Is < -32768
                            FilePut(FI, CType(0, Short))
                        Case Else
                            FilePut(FI, CShort(Val(M_Fields(k))))
                    End Select

                Case 2, 6
                    FilePut(FI, cCSng(M_Fields(k)))
                Case 3, 7, 80 To 85
                    FilePut(FI, cCDbl(M_Fields(k)))
                Case 4
                    FilePut(FI, CInt(Val(M_Fields(k))))
                Case 5
                    ' A 6-character value is run through CFECHA twice unless IsDate accepts it, an
                    ' 8-character value once, and any other length must pass IsDate or becomes
                    ' "000000".
                    Select Case Len(Trim(M_Fields(k)))
                        Case 6
                            If IsDate(M_Fields(k)) Then
                                c(k) = CFECHA(Format(CDate(M_Fields(k)), "dd/MM/yy"))
                            Else
                                c(k) = CFECHA(CFECHA(M_Fields(k)))
                            End If
                        Case 8
                            c(k) = CFECHA(M_Fields(k))
                        Case Else
                            If IsDate(M_Fields(k)) Then

                                c(k) = CFECHA(Format(CDate(M_Fields(k)), "dd/MM/yy"))

                            Else
                                c(k) = "000000"
                            End If
                    End Select
                    FilePut(FI, c(k), , False)

                Case 62

                    PutMemo(NNreg, k, M_Fields(k), False, ".nsw", 0)

                Case 74, 75
                    Call PutImage(NNreg, k, M_Fields(k))

                Case 21
                    If Len(Trim(M_Fields(k))) * 2 > E(k) Then
                        ' The error handler is switched off first so that this raise reaches the
                        ' caller instead of entering the retry loop below.
                        On Error GoTo 0
                        Call Err.Raise(55555, , "Password demasiado grande")
                    End If

                    If Not IsNothing(M_Fields(k)) Then
                        ' The value from Kripto is padded or cut to exactly CC(k) characters so
                        ' the next field starts at its fixed offset.
                        c(k) = Left(Kripto(M_Fields(k)) & Space(CC(k)), CC(k))

                        FilePut(FI, c(k), , False)
                    Else
                        c(k) = Space(CC(k))
                        FilePut(FI, c(k), , False)
                    End If

                Case 65
                    If IsDate(M_Fields(k)) Then
                        PutDateTime(NNreg, k, CDate(M_Fields(k)))
                    Else
                        ' A value that is not a date is stored as the fixed date "01/01/01".
                        PutDateTime(NNreg, k, CDate("01/01/01"))
                    End If

                Case Else

                    ' Text is padded with spaces or truncated to CC(k) characters.
                    c(k) = Left(M_Fields(k) & Space(CC(k)), CC(k))
                    FilePut(FI, c(k), , False)
            End Select
            w = w + CC(k)
        Next
        Exit Sub
' Retries the failing statement; once l passes 500 it raises 50224 with the original description.
L1:
        l = l + 1
        If l > 500 Then
            Call Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Sub

    Private Function GetJustKeys(ByVal NNreg As Integer) As String
        Dim Pos As Integer, Buffer As String,
            j As Integer, k As Integer, m As Integer,
            ClaveN As String

        ClaveN = ""
        On Error GoTo L1

        ' Record numbers below 1 give an empty key and leave c unchanged.
        If NNreg < 1 Then Return ""

        Pos = ((NNreg - 1) * REGLEN) + 1
        ' The buffer is sized to REGLEN so that FileGet reads exactly one whole record.
        Buffer = Space(REGLEN)
        FileGet(FI, Buffer, Pos, False)
        ' SE LLENA EL BUFFER DE CAMPOS

        For k = 1 To TP
            ' Only indexed fields are sliced out, at O(k) + 1 for CC(k) characters; other entries
            ' of c keep their previous contents.
            If M_IsIndex(k) Then c(k) = Mid(Buffer, O(k) + 1, CC(k))
        Next

        ' Produces one "\"-prefixed segment per key in order, the same layout GetInsKeys builds
        ' from the edit buffer.
        For k = 1 To NuCla
            ClaveN = ClaveN & "\"

            For m = 1 To CMCLAVEN(k)
                ClaveN = ClaveN & Mid(c(C1(k, m)), C2(k, m), C3(k, m))
            Next
        Next

        GetJustKeys = ClaveN
L0:
        Exit Function

' Retries the read; once j passes 500 it raises 50224 with the original description.
L1:
        j = j + 1
        If j > 500 Then
            Call Err.Raise(50224, , Err.Description)
        End If
        If j > 501 Then
            Resume L0
        Else
            Resume
        End If
    End Function

End Class
