Option Strict Off

Imports System.IO
Imports System.Math

Imports Microsoft.VisualBasic.CallType

Partial Public Class NSFile
    ' CC: Número de caracteres acumulados por campo
    ' D : Descripción del campo (ASCII del tipo)
    ' O : posición del campo dentro del registro
    ' Error : Variable que contiene el error producido:
    '    0: No hay error
    '    1: No existe el fichero T
    '    2: No existe el fichero .N
    '    3: Campo no definido ó incorrecto
    '    4: El procesamiento NO es de esta tabla
    '    5: El proceso no es válido para ser utilizado por FGet
    '    6: No coincide longitud de registro con el de la tabla
    '    7: No hay suficiente memoria para buffer de Update o Insertar
    '    8: Error de solicitud de información

#Region "FilterOrProcess"

    ''' <summary>
    ''' Splits Parametros into a field, an operator and a filter text, then either walks the index
    ''' or scans every record. Matching 1-based record numbers are appended to NNregs, which is also
    ''' returned. Scans yield ascending record numbers; index walks yield index order, which is
    ''' descending for operators 2 and 5.
    ''' </summary>
    Private Function FilterOrProcess(ByVal Parametros As String,
      ByRef NNregs As ArrayList) As ArrayList

        Dim Field As Integer
        Dim op As Integer, CVal As Short
        Dim a As Boolean, i As Integer
        Dim sFiltro As String = "", Fvalue As Single
        Dim Filter As Boolean = False
        Dim cPos As Integer
        Dim maxx As Integer
        Dim IVal As Integer, DVal As Double, DtVal As DateTime

        ' Busca el punto de entrada
        FilterGetCondition(Parametros, Field, op, sFiltro)

        ' Field -1 skips the typed conversion. A filter text that does not convert to the field's
        ' type throws here, before any record is read.
        If Field <> -1 Then
            Select Case D(Field)
                Case 1
                    CVal = CType(sFiltro, Short)
                Case 2, 6
                    Fvalue = CType(sFiltro, Single)
                Case 4
                    IVal = CType(sFiltro, Integer)
                Case 3, 7, 80 To 85
                    DVal = CType(sFiltro, Double)
                Case 65 ' FEC_HORA
                    DtVal = CType(sFiltro, Date)
            End Select
        End If

        Dim percent As Boolean = False
        Dim Stepp As Integer

        ' Por criterios de rendimiento si el fichero es grande se saca
        ' cuanto queda porcentualmente (cada 1% aprox)
        If CType(LOF(FI) / REGLEN, Double) > 2000 Then
            percent = True
            Stepp = CType(LOF(FI) / REGLEN * 0.01, Integer)
        End If

        ' Comprobar si la condición está indexada.
        If Field > 0 Then
            ' The index is used only for a field above 0 flagged in m_IsPrimaryIndex. For LIKE it
            ' is kept when the pattern starts with "?" or holds a "*" without both starting and
            ' ending with one. "*abc*", or a pattern with no "*", falls through to the full scan.
            If m_IsPrimaryIndex(Field) > 0 Then
                Filter = True
                If op = 6 Then
                    If sFiltro.StartsWith("*") And sFiltro.EndsWith("*") Then
                        Filter = False
                    ElseIf sFiltro.StartsWith("?") Then
                    ElseIf sFiltro.IndexOf("*") = -1 Then
                        Filter = False
                    End If
                End If
            End If
        End If

        If Filter = True Then
            Select Case op
                Case 1    ' Previous to
                    ' Select the previous block of the pages block
                    ' Then check the pages until it finds a key greater or equal than the provided key

                    ' Find the next page, after that we'll have knowledge
                    ' of all registers in the previous page and the
                    ' first of the new found page
                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & sFiltro

                    Fabsp()

                    ' Erro 15 and 16 are kept, so the loop below adds nothing. Every other code
                    ' except 12 is cleared, so the walk starts from the current record.
                    Select Case Erro
                        Case 12  '1.1.22z2000 Modificación para tablas sin .G
                            ' Points under the smallest key
                            ' It's ncessary to get one register
                            Me.text = "N\" & FI
                            Fabsp()

                        Case 15, 16

                        Case Else
                            Erro = 0
                    End Select

                    If NREG = 0 Then
                        Me.text = "N\" & FI
                        Fabsp()
                    End If

                    ' From here we'll do ever FGet.. not a search, so no time lost
                    Do While Erro = 0
                        FilterCount1 = 1
                        ' Every record from the current one onward is added until the "N" step
                        ' sets a nonzero Erro.
                        NNregs.Add(NREG)
                        Me.text = "N\" & FI
                        Fabsp()
                    Loop

                    Erro = 0

                Case 2    ' Next Equal
                    ' Looking for the block with the coincidence or the block
                    ' just after the coincidence (different key)
                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & VariosIdx.UpOne(sFiltro)

                    Fabsp()

                    ' Erro 13 and 16 end the loop below at once with nothing added. Any code other
                    ' than 0, 13 and 16 is cleared, so the walk starts from the current record.
                    Select Case Erro
                        Case 0, 13, 16
                            ' OK, No error, not found, end of table

                            ' Nothing to do
                        Case Else
                            ' Gotcha!
                            Erro = 0
                    End Select

                    ' Now we have the First Register of the interval
                    ' It could be a register that not meet the criteria
                    Do While Erro = 0
                        NNregs.Add(NREG)  ' clave
                        ' Walks backwards with "P", so results come in descending index order.
                        Me.text = "P\" & FI
                        Fabsp()
                    Loop

                    Erro = 0

                Case 3    ' Equal
                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & Trim(sFiltro)

                    Fabsp()

                    ' Now we have the register (first)
                    ' Check it to see if its meets the criteria
                    ' It's necesary to loop because it's possible
                    ' has several records that meets the criteria
                    Do While Erro = 0
                        Dim tempValue As String = GetField(NREG, Field, False)
                        ' The field is upper-cased but sFiltro is compared as given, so only an
                        ' upper-case filter can match. A field reading "ANULADO" is stepped over
                        ' without ending the run; any other non-matching value ends it.
                        If tempValue.ToUpper = sFiltro Then
                            ' AddRegs applies the StartPos and MaxRegs window; False means the
                            ' window is full.
                            If Not AddRegs(NNregs, NREG) Then Exit Do
                            Me.text = "N\" & FI
                            Fabsp()
                        ElseIf tempValue = "ANULADO" Then
                            Me.text = "N\" & FI
                            Fabsp()
                        Else
                            Exit Do
                        End If
                    Loop


                Case 4 ' Next different to
                    ' Looking for the block with the coincidence or the block
                    ' just after the coincidence (different key)

                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & sFiltro
                    Fabsp()

                    Select Case Erro
                        Case 15, 16
                            'Found or Not found if it's same value,Not found if none higher
                        Case Else
                            Erro = 0
                            ' Now we have the First Register of the first different to the key
                            ' Must be a register but let's check if it meets the criteria
                    End Select

                    Do While Erro = 0
                        ' Once one record is above sFiltro, every later record in the walk is
                        ' added without comparing.
                        If Not a Then
                            If GetField(NREG, Field, False) > sFiltro Then
                                a = True
                                NNregs.Add(NREG)
                            End If
                        Else
                            NNregs.Add(NREG)
                        End If

                        Me.text = "N\" & FI
                        Fabsp()
                    Loop

                    Erro = 0

                Case 5 ' Previous different to
                    ' Looking for the first of the parameters value
                    ' and begins to eval in the right-left hand

                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & sFiltro

                    Fabsp()

                    Select Case Erro
                        Case 0, 13, 16
                            ' OK, No error, not found, end of table

                        Case Else    ' Gotcha!
                            Erro = 0
                    End Select

                    Do While Erro = 0
                        ' Mirror of case 4: walking backwards with "P", the first record below
                        ' sFiltro sets a, and every earlier record is then added without
                        ' comparing.
                        If Not a Then
                            If GetField(NREG, Field, False) < sFiltro Then
                                a = True
                                NNregs.Add(NREG)
                            End If
                        Else
                            NNregs.Add(NREG)
                        End If

                        Me.text = "P\" & FI
                        Fabsp()
                    Loop

                    Erro = 0
                Case 6 ' LIKE
                    Dim cSearch As String
                    cSearch = VariosIdx.CleanCondition2(sFiltro)

                    Me.text = "G\" & m_IsPrimaryIndex(Field) & "\" & FI & "\" & cSearch
                    Fabsp()

                    ' If the key search exists, it is substituted by similar or minor value
                    ' Only in the case that the search is by null account
                    If Erro <> 0 Then
                        ' A failed lookup is ignored only when the cleaned condition is blank. The
                        ' walk then starts from the current record, or after one "N" step when
                        ' NREG is 0.
                        If cSearch.Trim = "" Then
                            Erro = 0
                            If NREG = 0 Then
                                ' Points under the smallest key
                                ' It's necessary to look for a register
                                Me.text = "N\" & FI
                                Fabsp()
                            End If
                        End If
                    End If

                    ' We have the next register meeting with the beggining of the criteria.
                    Do While Erro = 0
                        ' Stops at the first record that fails Like, so only the run following the
                        ' lookup position is returned.
                        If (GetField(NREG, Field, False) Like sFiltro) Then
                            If Not AddRegs(NNregs, NREG) Then
                                Exit Do
                            End If
                            Me.text = "N\" & FI
                            Fabsp()
                        Else
                            Exit Do
                        End If
                    Loop

            End Select
            Return NNregs
        End If

        ' The criteria field is not a key of the index
        ' We must evaluate every register.
        Select Case op
            Case 1 ' Previous to
                ' CType rounds the quotient: LOF 260 with REGLEN 100 gives 3 here, while LOF(FI) \
                ' REGLEN, used in later cases, gives 2.
                maxx = CType(LOF(FI) / REGLEN, Integer)
                cPos = 1

                Do While cPos <= maxx
                    a = False
                    ' Operator 1 adds values greater than or equal to the filter. Operators 2, 4
                    ' and 5 below use <=, > and <. Type 62 never matches in these four.
                    Select Case D(Field)
                        Case 1
                            If GetShort(cPos, Field) >= CVal Then a = True
                        Case 2, 6
                            If GetSingle(cPos, Field) >= Fvalue Then a = True
                        Case 3, 7, 80 To 85
                            If GetDouble(cPos, Field) >= DVal Then a = True
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) >= IVal Then a = True
                        Case 62
                        Case 65    ' Date
                            If GetDateTime(cPos, Field) >= DtVal Then a = True
                        Case Else    ' A string
                            If GetField(cPos, Field, False) >= sFiltro Then a = True
                    End Select
                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        ' cPos / Stepp is exact here because cPos is a multiple of Stepp.
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(CType(cPos / Stepp, Integer))
                    End If
                    cPos += 1
                Loop


            Case 2 ' Next Equal
                maxx = CType(LOF(FI) / REGLEN, Integer)
                cPos = 1

                Do While cPos <= maxx
                    a = False

                    Select Case D(Field)
                        Case 1
                            If GetShort(cPos, Field) <= CVal Then a = True
                        Case 2, 6
                            If GetSingle(cPos, Field) <= Fvalue Then a = True
                        Case 3, 7, 80 To 85
                            If GetDouble(cPos, Field) <= DVal Then a = True
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) <= IVal Then a = True
                        Case 65    ' Date
                            If GetDateTime(cPos, Field) <= DtVal Then a = True
                        Case 62
                        Case Else    ' A string
                            If GetField(cPos, Field, False) <= sFiltro Then a = True
                    End Select

                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(CType(cPos / Stepp, Integer))
                    End If
                    cPos += 1
                Loop

            Case 3 ' Equal
                Select Case D(Field)
                    Case 1 To 4, 6, 7, 80 To 85
                        ' Numeric types are searched with a binary comparison; every other type is
                        ' searched case-insensitively.
                        NNregs = DoSearch(Field, CorrectType(Field, sFiltro), NNregs, False)
                    Case Else
                        NNregs = DoSearch(Field, CorrectType(Field, sFiltro), NNregs, True)
                End Select
            Case 4 ' Next different to
                maxx = CType(LOF(FI) / REGLEN, Integer)
                cPos = 1

                Do While cPos <= maxx
                    a = False

                    Select Case D(Field)
                        Case 1 ' short
                            If GetShort(cPos, Field) > CVal Then a = True
                        Case 2, 6 ' single, currency
                            If GetSingle(cPos, Field) > Fvalue Then a = True
                        Case 3, 7, 80 To 85 ' double
                            If GetDouble(cPos, Field) > DVal Then a = True
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) > IVal Then a = True
                        Case 65    ' Date
                            If GetDateTime(cPos, Field) > DtVal Then a = True
                        Case 62
                        Case Else    ' A string
                            If GetField(cPos, Field, False) > sFiltro Then a = True
                    End Select

                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(cPos \ Stepp)
                    End If
                    cPos += 1
                Loop

            Case 5 ' Previous different to
                maxx = LOF(FI) \ REGLEN
                cPos = 1

                Do While cPos <= maxx
                    a = False
                    Select Case D(Field)
                        Case 1 ' short
                            If GetShort(cPos, Field) < CVal Then a = True
                        Case 2, 6 ' single, currency
                            If GetSingle(cPos, Field) < Fvalue Then a = True
                        Case 3, 7, 80 To 85 ' double
                            If GetDouble(cPos, Field) < DVal Then a = True
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) < IVal Then a = True
                        Case 65    ' Date
                            If GetDateTime(cPos, Field) < DtVal Then a = True
                        Case 62
                        Case Else    ' A string
                            If GetField(cPos, Field, False) < sFiltro Then a = True
                    End Select

                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(cPos \ Stepp)
                    End If
                    cPos += 1
                Loop

            Case 6 ' Like
                ' Field -1 searches every field through DoSearch with key 0, then every type 62
                ' field, merging the results. DoSearch reads the file front to back, so its list
                ' is in file order, which MergeNNregs needs for its first argument.
                If Field = -1 Then
                    Field = 0
                    NNregs = DoSearch(Field, VariosIdx.CleanCondition(sFiltro), NNregs, True)
                    Dim NNregsMem As New ArrayList
                    For i = 1 To TP
                        If D(i) = 62 Then
                            NNregsMem = DoSearchMem(i, VariosIdx.CleanCondition(sFiltro), NNregsMem)
                            NNregs = MergeNNregs(NNregs, NNregsMem)
                        End If
                    Next
                ElseIf Field = 0 Then
                    NNregs = DoSearch(Field, VariosIdx.CleanCondition(sFiltro), NNregs, True)
                Else
                    Select Case D(Field)
                        Case 62
                            NNregs = DoSearchMem(Field, VariosIdx.CleanCondition(sFiltro), NNregs)
                        Case Else
                            ' A "?" forces reading every record and applying Like directly.
                            ' Otherwise DoSearch narrows the set by text, and Like on the
                            ' upper-cased field keeps the matches.
                            If sFiltro.Contains("?") Then
                                maxx = LOF(FI) \ REGLEN
                                cPos = 1

                                Do While cPos <= maxx
                                    a = True
                                    If GetField(cPos, Field, True) Like sFiltro Then NNregs.Add(cPos)
                                    If percent = True Then
                                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(CType(cPos / Stepp, Integer))
                                    End If
                                    cPos += 1
                                Loop
                            Else
                                NNregs = DoSearch(Field, VariosIdx.CleanCondition(sFiltro), NNregs, True)
                                Dim NNregsLike As New ArrayList
                                For Each reg As Integer In NNregs
                                    If UCase(GetField(reg, Field, False)) Like sFiltro Then NNregsLike.Add(reg)
                                Next
                                NNregs = NNregsLike
                            End If
                    End Select
                End If

            Case 7 ' <>
                sFiltro = Trim(sFiltro)
                maxx = LOF(FI) \ REGLEN
                cPos = 1

                Do While cPos <= maxx
                    a = True
                    ' Every record is added unless its value equals the filter; type 62 is
                    ' compared as text here.
                    Select Case D(Field)
                        Case 1 ' short
                            If GetShort(cPos, Field) = CVal Then a = False
                        Case 2, 6 ' single, currency
                            If GetSingle(cPos, Field) = Fvalue Then a = False
                        Case 3, 7, 80 To 85 ' double
                            If GetDouble(cPos, Field) = DVal Then a = False
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) = IVal Then a = False
                        Case 65    ' Date
                            If GetDateTime(cPos, Field) = DtVal Then a = False
                        Case Else    ' A string
                            If GetField(cPos, Field, True) = sFiltro Then a = False
                    End Select

                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(CType(cPos / Stepp, Integer))
                    End If
                    cPos += 1
                Loop

            Case 8 ' CINS
                Dim MyDouble As Double = CType(Trim(sFiltro), Double)
                maxx = LOF(FI) \ REGLEN
                cPos = 1

                Do While cPos <= maxx
                    a = False
                    Select Case D(Field)
                        Case 1 ' short
                            If GetShort(cPos, Field) = CVal Then a = True
                        Case 2, 6 ' single, currency
                            If GetSingle(cPos, Field) = Fvalue Then a = True
                        Case 4    ' Integer
                            If GetInteger(cPos, Field) = IVal Then a = True
                        Case 3, 7, 80 To 85 ' double
                            If GetDouble(cPos, Field) = MyDouble Then a = True
                    End Select

                    If a Then NNregs.Add(cPos)
                    If percent = True Then
                        If (cPos Mod Stepp) = 0 Then RaiseEvent Progress(CType(cPos / Stepp, Integer))
                    End If
                    cPos += 1
                Loop

            ' Operator 9 adds nothing.
            Case 9
        End Select

        Return NNregs
    End Function

    '****************************************************************************
    '* Mezcla dos listas de registros en una sola, ordenada
    '****************************************************************************
    Private Function MergeNNregs(ByVal Nregs1 As ArrayList, ByVal Nregs2 As ArrayList) As ArrayList
        ' Nregs1 must already be ascending; Nregs2 is copied and sorted. A value present in both
        ' lists is emitted once, but repeats within one list are kept. Example: {2, 5, 9} and {5,
        ' 3} give {2, 3, 5, 9}.
        Dim Resultados As New ArrayList
        Dim n As NQSort = New NQSort
        Dim pos2 As Integer
        Dim value As Integer
        Dim coin() As Integer
        ' coin is filled from index 1; index 0 is left at 0.
        ReDim coin(Nregs2.Count)

        For Each coinint As Integer In Nregs2
            pos2 += 1
            coin(pos2) = coinint
        Next

        coin = n.SortLong(coin)
        pos2 = 1
        For Each coinint As Integer In Nregs1
            value = coinint
            If pos2 <= UBound(coin) Then
                If value < coin(pos2) Then
                    Resultados.Add(value)
                ElseIf value = coin(pos2) Then
                    Resultados.Add(value)
                    pos2 += 1
                Else
                    ' Avanzar hasta el primero que supera o es igual que el
                    ' elemento de la primera lista
                    Do While coin(pos2) < value
                        Resultados.Add(coin(pos2))
                        pos2 += 1
                        If pos2 > UBound(coin) Then
                            Exit Do
                        End If
                    Loop

                    ' Añadir el elemento
                    Resultados.Add(value)

                    ' si era igual hay que avanzar otro
                    If pos2 <= UBound(coin) Then
                        If value = coin(pos2) Then
                            pos2 += 1
                        End If
                    End If
                End If
            Else
                Resultados.Add(value)
            End If
        Next

        ' Añadir el resto
        Do While pos2 <= UBound(coin)
            Resultados.Add(coin(pos2))
            pos2 += 1
        Loop

        Return Resultados
    End Function

