' Opens and reads fixed-length binary tables: a table definition file is parsed into field types,
' byte sizes, offsets and key layouts, the data file is opened, and an index engine is driven by
' text commands. Each command is put in the shared text field and sent by Fabsp, which hands text,
' NREG and Erro to fabs_emulate; callers then branch on Erro. OpenFile must run first, because it
' sets Direc and Comun and calls file, which fills O, REGLEN, D and C1–C3 for the Get functions,
' KField, DEL and GetOneKey. Navigation either walks the filtered Nregs array or asks the index
' engine for the first or next record.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel

Partial Public Class NSFile
    ''' <summary>
    ''' Parses the definition file into shared arrays, then opens the data file on FI and, when IND
    ''' is 1, opens or rebuilds its keys. On return, Erro 22 means the keys were just created and
    ''' OpenFile must reopen; Erro 15 means the data file is empty.
    ''' </summary>
    Private Sub file(FI As Integer, FiName As String, IND As Integer, Optional FileToOpen As String = "", Optional Access As OpenAccess = OpenAccess.Default)
        Dim MustCreateKeys As Boolean
        If m_TableDir = "" Then m_TableDir = VariosIdx.TableDir
        If Right(m_TableDir, 1) <> "\" Then
            m_TableDir += "\"
        End If
        If ExtensionTablas = "" Then
            ExtensionTablas = ".nsa"
            ExtensionClaves = ".nsc"
            ExtensionDatos = ".nsd"
        End If
        Dim FIb As Integer
        Dim uuu As String
        ' The definition file gets its own handle FIb, so FI stays free for the data file.
        FIb = FreeFile()
        m_TableName = FiName
        SR(FIb)
        FileOpen(FIb, m_TableDir + FiName + ExtensionTablas, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        ' An empty definition file counts as a missing table and raises 50100.
        If LOF(FIb) = 0 Then
            FileClose(FIb)
            Err.Raise(50100, , "Error fatal: La tabla " & FiName & " no existe")
            Exit Sub
        End If
        If FI = 0 Then FI = FreeFile()
        ' The buffer's length fixes how many bytes FileGet reads: the header plus all 33-byte
        ' field and index entries.
        uuu = Space(4000)
        FileGet(FIb, uuu)
        Dim TnC As Integer
        Dim I, J, JJ As Integer
        Dim F As String
        Dim K, nn As Integer
        Dim Pos As Integer
        Dim cadl As Integer
        Dim DateTimeField As Boolean
        Dim MaskEjec(10) As Boolean
        F = uuu
        TnC = CAS(Mid(F, 1, 2))
        ' Leemos el número de campos 
        J = 0
        TP = TnC
        ReDim c(TnC)
        ReDim CC(TnC), D(TnC), E(TnC), O(TnC + 1), t(99)
        ReDim M_Fields(TnC)
        ReDim M_IsIndex(TnC)
        ReDim m_IsPrimaryIndex(TnC)
        ReDim M_FieldEdited(TnC)
        ReDim FieldNames(TnC)
        J = 0
        m_TableDescripcion = Trim$(Mid$(F, 9, 23))
        For I = 1 To TnC
            cadl = I * 33 + 1
            D(I) = CAS(Mid(F, cadl + 6, 2))
            E(I) = CAS(Mid(F, cadl + 4, 2))
            ' Byte size per type: 1 takes 2 bytes; 2, 4, 6 and 62 take 4; 3, 7 and 80–85 take 8; 5
            ' takes 6; any other type uses the declared length E(I).
            Select Case D(I)
                Case 1
                    CC(I) = 2
                Case 2, 4, 6
                    CC(I) = 4
                Case 3, 7, 80 To 85
                    CC(I) = 8
                Case 5
                    CC(I) = 6
                Case 62
                    CC(I) = 4
                    DateTimeField = True
                Case Else
                    CC(I) = E(I)
            End Select
            c(I) = Space(CC(I))
            ' O(I) is the field's byte offset inside a record. For types 1, 4 and a 10-byte text
            ' field, O becomes 0, 2, 6, REGLEN becomes 16 and O(4) becomes 17.
            O(I) = J
            J = J + CC(I)
            ' t maps the field's number stored at entry offset 31 to its position I. KField and
            ' the index loop resolve fields through it.
            t(CAS(Mid(F, cadl + 31, 2))) = I
            FieldNames(I) = UCase(Trim(Mid(F, cadl + 8, 23)))
        Next I
        O(TnC + 1) = J + 1
        REGLEN = J
        ReDim KeyLen(10), CMCLAVEN(10)
        ' Hacemos un loop para leer los índices 
        NuCla = 0
        ' Up to 30 entries after the fields can describe key parts. Only entries starting with "I"
        ' are used.
        For I = TnC + 1 To TnC + 30
            cadl = I * 33 + 1
            If UCase(Mid(F, cadl, 1)) = "I" Then 'Es un indice
                JJ = CAS(Mid(F, cadl + 2, 2)) ' Campo del registro 
                ' A stored field position of 0 falls back to the number at offset 31, resolved
                ' through t.
                If JJ = 0 Then
                    JJ = t(CAS(Mid(F, cadl + 31, 2)))
                End If
                M_IsIndex(JJ) = True
                ' The key number is a single digit character, so "1" gives K = 1.
                K = Asc(Mid(F, cadl + 1, 1)) - 48
                ' Only the first part seen for each key marks its field in m_IsPrimaryIndex.
                If MaskEjec(K) = False Then
                    m_IsPrimaryIndex(JJ) = K
                    MaskEjec(K) = True
                End If
                ' número de índices
                CMCLAVEN(K) = CMCLAVEN(K) + 1
                nn = CMCLAVEN(K)
                ' Número del campo
                C1(K, nn) = JJ
                'posición inicial dentro del campo:
                C2(K, nn) = CAS(Mid(F, cadl + 4, 2))
                ' longitud total 
                C3(K, nn) = CAS(Mid(F, cadl + 6, 2))
                ' NuCla ends up as the highest key number seen, not the count of distinct keys.
                If K > NuCla Then NuCla = K
                'Sumamos la longitud total del campo a la clave :
                KeyLen(K) = KeyLen(K) + C3(K, CMCLAVEN(K))
            End If
        Next I
        ' Cerramos el archivo FIb:
        FileClose(FIb, FI)
        SR(FI)
        If Len(FileToOpen) > 0 Then
            ' An explicit file is opened without its keys.
            IND = 0
            FileOpen(FI, FileToOpen, OpenMode.Binary, Access, OpenShare.Shared)
        Else

            FileOpen(FI, Direc + FiName + Comun + ExtensionDatos, OpenMode.Binary, Access, OpenShare.Shared)
        End If
        If IND = 1 Then
            ' Abrimos los índices
            text = "/O/" + Direc + FiName + Comun + ExtensionClaves + "/" + CStr(FI) + "/" + CStr(CInt(Access))
            Fabsp()
            If Not Erro = 0 Then
                Try
                    ' When opening the keys fails and the key file is absent or zero-length, the
                    ' keys are rebuilt instead of raising an error.
                    If My.Computer.FileSystem.FileExists(Direc + FiName + Comun + ExtensionClaves) Then
                        If FileLen(Direc + FiName + Comun + ExtensionClaves) = 0 Then
                            MustCreateKeys = True
                        Else
                            Err.Raise(50102, "Error indexados " & Erro & "  " & text)
                        End If
                    Else
                        MustCreateKeys = True
                    End If
                Catch ex As Exception
                    MustCreateKeys = True
                End Try
            End If
        End If
        File_Name = FiName
        If MustCreateKeys Then
            FileClose(FI)
            Dim JKX As String
            JKX = Direc + FiName + Comun + ExtensionClaves
            ' The create command carries the longest key length and the key count from
            ' GetClaveData. For example, it carries "10/2" for keys of 10 and 8 bytes.
            text = "/C/" + JKX + "/" + Me.GetClaveData + "/A/" + Str(FI)
            Fabsp()
            If Erro = 23 Then
                ' On error 23, any character above code 92 in the command raises 50103 with the
                ' key file path. Otherwise 50104 is raised.
                For Pos = 1 To Len(text)
                    If Asc(Mid(text, Pos, 1)) > 92 Then
                        Err.Raise(50103, Direc + FiName + Comun + ExtensionClaves)
                        Exit Sub
                    End If
                Next
                Err.Raise(50104, Err.Description)
            ElseIf Erro <> 0 Then
                Err.Raise(50228, , "Error indexados: " & Str(Erro) & text)
            Else
                FileClose(FI)
                SR(FI)
                ' After the keys are created the data file is reopened with default access, and
                ' Erro 22 tells OpenFile to close and reopen through the normal path.
                FileOpen(FI, Direc + FiName + Comun + ExtensionDatos, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
                Erro = 22
            End If
        Else
            If LOF(FI) = 0 Then
                Erro = 15
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns "maximum total key length/NuCla". The length is summed over each key's parts from
    ''' C3.
    ''' </summary>
    Private Function GetClaveData() As String
        Dim nClav As Integer = 0
        Dim LEN As Integer, I1 As Integer, I2 As Integer
        For i1 = 1 To NuCla
            LEN = 0
            For i2 = 1 To CMCLAVEN(i1)
                LEN = LEN + C3(i1, I2)
            Next
            If LEN > nClav Then nClav = LEN
        Next
        Return nClav & "/" & NuCla
    End Function
    ''' <summary>
    ''' Builds the current record's key for index m_index by joining each part's substring. For
    ''' example, a 4-byte part and a 3-byte part give a 7-character key.
    ''' </summary>
    Private Function GetOneKey() As String
        Dim STR As String = ""
        Dim J As Integer
        ' Longitud de las claves
        For J = 1 To CMCLAVEN(m_index)
            STR = STR & Mid(GetField(NREG, C1(m_index, J)), C2(m_index, J), C3(m_index, J))
        Next
        Return STR
    End Function
    ''' <summary>
    ''' Does nothing unless Confirm is true. The extensions are fixed here and do not come from
    ''' ExtensionDatos or ExtensionClaves.
    ''' </summary>
    Public Sub KillDB(Confirm As Boolean)
        If Confirm Then
            Try
                FileClose(FI)
                text = "K"
                Fabsp()
                Kill(Direc + File_Name + Comun + ".NSd")
                Kill(Direc + File_Name + Comun + ".NSc")
                ' The .NSw and .NSy files are deleted only if Dir finds them, so their absence is
                ' not an error.
                If Len(Dir(Direc + File_Name + Comun + ".NSw")) > 0 Then
                    Kill(Direc + File_Name + Comun + ".NSw")
                End If
                If Len(Dir(Direc + File_Name + Comun + ".NSy")) > 0 Then
                    Kill(Direc + File_Name + Comun + ".NSy")
                End If
            Catch ex As Exception
                ' Any failure, including while deleting the required files, is reported as error
                ' 100 with the original message.
                Err.Raise(100, , "Error eliminado base de datos " & ex.Message)
            End Try
        End If
    End Sub
    Public Sub MoveFirst()
        ' In filter mode, Nregs is used from index 1 onward, so a UBound of 0 means no matching
        ' records.
        If m_FilterOn Then
            If UBound(Nregs) > 0 Then
                FilterCount = 1
                NREG = Nregs(FilterCount)
                Erro = 0
            Else
                FilterCount = 0
                NREG = 0
                Erro = FOF_NOCONFIRMATION
            End If
        Else
            ' Asks the index engine for the first record of key m_index on handle FI.
            text = "F\" & m_index & "\" & FI
            Fabsp()
            Select Case Erro
                Case 0
                ' Codes 15 and 16 mean no record and are turned into FOF_NOCONFIRMATION. Any other
                ' nonzero code is raised with Erro as the error number.
                Case 15, 16
                    Erro = FOF_NOCONFIRMATION
                Case Else
                    Err.Raise(Erro, , "Error Indexados " & Erro)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Returns the final Erro. A path like "C:\d\ABCDE12.nsd" gives Direc "C:\d\", table "ABCDE"
    ''' and Comun "12", so the data file is Direc+"ABCDE"+"12"+ExtensionDatos.
    ''' </summary>
    Public Function OpenFile(FileName As String, Optional TableDirectory As String = "", Optional Access As OpenAccess = OpenAccess.Default) As Integer
        ' Reopening an open instance reuses its handle number.
        If IsOpened Then
            FileClose(FI)
        Else
            FI = FreeFile()
            IsOpened = True
            HasBeenOpened = True
        End If
        m_FilterOn = False
        Direc = Left(FileName, InStrRev(FileName, "\"))
        Comun = Mid(FileName, Len(Direc) + 6, 2)
        If TableDirectory <> "" Then
            m_TableDir = TableDirectory
            ' The table directory is sent to the index engine before file runs.
            text = "T\" & m_TableDir
            Fabsp()
        Else
            m_TableDir = Direc
            text = "T\" & m_TableDir
            Fabsp()
        End If
        Call file(FI, Mid(FileName, Len(Direc) + 1, 5), 1, , Access)
        ' Erro 22 comes from file after rebuilding the keys. The handle is closed, "K" is sent,
        ' and the table is opened again so the new keys are loaded.
        If Erro = 22 Then ' el archivo de Claves necesita reindexarse
            FileClose(FI)
            text = "K"
            Fabsp()
            Call file(FI, Mid(FileName, Len(Direc) + 1, 5), 1, , Access)
        End If
        Return Erro
    End Function
    Public Sub MoveNext()
        If m_FilterOn Then
            ' Walks Nregs by FilterCount. Past the last entry it sets Erro 15 and leaves NREG
            ' unchanged.
            If FilterCount < UBound(Nregs) Then
                FilterCount += 1
                NREG = Nregs(FilterCount)
            Else
                Erro = 15
            End If
        Else
            ' A saved position is restored once, and that call does not advance.
            If MustRestorePosition Then
                text = "A\" & SavePosition
                Fabsp()
                MustRestorePosition = False
            Else
                ' After Erro 13, the next call starts from the first record of the current key
                ' instead of moving forward.
                If Erro = 13 Then
                    text = "F\" & m_index & "\" & FI
                    Fabsp()
                Else
                    text = "N\" & FI
                    Fabsp()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' FieldNo goes through t to a field position, then Offset is added. Reads come from disk when
    ''' no edit is active and from the M_Fields buffer during Edit or AddNew.
    ''' </summary>
    Public Property KField(ByVal FieldNo As Integer, Optional Offset As Integer = 0) As String
        Get
            Dim NF As Integer
            NF = t(FieldNo) + Offset
            Select Case M_EditMode
                Case [Global].MEditMode.adEditNone
                    ' With no current record, every type reads as an empty string.
                    If NREG = 0 Then
                        Return ""
                    End If
                    Select Case D(NF)
                        Case 1
                            Return GetShort(NREG, NF)
                        Case 2, 6
                            Return GetSingle(NREG, NF)
                        Case 3, 7, 80 To 85
                            Return GetDouble(NREG, NF)
                        Case 4
                            Return GetInteger(NREG, NF)
                        Case 5
                            Return CFECHA(GetField(NREG, NF))
                        Case 21
                            Return UnKripto(Trim(GetField(NREG, NF)))
                        Case 62
                            Return GetMemo(NREG, NF, 0)
                        Case 74, 75
                            Return GetImagen(NREG, NF)
                        Case 65
                            Return GetDateTime(NREG, NF)
                        Case Else
                            Return GetField(NREG, NF)
                    End Select
                Case Else
                    Return M_Fields(NF)
            End Select
        End Get
        Set(value As String)
            Dim NF As Integer
            NF = t(FieldNo) + Offset
            ' A number that t does not map gives 0, and the assignment is ignored without error.
            If NF = 0 Then
                Exit Property
            End If
            If NF < 1 Or NF > TP Then
                Err.Raise(50202, , "El campo " & NF & " de la clave " & FieldNo & " está fuera de rango")
                Exit Property
            End If
            Select Case M_EditMode
                Case [Global].MEditMode.adEditInProgress
                    ' Editing needs a current record. Only edits, not adds, are flagged in
                    ' M_FieldEdited.
                    If NREG = 0 Then
                        Err.Raise(50201, , "No hay un registro activo para editar")
                        Exit Property
                    End If
                    M_Fields(NF) = value
                    M_FieldEdited(NF) = True
                Case [Global].MEditMode.adEditAdd
                    M_Fields(NF) = value
                Case Else
                    Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
                    Exit Property
            End Select
        End Set
    End Property
    Private Function GetShort(ByRef NNreg As Integer, ByRef Field As Integer) As Short
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer, CCbb As Short
        On Error GoTo L0
        ' Records are numbered from 1 and bytes from 1. For record 3, field offset 2 and REGLEN
        ' 16, the position is 2*16+1+2 = 35.
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, CCbb, Pos)
        Return CCbb
' Resume retries the failing statement with no delay. After 500 retries, error 50224 is raised
' with the last description.
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function
    Private Function GetInteger(ByRef NNreg As Integer, ByRef Field As Integer) As Integer
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer, CCbb As Integer
        On Error GoTo L0
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, CCbb, Pos)
        Return CCbb
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function
    Private Function GetLong(ByRef NNreg As Integer, ByRef Field As Integer) As Long
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer, CCbb As Long
        On Error GoTo L0
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, CCbb, Pos)
        Return CCbb
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function
    ''' <summary>
    ''' Marks a record deleted by overwriting it with zero bytes and a leading "ANULADO". A record
    ''' already marked, or a number of 0 or less, is left alone.
    ''' </summary>
    Private Sub DEL(DNreg As Integer)
        Dim I, Pos As Integer
        Dim cad As String
        Pos = (DNreg - 1) * REGLEN + 1
        cad = New String(Chr(0), 7)
        If DNreg > 0 Then
            FileGet(FI, cad, Pos)
            If cad = "ANULADO" Then Exit Sub
            ' The key entries are removed first. If that fails, 50220 is raised before any data
            ' changes.
            text = "D\" & DNreg & "\Y\" & Str(FI) & GetJustKeys(DNreg)
            Fabsp()
            If Not Erro = 0 Then Err.Raise(50220, , "Error indexados anulando registro: " & m_TableName)
            For I = 1 To TP
                ' Memo and image contents are cleared before the record is blanked.
                Select Case D(I)
                    Case 62, 69
                        UpdateMemo(DNreg, I, "")
                    Case 74, 75
                        UpdateImage(DNreg, I, "")
                End Select
            Next
            cad = New String(Chr(0), REGLEN)
            Mid(cad, 1, 7) = "ANULADO"
            Pos = (DNreg - 1) * REGLEN + 1
            FilePut(FI, cad, Pos)
        End If
    End Sub
    Private Function GetDouble(ByRef NNreg As Integer, ByRef Field As Integer) As Double
        Dim Pos, I As Integer, dd As Double
        On Error GoTo L0
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        ' A position past the end of the file reads as 0 instead of failing.
        If Pos > LOF(FI) Then
            dd = 0
        Else
            FileGet(FI, dd, Pos)
        End If
        If Double.IsNaN(dd) Then
            Return 0
        End If
        ' Values printed in exponent form are rounded to ClNum decimals, so 1E-12 becomes 0 when
        ' ClNum is small.
        If dd.ToString.Contains("E") Then
            dd = Math.Round(dd, ClNum)
        End If
        ' When Absolute is set, all doubles are returned as magnitudes.
        If Absolute Then
            dd = Math.Abs(dd)
        End If
        Return dd
L0:
        I += 1
        If I > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
        Return dd
    End Function
    Private Function GetField(ByRef NNreg As Integer, ByRef Field As Integer, Optional ToUCASE As Boolean = False) As String
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer

        If Field = 0 Then Return "" ' este número se utiliza para saltar un campo no existente del registro.
        If NNreg = 0 Then Return ""

        On Error GoTo L1
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        ' Starting from c(Field) makes FileGet read exactly that field's byte size.
        Dim p As String = c(Field)
        FileGet(FI, p, Pos)

        If ToUCASE Then
            Return UCase(p)
        Else
            Return p
        End If
L1:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function
    Private Function GetSingle(ByRef NNreg As Integer, ByRef Field As Integer) As Single
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer, ss As Single
        On Error GoTo L0
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, ss, Pos)
        If Single.IsNaN(ss) Then
            Return 0
        End If
        If ss.ToString.Contains("E") Then
            ss = Math.Round(ss, ClNum)
            Return ss
        End If
        Return ss
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
        Return ss
    End Function
    Private Function GetDateTime(ByRef NNreg As Integer, ByRef Field As Integer) As DateTime
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer, ss As DateTime
        On Error GoTo L0
        Pos = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, ss, Pos)
        Return ss
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Friend Sub Fabsp()
        fabs_emulate(text, NREG, Erro)
    End Sub
    ''' <summary>
    ''' Turns two characters into a number by subtracting "0" from each. If only one character is at
    ''' or above "0", that digit alone is returned; if neither is, the result is 0. Otherwise it
    ''' returns first*ClNum+second.
    ''' </summary>
    Private Function CAS(ByRef B As String) As Integer
        Dim a, u As Integer
        a = Asc(B) - 48
        u = Asc(Mid$(B, 2)) - 48
        If a < 0 Then
            If u > 0 Then
                Return u
            Else
                Return 0
            End If
        ElseIf u < 0 Then
            Return a
        Else
            Return a * ClNum + u
        End If
    End Function
    ''' <summary>
    ''' The FI parameter hides the class handle, so the caller chooses the file. Numbers below 1
    ''' return "". Otherwise it returns the full REGLEN bytes of the record.
    ''' </summary>
    Private Function GetFullReg(ByRef FI As Integer, ByRef NNreg As Integer) As String
        Const MaxIntentos As Integer = 500
        Dim Pos, I As Integer

        On Error GoTo L0
        If NNreg < 1 Then Return ""
        Pos = (NNreg - 1) * REGLEN + 1
        Dim s As String = Space(REGLEN)
        FileGet(FI, s, Pos)
        Return s
L0:
        I += 1
        If I > MaxIntentos Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

End Class
