' Filters lists of record numbers by field conditions and rebuilds the index keys of a data file.
' FilterProcess cuts a condition string at each AND or OR, left to right, and passes every single
' term with the current record list to FilterAndProcess or FilterOrProcess. FilterAndProcess keeps
' the records whose field passes one term. cladepur2 reads field widths and index part definitions
' from a .NSA table, opens the .NSd data file, calls CREATE_INDEX, then reads the data in blocks
' of whole records. It passes the uppercased keys of every record not marked ANULADO to
' insert_keys. Both methods report through the Progress event: cladepur2 once per block,
' FilterAndProcess only for lists above 2000 records.
Option Explicit On
Imports System.Collections
Imports System.Math

Partial Public Class NSFile

    ''' <summary>
    ''' Applies one condition to the record numbers in NNregs and returns a new list of those that
    ''' pass, in their input order, without changing NNregs. Each element must convert to Integer,
    ''' as it is read into Actual. The code relies on FilterGetCondition setting j to the field
    ''' index, Operador to an operator code from 1 to 7 and Valor to the comparison text. Any other
    ''' operator code returns an empty list.
    ''' </summary>
    Private Function FilterAndProcess(ByVal Parametros As String, ByRef NNregs As ArrayList) As ArrayList
        Dim progreso, i, totalReg As Integer, j, k, Operador As Integer, Valor As String, Cumple As Boolean
        Dim amp5 As Boolean, amp1 As Integer, Actual As Integer
        Dim ValorShort As Short
        Dim ValorInteger As Integer
        Dim ValorSingle As Single
        Dim ValorDate As DateTime
        Dim ValorDouble As Double
        Dim FilteredReg As New ArrayList
        Valor = ""

        ' Progress is raised only for more than 2000 records. amp1 is one percent of the count
        ' rounded to an Integer, so with 5000 records amp1 is 50 and Progress is raised every 50
        ' records with 1, 2 and so on up to 100.
        If NNregs.Count > 2000 Then
            amp5 = True
            amp1 = NNregs.Count * 0.01
        End If

        progreso = 0
        FilterGetCondition(Parametros, j, Operador, Valor)
        ' Valor is converted once to the field's type, so the loops compare typed values. The
        ' conversion is implicit and runs for every operator, so text that does not convert raises
        ' an error before any record is read. Types not listed here, dMemo and dTime among them,
        ' keep Valor as a string.
        Select Case D(j)
            Case NSFileControl.TDris.dShort
                ValorShort = Valor

            Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                ValorSingle = Valor

            Case NSFileControl.TDris.dInteger
                ValorInteger = Valor

            Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast

                ValorDouble = Valor

            Case NSFileControl.TDris.dDate
                ValorDate = Valor
        End Select

        ' Each operator has its own loop, so the operator is chosen once and not per record.
        ' Inside a loop, the field type picks the typed getter and the converted value to compare.
        Select Case Operador
            Case 1   '>=
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) >= ValorShort Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) >= ValorSingle Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) >= ValorInteger Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) >= ValorDouble Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) >= ValorDate Then Cumple = True
                        ' Other field types are compared as text. The field is uppercased but
                        ' Valor is not, so a case-insensitive match needs Valor to be uppercase
                        ' already.
                        Case Else
                            If GetField(i, j, False).ToUpper >= Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    ' totalReg counts every record examined, kept or not, so Progress tracks the
                    ' share of NNregs read.
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg \ amp1)
                    End If
                Next
            Case 2  '<=
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) <= ValorShort Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) <= ValorInteger Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) <= ValorSingle Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) <= ValorDouble Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) <= ValorDate Then Cumple = True
                        Case Else
                            If GetField(i, j, False).ToUpper <= Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg \ amp1)
                    End If
                Next
            Case 3  '=
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) = ValorShort Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) = ValorInteger Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) = ValorSingle Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) = ValorDouble Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) = ValorDate Then Cumple = True
                        Case Else
                            If GetField(i, j, False).ToUpper = Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg \ amp1)
                    End If
                Next
            Case 4  '>
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) > ValorShort Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) > ValorInteger Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) > ValorSingle Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) > ValorDouble Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) > ValorDate Then Cumple = True
                        Case Else
                            If GetField(i, j, False).ToUpper > Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg \ amp1)
                    End If
                Next
            Case 5  '<
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) < ValorShort Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) < ValorInteger Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) < ValorSingle Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) < ValorDouble Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) < ValorDate Then Cumple = True
                        Case Else
                            If GetField(i, j, False).ToUpper < Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg / amp1)
                    End If
                Next
            Case 6  '%
                ' Valor is trimmed only for operators 6 and 7; the typed values converted above
                ' came from the untrimmed text.
                Valor = Trim(Valor)
                For Each Actual In NNregs
                    i = Actual
                    Cumple = False
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) Like Valor Then Cumple = True
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) Like Valor Then Cumple = True
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) Like Valor Then Cumple = True
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) Like Valor Then Cumple = True
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) Like Valor Then Cumple = True
                        Case NSFileControl.TDris.dMemo
                            ' Memo fields use a plain substring test instead of Like, so wildcard
                            ' characters in Valor are matched literally.
                            If GetMemo(i, j, 0).ToUpper.Contains(Valor) Then Cumple = True
                        Case Else
                            ' The field is uppercased before matching, so a field holding Garcia
                            ' becomes GARCIA and the pattern GAR* matches it.
                            If UCase(GetField(i, j, False)) Like Valor Then Cumple = True
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg \ amp1)
                    End If
                Next
            Case 7  '<>
                Valor = Trim(Valor)
                For Each Actual In NNregs
                    i = Actual
                    ' Cumple starts True and is cleared on equality, so a record is kept unless
                    ' its field equals Valor. Valor is converted here again: CInt for Short and
                    ' Integer fields, CSng for Single and Decimal, and an implicit conversion for
                    ' the Double group. Date fields still use ValorDate.
                    Cumple = True
                    Select Case D(j)
                        Case NSFileControl.TDris.dShort
                            If GetShort(i, j) = CInt(Valor) Then Cumple = False
                        Case NSFileControl.TDris.dInteger
                            If GetInteger(i, j) = CInt(Valor) Then Cumple = False
                        Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dDecimal
                            If GetSingle(i, j) = CSng(Valor) Then Cumple = False
                        Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                            If GetDouble(i, j) = Valor Then Cumple = False
                        Case NSFileControl.TDris.dDate
                            If GetDateTime(i, j) = ValorDate Then Cumple = False
                        Case Else
                            If GetField(i, j, False).ToUpper = Valor Then Cumple = False
                    End Select
                    If Cumple = True Then FilteredReg.Add(i)
                    If amp5 Then
                        totalReg += 1
                        If totalReg Mod amp1 = 0 Then RaiseEvent Progress(totalReg / amp1)
                    End If
                Next
        End Select

        Return FilteredReg

    End Function

    ''' <summary>
    ''' Applies a condition string of terms joined by AND or OR strictly left to right, with no
    ''' precedence. Condition picks the call for the first term: 0 means FilterOrProcess, any other
    ''' value FilterAndProcess. After that, the connector that follows a term picks the call for the
    ''' next term. Connectors are found as " AND " and " OR " with a space on each side, so a value
    ''' that contains such text is also cut there.
    ''' </summary>
    Private Function FilterProcess(ByVal Parametros As String, ByVal NNregs As ArrayList, ByVal Condition As Integer) As ArrayList

        Dim Xd, Ye As Integer, Zeta As String

        ' InStr gives a 1-based position, or 0 when the text is absent.
        Xd = InStr(Parametros, " AND ")
        Ye = InStr(Parametros, " OR ")

        ' With Condition 1 and "A>=1 AND B=2 OR C=3": Xd is 5 and Ye is 13, so "A>=1" goes to
        ' FilterAndProcess and Condition stays 1. The rest, "B=2 OR C=3", has only OR at 4, so
        ' "B=2" also goes to FilterAndProcess and Condition becomes 0. The remainder " C=3" has no
        ' connector, so it goes to FilterOrProcess after the loop.
        While True
            ' Both connectors are present and OR comes first: the term before OR is applied, and
            ' Condition 0 sends the next term to FilterOrProcess.
            If Xd > Ye And Ye <> 0 Then
                Zeta = Trim(Left$(Parametros, Ye - 1))
                If Condition = 0 Then NNregs = FilterOrProcess(Zeta, NNregs) Else NNregs = FilterAndProcess(Zeta, NNregs)

                ' Ye + 3 is the space after OR, so the remainder keeps one leading space. Terms
                ' cut from it later are trimmed, but a last remaining term is passed on with that
                ' space.
                Parametros = Mid$(Parametros, Ye + 3)
                Condition = 0
            ElseIf Ye > Xd And Xd <> 0 Then

                ' AND comes before OR: the term before AND is applied, and Condition 1 sends the
                ' next term to FilterAndProcess.
                Zeta = Trim(Left$(Parametros, Xd - 1))
                If Condition = 0 Then NNregs = FilterOrProcess(Zeta, NNregs) Else NNregs = FilterAndProcess(Zeta, NNregs)

                Parametros = Trim(Mid$(Parametros, Xd + 4))
                Condition = 1
            ElseIf Xd > 0 Then

                ' Only AND remains in the string.
                Zeta = Trim(Left$(Parametros, Xd - 1))
                If Condition = 0 Then NNregs = FilterOrProcess(Zeta, NNregs) Else NNregs = FilterAndProcess(Zeta, NNregs)

                Parametros = Trim(Mid$(Parametros, Xd + 4))
                Condition = 1
            ElseIf Ye > 0 Then
                ' Only OR remains in the string.
                Zeta = Trim(Left$(Parametros, Ye - 1))
                If Condition = 0 Then NNregs = FilterOrProcess(Zeta, NNregs) Else NNregs = FilterAndProcess(Zeta, NNregs)

                Parametros = Mid$(Parametros, Ye + 3)
                Condition = 0
            Else
                Exit While
            End If
            Xd = InStr(Parametros, " AND ")
            Ye = InStr(Parametros, " OR ")
        End While
        ' Whatever follows the last connector, or the whole string when there is none, is applied
        ' as the final term with the Condition left by the last connector.
        If Len(Parametros) > 0 Then
            If Condition = 0 Then NNregs = FilterOrProcess(Parametros, NNregs) Else NNregs = FilterAndProcess(Parametros, NNregs)
        End If
        Return NNregs
    End Function

    ''' <summary>
    ''' Rebuilds the index keys of the data file FileName.NSd, opened on file number finum. Field
    ''' widths and index definitions of up to five parts each come from a .NSA table in IdxTableDir.
    ''' CREATE_INDEX is then called, and the data is read in blocks of whole records. Records
    ''' starting with ANULADO go to save_deleted_key; every other record yields one uppercased key
    ''' per index, all passed together to insert_keys.
    ''' </summary>
    Private Sub cladepur2(ByVal finum As Integer, ByVal FileName As String)
        ' Until the main loop below, Resume retries a failing statement. Error 75 is passed on
        ' at once, and the eleventh failure raises 50227. faill is not reset between statements,
        ' so the limit covers the whole setup.
        On Error GoTo reintenta
        ' ind is indexed by a two-character number read from each field record and gives that
        ' field's position.
        Dim ind(99) As Integer, regk As Integer

        Dim indtab As Integer
        Dim filtab As Integer
        Dim q As Integer
        Dim btr, buffer As String
        Dim pos1 As Integer
        Dim K() As String
        Dim t() As String
        Dim FilePos, i, j, Zi, NumClu As Integer
        Dim FieldC(,) As Integer
        Dim renclv_key_ln As Integer
        Dim loflodmgr As Long
        Dim faill As Integer

        Const bufmax_def As Integer = 32768
        Dim oinmem_loaded As Boolean

        Dim idxfn As String
        Dim ind_nom, ind_campo, ind_pos, ind_lon, ind_ref As String
        Dim ncai, NReg As Integer

        Dim clu_val As String = ""
        Dim reg_bufferizados As Integer, pidx, Clfin As Integer

        InMemory = False
        If Len(clu_val) Then oinmem_loaded = True

        If finum = 0 Then finum = 1

        filtab = 100 + finum

        Dim n As Integer
        Dim cln(99) As Integer
        Dim klm(6) As String
        ' For each index and part (1 to 5), CLv holds the part's field position, antCLv its
        ' 1-based start within that field and auxCLv its length. clcont counts the parts of each
        ' index, and indexes are numbered 1 to ClNum.
        Dim CLv(ClNum, 5) As Integer
        Dim antCLv(ClNum, 5) As Integer
        Dim auxCLv(ClNum, 5) As Integer
        Dim clcont(ClNum) As Integer
        Dim clk(ClNum) As String
        Dim clsize(ClNum) As Integer
        indtab = FreeFile()
        If IdxTableDir = "" Then IdxTableDir = VariosIdx.TableDir
        If Right(IdxTableDir, 1) <> "\" Then
            IdxTableDir &= "\"
        End If
        ' A five-character FileName is the table name itself. Otherwise the name is the five
        ' characters that end two before the end, so XABCDE12 gives ABCDE.NSA.
        If Len(FileName) = 5 Then
            btr = IdxTableDir & FileName & ".NSA"
        Else
            btr = IdxTableDir & Mid(FileName, Len(FileName) - 6, 5) & ".NSA"   'Extrae el nombre del archivo de datos;
        End If
        SR(indtab)
        FileOpen(indtab, btr, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        ' A table under 100 bytes is rejected. On Error GoTo 0 comes first so the raised error
        ' goes to the caller instead of into reintenta, which would retry the Raise.
        If LOF(indtab) < 100 Then
            FileClose(indtab)
            On Error GoTo 0
            Err.Raise(50225, , "Table not found: " & btr)
            Exit Sub
        End If
        ' FileGet of a String in Binary mode reads as many bytes as the string is long, here the
        ' first 4000 bytes.
        buffer = Space(4000)
        FileGet(indtab, buffer)
        ' The first two characters give the field count. Non-numeric text fails the implicit
        ' conversion, and reintenta retries that until its limit.
        NumClu = Mid(buffer, 1, 2)
        If NumClu < 1 Then
            FileClose(indtab)
            ' An unusable table is deleted before the error is raised.
            Kill(btr)
            On Error GoTo 0
            Err.Raise(50226, , "Invalid table: " & btr)
            Exit Sub
        End If
        ' Field records are 33 characters each, with the header taking the first 33, so field i
        ' starts at i * 33 + 1. cln(i) is the field's width in a data record: fixed for numeric
        ' types, dTime and the custom range, and the stored length for others. Fields of type
        ' dShort, dInteger and a 10-character text give widths 2, 4 and 10, so renclv_key_ln is
        ' 16.
        For i = 1 To NumClu
            j = i * 33 + 1
            Zi = Mid(buffer, j + 6, 2)   'Tipo del campo para este indice

            Select Case Zi
                Case NSFileControl.TDris.dShort
                    cln(i) = 2
                Case NSFileControl.TDris.dSingle, NSFileControl.TDris.dInteger, NSFileControl.TDris.dDecimal
                    cln(i) = 4
                Case NSFileControl.TDris.dDouble, NSFileControl.TDris.dLong, NSFileControl.TDris.dCustom To NSFileControl.TDris.dCustomLast
                    cln(i) = 8
                Case NSFileControl.TDris.dTime
                    cln(i) = 6
                Case Else
                    cln(i) = Mid(buffer, j + 4, 2)   'Longitud total de la clave
            End Select
            renclv_key_ln += cln(i)
            ind(Val(Mid(buffer, j + 31, 2))) = i   'Seteamos 1 como posicion del indice Principal y los que sigan marcaran el spliteo
        Next i
        For i = 1 To ClNum
            clcont(i) = 0
        Next i

        ' Pieces of 2, 2, 2, 2, 23 and 2 characters add up to one 33-character record, so six
        ' FileGet calls read one record.
        clk(1) = Space(2)
        clk(2) = Space(2)
        clk(3) = Space(2)
        clk(4) = Space(2)
        clk(5) = Space(23)
        clk(6) = Space(2)
        Seek(indtab, NumClu * 33 + 1)
        For i = NumClu + 1 To CInt(LOF(indtab)) \ 33
            For q = 1 To 6
                FileGet(indtab, clk(q))
            Next q
            If Left(clk(1), 1) = "I" Then
                ind_nom = clk(1)
                ind_campo = clk(2)
                ind_pos = clk(3)
                ind_lon = clk(4)
                ind_ref = clk(6)
                ncai = Val(Mid(ind_nom, 2))
                clcont(ncai) += 1
                ' The part's field is CAS of the field piece when that is above zero, otherwise
                ' the field that ind maps the reference piece to. A sixth part for one index, or
                ' an index number above ClNum, falls outside the arrays and ends at the retry
                ' limit.
                If CAS(ind_campo) > 0 Then
                    CLv(ncai, clcont(ncai)) = CAS(ind_campo)
                Else
                    CLv(ncai, clcont(ncai)) = ind(ind_ref)
                End If
                antCLv(ncai, clcont(ncai)) = CAS(ind_pos)
                auxCLv(ncai, clcont(ncai)) = CAS(ind_lon)
            ElseIf clk(1) < " " Then
                Exit For
            End If
        Next i
        FileClose(indtab)
        ' finum is closed first so that it can be reopened on the data file.
        FileClose(finum)
        On Error GoTo reintenta
        SR(finum)
        FileOpen(finum, FileName & ".NSd", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

        NReg = CInt(LOF(finum)) \ renclv_key_ln '    Obtenemos la cantidad de registros vigentes para calcular cantidad de claves
        ' Indexes must be numbered from 1 without gaps, because the first index with no parts ends
        ' the list. Clfin counts the indexes before it, or is ClNum when every index has parts.
        Clfin = ClNum
        For FilePos = 1 To ClNum
            clsize(FilePos) = 0
            For n = 1 To clcont(FilePos)
                clsize(FilePos) += auxCLv(FilePos, n)
            Next n
            If clsize(FilePos) = 0 Then
                Clfin = FilePos - 1
                Exit For
            End If
        Next FilePos

        Dim poscons As Integer

        idxfn = FileName & ".NSC"
        ' In memory, the key buffer is sized from the data file length, capped at 1 MiB and raised
        ' to 32768 when below 32767.
        If InMemory Then
            poscons = FileLen(FileName & ".NSd")

            If poscons > 1024 * 1024 Then
                poscons = (1024 * 1024)
            End If
            If poscons < 32767 Then
                poscons = bufmax_def
            End If
            IdxData = New String(ChrW(0), poscons)
            If IdxData = "" Then IdxData = New String(ChrW(0), 32768)
            IdxFile = idxfn
        End If
        ' CREATE_INDEX receives the number of indexes and each index's key size from clsize.
        CREATE_INDEX(finum, idxfn, Clfin, clsize)

        Dim indxlooping As Integer
        ' FieldC(n, p) is the 1-based position in a record where part p of index n starts: the
        ' widths of all earlier fields plus the part's start in its field. With widths 2, 4 and 8
        ' and a part starting at 1 in field 3, FieldC is 2 + 4 + 1 = 7, the first character of
        ' field 3.
        ReDim FieldC(ClNum, ClNum)
        For indxlooping = 1 To Clfin
            For n = 1 To 5
                FieldC(indxlooping, n) = 0
                For pidx = 1 To CLv(indxlooping, n) - 1
                    FieldC(indxlooping, n) += cln(pidx)
                Next pidx
                FieldC(indxlooping, n) += antCLv(indxlooping, n)
            Next n
        Next indxlooping
        ReDim K(Clfin)
        ReDim t(0)

        Dim size_indexs As Integer

        ' Each read takes the largest whole number of records that fits in 32768 bytes; with
        ' 100-byte records that is 32700 bytes, or 327 records.
        size_indexs = (32768 \ renclv_key_ln) * renclv_key_ln
        FileClose(finum)
        SR(finum)
        ' The data file is reopened with default sharing for the scan, where the earlier open was
        ' shared.
        FileOpen(finum, FileName & ".NSd", OpenMode.Binary, OpenAccess.Default, OpenShare.Default)

        Dim rd, loflo As Integer
        rd = LOF(finum)

        ' loflo, the whole-record count, is the base of the percentage passed to Progress.
        loflo = rd \ renclv_key_ln
        Seek(finum, 1)   'POSICIONOS EL REGISTRO DE DATOS

        Dim aux_t1000 As String

        aux_t1000 = Space(4)
        ' From here on, errors are not retried; the data file is closed and they go to the caller.
        On Error GoTo cierra
        Do While rd > 0   'VAMOS A RECORRER CADA RENGLON DE LAS CLAVES INDEXADAS
            ' The last block shrinks to the bytes left. Bytes past the last whole record are read
            ' but not scanned, so a 250-byte remainder with 100-byte records yields two records.
            If rd < size_indexs Then
                size_indexs = rd
            End If
            reg_bufferizados = size_indexs \ renclv_key_ln
            t(0) = Space(size_indexs)
            FileGet(finum, t(0))   'BUFFEILZAMOS EL INDICE PRINCIPAL PARA OBTENER LA CLAVE PRIMARIA DEL REGISTRO DE DATOS

            For FilePos = 0 To reg_bufferizados - 1
                ' regk is the 1-based number of the record across all blocks, since it is not
                ' reset per block.
                regk += 1
                pos1 = FilePos * renclv_key_ln
                ' A record whose first seven characters are ANULADO gets no keys; its number goes
                ' to save_deleted_key instead.
                If Mid(t(0), pos1 + 1, 7) = "ANULADO" Then
                    save_deleted_key(regk)
                    loflodmgr = get_next_available_key()
                    mh.nreg_counter += 1
                Else
                    ' Each key joins its parts in order until the first part of length zero, then
                    ' is uppercased.
                    For n = 1 To Clfin
                        K(n) = ""   'Ponemos limpio el registro
                        For pidx = 1 To 5
                            If auxCLv(n, pidx) = 0 Then Exit For
                            'SE OBTIENEN LOS DATOS DE LA CLAVES---------
                            K(n) = K(n) & Mid(t(0), pos1 + FieldC(n, pidx), auxCLv(n, pidx))
                        Next pidx
                        K(n) = UCase(K(n))
                    Next n
                    ' insert_keys receives the keys for indexes 1 to Clfin together.
                    insert_keys(K)
                End If
            Next FilePos

            rd -= size_indexs

            ' Progress is raised once per block with the percentage of records read, so 327 of
            ' 1000 records gives 32.
            RaiseEvent Progress(regk * 100 \ loflo)
        Loop

        If InMemory Then
            ' The page position moves on by one page before the in-memory data is written to
            ' Key_File.
            NextPagePos += PageSize
            DumpToDisk(Key_File)
        End If

        FileClose(finum)
        Exit Sub
cierra:
        ' The error is raised again with its own number and text, so the caller sees the original
        ' failure once the data file is closed.
        FileClose(finum)
        Err.Raise(Err.Number, , Err.Description)
reintenta:
        ' An Err.Raise inside this handler goes to the caller, not back into the handler.
        If Err.Number = 75 Then Err.Raise(Err.Number, , Err.Description)
        faill += 1
        If faill > ClNum Then
            ' 50227 carries the last error's text, and the table file is closed before it is
            ' raised.
            FileClose(indtab)
            Err.Raise(50227, , Err.Description)
        End If
        Resume

    End Sub

End Class