#End Region

    '****************************************************************************
    '* AddRegs increases counter of records that meet mandatory filter and
    ' determine if it should be include or pushed to be included later (if
    ' STARTPOS was specified)
    ' Returns False if we have counted MAXREGS qty to instruct caller
    ' to exit search loop
    '****************************************************************************
    Private Function AddRegs(ByRef NNregs As ArrayList, ByVal NNreg As Integer) As Boolean

        ' Example: m_StartPos 10 and m_MaxRegs 5 skip the first 10 matches, add matches 11 to 15,
        ' and return False on the 16th. The counters are not reset here, so they must be cleared
        ' before each search.
        FilterCount1 += 1
        If FilterCount1 > m_StartPos Then
            FilterCount2 += 1
            If FilterCount2 > m_MaxRegs Then
                Return False
            End If
            NNregs.Add(NNreg)
        End If
        Return True
    End Function
    '****************************************************************
    '* Utilizada únicamente por Filter para devolver el número
    '* ordinal de los registros que han encajado con la condición
    '* de la función.
    '****************************************************************
    Private Function DoSearch(ByVal KeyField As Integer, ByVal SearchTxt As String, ByVal NNregs As ArrayList, ByVal IsText As Boolean) As ArrayList
        Dim co, MAXM, CM As Integer
        Dim Fact, Resto As Integer
        Dim BUFFER As String
        Dim ct As Integer
        Dim Cl, NBlock As Integer
        Dim s As String
        Dim L As Integer
        Dim NBlock3 As Integer
        Dim cPos As Integer

        Dim COMMPAT As CompareMethod

        If IsText Then
            COMMPAT = CompareMethod.Text
        Else
            COMMPAT = CompareMethod.Binary
        End If

        ' leer del fichero N lineas enteras sin separar los registros

        MAXM = CType(32767 / REGLEN, Integer) ' Numero maximo de registros que puede tener un string
        ' Chunks hold whole records, so every chunk starts on a record boundary. Example: REGLEN
        ' 100 gives MAXM 328 (CType rounds 327.67) and CM 32800 characters.
        CM = MAXM * REGLEN
        BUFFER = Space(CM)

        Seek(FI, 1)

        cPos = 1
        If KeyField = 0 Then
            ' Cuando SOLO existe un indice

            ' Y se produce un numero desconocido de lecturas del fichero N
            ' Proceso de búsqueda para ficheros N sin campo indexado
            Do While cPos < LOF(FI)

                FileGet(FI, BUFFER, cPos)

                co = 1

                Do While True

                    co = InStr(co, BUFFER, SearchTxt, COMMPAT)

                    If co = 0 Then Exit Do

                    NBlock = CType(cPos + co - 2, Integer) \ REGLEN + 1

                    ' The offset passed is the match position within its record, counted from 1.
                    ' Example: REGLEN 100, match at file byte 250 gives record 3, offset 50.
                    If InBounds(CType(cPos + co - 1 - (NBlock - 1) * REGLEN, Long), Len(SearchTxt)) = True Then
                        ' Se almacena sólo el número de registro
                        NNregs.Add(NBlock)
                    End If
                    ' Whether or not the hit was added, the search resumes at the first byte of
                    ' the record after NBlock.
                    co = NBlock * REGLEN - cPos + 2
                Loop
                cPos += CM
            Loop

        Else
            ' -- Cuando SI existen varios índices ------------------------------------

            ' resulta interesante comprobar si el campo sobre el que buscamos
            ' es exactamente el de indexacion, siendo practicamente seguro que lo es

            Do While cPos < LOF(FI)

                FileGet(FI, BUFFER, cPos)

                co = 1

                Do While True

                    ' Encontrar una coincidencia
                    co = InStr(co, BUFFER, SearchTxt, COMMPAT)

                    If co = 0 Then Exit Do

                    ' Calcular el numero de nodo en el que se encuentra (valor de LVL2 + 1)
                    NBlock = CType(cPos + co, Integer) \ REGLEN + 1

                    ' Buscar la dirección donde está la clave completa y comprobar
                    ' que la dirección es ésta (si no es puede ser coincidencia)

                    l = co + cPos - (NBlock - 1) * REGLEN - 1

                    ' Verificar si pasa al nodo anterior si ha copiado una
                    ' palabra a otro nodo
                    NBlock3 = NBlock
                    ' A match in the last two bytes of a record yields NBlock one too high and l
                    ' of 0 or -1; this moves both back. Example: REGLEN 100, byte 99 gives NBlock
                    ' 2 and l -1, corrected to record 1, offset 99. NBlock3 keeps the uncorrected
                    ' number for resuming.
                    If l < 1 Then
                        l = REGLEN + l
                        NBlock3 = NBlock
                        NBlock = NBlock - 1
                    End If
                    ' O(KeyField + 1) must exist, so KeyField cannot be the last entry of O.
                    If l > O(KeyField) And (l + Len(SearchTxt) <= O(KeyField + 1) + 1) Then ' Empieza en el campo correcto y no pasa
                        ' del campo, contando el caracter al final de campo --
                        ' por un lado el buscado ha de empezar en el campo correcto y
                        ' lo puede contener, esto es (l >= o(KeyField) ya que existe otra palabra
                        ' seguida de un separador)

                        ' por otro lado l + len(searchtxt) <= O(KeyField + 1) para evitar
                        ' el caso de que empiece y acabe en el mismo campo pero pase al siguiente
                        ' caso "*codigo*codigo"

                        ' Se almacena sólo el número de registro
                        NNregs.Add(NBlock)
                        co = NBlock3 * REGLEN - cPos
                    Else
                        ' A rejected hit advances one character, so a later hit in the same record
                        ' can still be found.
                        co = co + 1
                    End If
                Loop
                cPos += CM
            Loop
        End If

        Return NNregs

    End Function

    ' 21-08-2003 Tarea 2702 Limits return if file 1 register, 2 registers or more
    Private Function InBounds(ByVal OffSet As Long, ByVal Length As Long) As Boolean
        ' Walks the widths in CC, counting from 1, to find the field holding OffSet. The match may
        ' end at most one character past that field's last character. An offset past every field
        ' returns False. Example: with CC(1) 10, offset 5 passes with length 7 and fails with
        ' length 8.
        Dim Y As Integer
        Dim offsetN As Integer = 1

        For Y = 0 To TP - 1
            offsetN += CC(Y + 1)
            If OffSet < offsetN Then
                If OffSet + Length < offsetN + 2 Then
                    Return True
                End If
                Return False
            End If
        Next Y
    End Function

    '****************************************************************************
    '* Similar a doSearch sólo que la búsqueda se hace en el fichero de acceso
    '* (.nsw) de la tabla.
    '*
    '* El algoritmo de búsqueda es el siguiente:
    '*
    '* Abrir el fichero de acceso
    '* Para cada bloque de acceso, mirar cada registro de acceso correcto
    '* y buscar coincidencias.
    '*
    '* Al buscar registros se encontraran todos aquellos comprendidos
    '* en el mismo bloque de memoria.
    '* Cuando no se encuentren coincidencias se lee un nuevo bloque de memoria
    '****************************************************************************
    Private Function DoSearchMem(ByVal KeyField As Integer, ByVal SearchTxt As String, ByVal NNregs As ArrayList) As ArrayList
        Dim Y, co, CM, ILoc, IOff, IVal, iPos As Integer
        Dim ST As String
        Dim BUFFER As String
        Dim fv As Boolean
        Dim Last As Integer
        Dim cPos, iRel As Integer

        ' Reads at most 65536 characters per pass. A shorter file is read in one buffer, and an
        ' empty file skips the loop.
        CM = 65536

        ' Abrir el fichero .NSW
        Y = FreeFile()
        FileOpen(Y, Direc & Me.m_TableName & Comun & ".nsw", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)

        ' Leer el fichero .NSW bloque bloque
        If CM > LOF(Y) Then CM = CType(LOF(Y), Integer)
        BUFFER = Space(CM)

        Seek(Y, 1)
        cPos = 1

        Do While (cPos < LOF(Y))
            FileGet(Y, BUFFER, cPos)

            ' Matches are accepted only up to 8 characters before the last 0xFF, so an entry cut
            ' off at the buffer end is handled on the next read. The last block, and a buffer with
            ' no 0xFF, are searched in full.
            ILoc = InStrRev(BUFFER, CChr(&HFF), , CompareMethod.Binary) - 8
            If ILoc < 1 Or fv Or LOF(Y) <= cPos + Len(BUFFER) Then ILoc = Len(BUFFER)

            co = 1

            Do While True

                ' Encontrar una coincidencia
                iPos = InStr(co, BUFFER, SearchTxt, CompareMethod.Text)
                If iPos = 0 Or iPos > ILoc Then Exit Do

                ' Buscar el primer ffh por encima de la coincidencia
                IOff = InStrRev(BUFFER, CChr(&HFF), iPos, CompareMethod.Binary)

                ' The 4 bytes before the 0xFF preceding a hit hold a record number. It counts only
                ' if that record's key field, read with CVL, points back to this entry's position
                ' in the .nsw file.
                If IOff > 4 Then ' Hay registro del que leer la clave

                    ' Leer la clave y la dirección del registro después
                    IVal = CVDMKD.CVL(Mid(BUFFER, IOff - 4, 4))

                    ' Si no existe o está vacío.. tema solucionado
                    If CVDMKD.CVL(Me.GetField(IVal, KeyField, False)) = cPos + IOff - 9 Then
                        ' Evitar agregar al array el registro de la misma clave
                        ' que el último (condición de marca no añade nada)
                        If Not (Last = IVal) Then

                            ' Si es menor o igual a la última marca se incluye
                            If IVal <= CType(LOF(FI) / REGLEN, Double) Then
                                ' Only consecutive repeats of one record are skipped. Record
                                ' numbers beyond the data file's record count are ignored.
                                NNregs.Add(IVal)
                            End If

                        End If
                        Last = IVal  ' registro indexado \ campos_indexado
                    End If

                End If

                ' Buscar una posible coincidencia a partir del primer FFH
                co = InStr(iPos, BUFFER, CChr(&HFF), CompareMethod.Binary) - 8
                ' Moves co past iPos so the search keeps going forward; when no later 0xFF exists
                ' the block ends.
                Do While (co <= iPos)
                    If co > 0 Then
                        iPos = iPos + 1
                        co = InStr(iPos, BUFFER, CChr(&HFF), CompareMethod.Binary) - 8
                    Else
                        Exit Do
                    End If
                Loop
                If co <= 0 Then Exit Do
            Loop

            ' ¿Hay que procesarlo?
            If fv Then
                Exit Do
            End If


            ' The next read starts 8 characters before the last 0xFF, so the trailing partial
            ' entry is read again whole.
            iRel = InStrRev(BUFFER, CChr(&HFF), , CompareMethod.Binary) - 8
            If iRel < 1 Then
                ' No hay ffh : Se ignora el último código antes de RelBlock
                cPos = cPos + Len(BUFFER)
            Else
                ' Hay final de registro: RelBlock + primer FFH antes del 4
                cPos = cPos + iRel
            End If

            ' Si es el último bloque ajustarlo (No exceder en el búfer)
            If CType(LOF(Y), Integer) - cPos > 0 Then
                ' When the next full read would pass end of file, the buffer is shrunk to the
                ' remaining length and fv marks it as the last pass.
                If cPos + Len(BUFFER) > LOF(Y) Then
                    BUFFER = Space(CType(LOF(Y), Integer) - cPos + 1)
                    fv = True
                End If
            End If
        Loop

        FileClose(Y)

        Return NNregs

    End Function
End Class
