' Maintains a table of fixed-length records of REGLEN bytes, with sidecar files for memo text
' (.nsw) and image data (.nsy). RebuildOld copies the data file into a "ZZ" twin, keeping only
' records that pass a first-field check, and swaps that twin in. It then deletes the .nsc file,
' reopens the table and rewrites memo blocks into a fresh memo file. The seek methods put a
' command string in text, call Fabsp, and read the outcome from Erro and NREG. Update writes
' edited fields into record NREG; memo fields go through UpdateMemo and PutMemo, which append
' blocks whose offsets GetMemo later follows.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports CDatos
Imports NSFileControl.[Global]
Imports CVDMKD
Imports System.Reflection.Emit
Partial Public Class NSFile

  Private Function RebuildOld() As Integer
    Dim SesionIniciada As Boolean, AuxComun As String = ""
    Dim aasd As Integer, i As Integer, j As Integer, BufEntrada As String, BufSalida As String
    Dim k As Integer, L As Integer, Esta As Boolean, CONT As Integer

    ' Asc(File_Name) = 0 catches a name that begins with a null character, which counts as no open
    ' table.
    If File_Name = "" OrElse Asc(File_Name) = 0 Then
      Err.Raise(50230, , "Base de datos no abierto")
      Exit Function
    End If
    text = "K" : Fabsp()
    ' If the data file does not exist, the rebuild is skipped and only the .nsc deletion and
    ' reopen below run.
    If Len(Dir(Direc & File_Name & Comun & ".nsd", vbNormal)) <> 0 Then
      If UCase(File_Name) = "INMO2" Then
        SesionIniciada = True
      End If
      ' An empty data file is deleted along with its .nsc instead of being rebuilt; from here on,
      ' On Error Resume Next lets later failures pass silently.
      If FileLen(Direc & File_Name & Comun & ".nsd") = 0 Then
        FileClose()
        Kill(Direc & File_Name & Comun & ".nsd")
        On Error Resume Next
        If Len(Dir(Direc & File_Name & Comun & ".nsc", vbNormal)) <> 0 Then Kill(Direc & File_Name & Comun & ".nsc")
      Else
        file(FI, File_Name, 0, "", OpenAccess.Default)
        On Error Resume Next
        ' The whole file is locked so the copy sees a stable file; if the lock fails, FI is closed
        ' and the lock error is raised again with its own number.
        Lock(FI)
        If Err.Number <> 0 Then
          Dim nErrLock As Integer = Err.Number
          FileClose(FI)
          On Error GoTo 0
          Err.Raise(nErrLock, , "No se puede Rebuild si el archivo está en uso por otro usuario")
          Exit Function
        End If
        ' Comun is switched to "ZZ" so the next file() call opens the twin; the real suffix is
        ' kept in AuxComun and restored once the rename is done.
        AuxComun = Comun
        Comun = "ZZ"
        ' Any existing ZZ file is deleted so the copy starts from an empty output.
        If Len(Dir(Direc & File_Name & "ZZ.NSd", vbNormal)) > 0 Then Kill(Direc & File_Name & "ZZ.NSd")
        aasd = FreeFile()
        file(aasd, File_Name, 0, "", OpenAccess.Default)
        ' Picks the first-field check used below: D(1) of 8 or 20 allows only digits and spaces,
        ' and any other value allows printable ASCII 32 to 126.
        Select Case D(1)
          Case 8, 20 : SesionIniciada = False
          Case Else : SesionIniciada = True
        End Select

        Dim ctregs As Integer
        ' TamCK2 rounds the 63000-byte chunk down to whole records, e.g. REGLEN 128 gives 492 *
        ' 128 = 62976 bytes per read.
        Dim tamaCK As Integer = 63000
        ctregs = LOF(FI) \ REGLEN
        Dim TamCK2 As Integer = (tamaCK \ REGLEN) * REGLEN
        Dim Entrada As Integer = LOF(FI)  'longitud del archivo
        Seek(FI, 1)
        Seek(aasd, 1)
        'lee tamaCK bytes
        Dim sk As Integer
        Dim NNreg As Integer 'redondeo inferior a entero
        Dim j2 As Integer, outk2 As Integer
        Dim j3 As Integer, retorno As Boolean, lngnork As Integer
        Dim t2 As Integer, bb As Integer

        Dim Rebuilded As Integer = 0
        While True
          ' Full chunks are read while more than TamCK2 bytes remain, the last read shrinks to the
          ' remainder, and the loop ends when sk reaches the file length.
          If Entrada - sk > TamCK2 Then
          ElseIf Entrada - sk = 0 Then
            Exit While
          Else
            TamCK2 = Entrada - sk
          End If
          BufEntrada = Space(TamCK2)
          ' FileGet positions are 1-based, hence sk + 1.
          FileGet(FI, BufEntrada, sk + 1)
          sk += TamCK2
          ' A trailing partial record is dropped: with REGLEN 100 and 250 bytes left, NNreg is 2
          ' and the last 50 bytes are never copied.
          NNreg = TamCK2 \ REGLEN
          lngnork = NNreg * REGLEN
          BufSalida = Space(lngnork)
          outk2 = 0
          ' hay que explorar los campos y comprobar que los datos son válidos
          ' para cada tipo de dato
          For j2 = 0 To NNreg - 1
            k = j2 * REGLEN + 1
            ' Records with "ANULADO" at the start of the first field are skipped entirely.
            If Mid$(BufEntrada, k + O(1), 7) <> "ANULADO" Then
              retorno = True
              ' When D(1) is 5, the first field must convert to a date through CFecha; the fields
              ' are loaded only when it does.
              If D(1) = 5 Then
                c(1) = Mid$(BufEntrada, k + O(1), CC(1))
                If Not IsDate(CFecha(c(1))) Then
                  retorno = False
                Else
                  For i = 1 To TP : c(i) = Mid$(BufEntrada, k + O(i), CC(i)) : Next i
                End If
              Else
                If SesionIniciada Then
                  For i = 1 To TP : c(i) = Mid$(BufEntrada, k + O(i), CC(i)) : Next i
                  L = Len(c(1))
                  For j3 = 1 To L : bb = Asc(Mid$(c(1), j3, 1))
                    Select Case bb
                      Case 32 To 126 'nada
                      Case Else : retorno = False
                    End Select
                  Next j3
                Else
                  For i = 1 To TP : c(i) = Mid$(BufEntrada, k + O(i), CC(i)) : Next i
                  L = Len(c(1))
                  For j3 = 1 To L : bb = Asc(Mid$(c(1), j3, 1))
                    Select Case bb
                      Case 48 To 57, 32 'nada
                      Case Else : retorno = False
                    End Select
                  Next j3
                End If
              End If
              If retorno Then
                ' Kept records are packed one after another: t2 is the next output slot, so
                ' dropped records leave no gaps. Bytes outside the O(i)/CC(i) ranges stay as
                ' spaces.
                t2 = outk2 * REGLEN + 1
                outk2 = outk2 + 1  'buenos
                For i = 1 To TP : Mid(BufSalida, t2 + O(i), CC(i)) = c(i) : Next i
              End If
            End If
          Next j2
          Rebuilded = Rebuilded + NNreg
          ' Rebuilded counts records read, including dropped ones, so the percentage follows input
          ' progress.
          RaiseEvent Progress((Rebuilded * 100) \ ctregs)
          BufEntrada = "" 'Liberar buffer
          ' The output buffer is cut to the kept records and written at the current position, so
          ' successive chunks append to the twin.
          BufSalida = Left$(BufSalida, outk2 * REGLEN)
          FilePut(aasd, BufSalida)
        End While
        Unlock(FI)
        text = "K" : Fabsp()
        ' FileClose with no arguments closes every open file, which releases both the original and
        ' the twin before the delete and rename.
        FileClose()
        Kill(Direc & File_Name & AuxComun & ".NSd")
        Rename(Direc & File_Name & "ZZ.NSd", Direc & File_Name & AuxComun & ".NSd")
        Comun = AuxComun
      End If
    End If
    ' Every path ends by deleting the .nsc file and reopening the table with mode 1.
    If Len(Dir(Direc & File_Name & Comun & ".nsc", vbNormal)) <> 0 Then Kill(Direc & File_Name & Comun & ".nsc")
    file(FI, File_Name, 1, "", OpenAccess.Default)

    ' reconstruir ficheros MEMO

    Dim CampoMemo As Integer

    ' Only the first column whose D value is 62 is handled, the same value Update sends to
    ' UpdateMemo.
    For i = 1 To TP
      If D(i) = 62 Then CampoMemo = i : Exit For
    Next i

    If CampoMemo > 0 Then
      Dim xNN As Integer
      xNN = FreeFile()
      SR(xNN)
      FileOpen(xNN, Direc & File_Name & Comun & ".zzz", OpenMode.Binary)

      Dim ct As String
      Dim ct2 As Integer = LOF(FI) \ REGLEN

      ' Each record's memo is read from the current .nsw and re-appended to .zzz with NoSpace, so
      ' it gets no padding. PutMemo stores the new offset in the record, and an empty memo gets
      ' offset 0. .zzz then replaces the memo file.
      For j = 1 To ct2
        ' leer bloque
        ct = GetMemo(j, CampoMemo)
        If Len(ct) > 0 Then PutMemo(j, CampoMemo, ct, True, ".zzz", xNN) Else PutInteger(j, CampoMemo, 0)
      Next j
      FileClose(xNN)
      Kill(Direc & File_Name & Comun & ".NSw")
      Rename(Direc & File_Name & Comun & ".zzz", Direc & File_Name & Comun & ".NSW")
    End If
    Return Erro
errores:
    If Err.Number = 70 Then
      CONT = CONT + 1
      If CONT > 500 Then Err.Raise(Err.Number, , Err.Description)
      Resume
    End If
    Esta = True
    Resume Next
  End Function

  Public Function ReIndex() As Boolean
    text = "K" : Fabsp()
    If Len(Dir(Direc & File_Name & Comun & ".nsc", vbNormal)) <> 0 Then Kill(Direc & File_Name & Comun & ".nsc")
    file(FI, File_Name, 1, "", OpenAccess.Default)
  End Function
  ''' <summary>
  ''' Busca un valor de clave con opciones avanzadas
  ''' </summary>
  Public Function SeekKey(KeyValues() As String, Optional SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
    ' Concatenates all values into one key. A 10-character date goes through LFECHA and an
    ' 8-character date through CFECHA. Any other date form is parsed with CDate, turned into a
    ' short date string and passed to LFECHA.
    Dim NKey As String = ""
    For i As Integer = 0 To UBound(KeyValues)
      If IsDate(KeyValues(i)) Then
        If Len(KeyValues(i)) = 10 Then
          NKey &= LFECHA(KeyValues(i))
        ElseIf Len(KeyValues(i)) = 8 Then
          NKey &= CFECHA(KeyValues(i))
        Else
          NKey &= LFECHA(CDate(KeyValues(i)).ToShortDateString())
        End If
      Else
        NKey &= KeyValues(i)
      End If
    Next
    Return SeekKey(NKey, SeekOption)
  End Function
  Public Function SeekKey(KeyValues As String, Optional SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
    ' Any filter is switched off before seeking.
    m_FilterOn = False
    Dim temp As String = ""
    ' After and Before take KeyValues as a ready position string, the form GetSpecialSeekKeys
    ' builds; the other options get the key padded or converted by FixKey.
    Select Case SeekOption
      Case SeekEnum.adSeekAfter, SeekEnum.adSeekBefore
        temp = KeyValues
      Case Else
        If IsArray(KeyValues) Then
        Else
          temp = FixKey(KeyValues) 'CIFRADO/128B/MAYUSC/FECHA
        End If
    End Select
    Select Case SeekOption
      Case SeekEnum.adseekfirsteq
        ' A seek sends "S\index\FI\key"; on error both the result and NREG are set to 0.
        text = "S\" & m_index & "\" & FI & "\" & temp : Fabsp()
        If Erro Then SeekKey = 0 : NREG = 0 Else SeekKey = NREG

      Case SeekEnum.adSeekLastEQ
        Dim ref As Integer
        text = "S\" & m_index & "\" & FI & "\" & temp : Fabsp()
        If Erro Then SeekKey = 0 : NREG = 0 : Exit Function
        'Mientras que la clave sea la misma se retrocede nreg 1 sobre sí mismo
        ref = NREG
        text = "N\" & FI : Fabsp()
        ' Each N step that leaves the key equal to temp moves ref on, so the result is the last
        ' record in the run of equal keys. A P step puts the position back on it.
        Do While Erro = 0 And GetOneKey() = temp
          ref = NREG : text = "N\" & FI : Fabsp()
        Loop
        If Erro = 0 Then text = "P\" & FI : Fabsp()
        SeekKey = ref
      Case SeekEnum.adSeekAfterEQ
        text = "S\" & m_index & "\" & FI & "\" & temp : Fabsp()
        'si no encuentra, está en el siguiente registro
        If Erro = 12 Then
          text = "N\" & FI : Fabsp()
        End If
        If Erro = 13 Then Erro = 0 'a veces el ultimo era este registro salta al siguiente error 13
        If Erro Then SeekKey = 0 : NREG = 0 : Exit Function
        SeekKey = NREG

      Case SeekEnum.adSeekAfter
        ' The raw position string goes after "A\"; on error NREG becomes 0 and the function
        ' returns 0.
        text = "A\" & temp : Fabsp()
        If Erro = 0 Then SeekKey = NREG Else NREG = 0

      Case SeekEnum.adSeekBeforeEQ : text = "S\" & m_index & "\" & FI & "\" & temp : Fabsp()
        ' Erro 12 and 15 are both accepted here, so the record NREG was left on is returned as the
        ' result.
        If Erro = 12 Then Erro = 0
        If Erro = 15 Then Erro = 0
        If Erro Then SeekKey = 0 : NREG = 0 Else SeekKey = NREG

      Case SeekEnum.adSeekBefore
        ' A plain key is wrapped into the index\number\FI\key layout, with 999999 in the
        ' record-number slot.
        If InStr(temp, "\") = 0 Then temp = m_index & "\999999\" & FI & "\" & temp
        text = "E\" & temp : Fabsp()
        If Erro = 0 Then SeekKey = NREG Else NREG = 0
    End Select
  End Function
  ''' <summary>
  ''' Captures the current position as "index\NREG\FI\key" so SeekKey with After or Before can
  ''' return to it; with no current record it returns "".
  ''' </summary>
  Public Function GetSpecialSeekKeys() As String
    If NREG > 0 Then
      GetSpecialSeekKeys = m_index & "\" & NREG & "\" & FI & "\" & GetOneKey()
    Else
      GetSpecialSeekKeys = ""
    End If
  End Function

  ''' <summary>
  ''' In VB an empty string equals Nothing, so both give a key of KeyLen(m_index) spaces. Dates are
  ''' converted with CFECHA. Other keys are right-padded but never cut, so a longer key passes
  ''' through at full length.
  ''' </summary>
  Private Function FixKey(ByVal KeyValue As String) As String
    Dim S As String = ""
    If KeyValue = Nothing Then
      S = Space(KeyLen(m_index))
    Else
      If IsDate(KeyValue) Then
        S = CFECHA(KeyValue)
      Else
        S = KeyValue.PadRight(KeyLen(m_index))
      End If
    End If
    Return S
  End Function


  ''' <summary>
  ''' El programador desbloquea campos individuales de un registro
  ''' </summary>
  ''' <param name="NNreg">Entero en número de registro</param>
  ''' <param name="FromField">Rango de campos desde</param>
  ''' <param name="ToField">Rango de campos hasta</param>
  Private Sub unLockfield(ByRef NNreg As Integer, Optional ByRef FromField As Integer = 0, Optional ByRef ToField As Integer = 0)
    Dim xFrom As Integer, xTo As Integer
    Dim ini As Integer
    Dim fin As Integer
    Dim ref As Integer
    ' FromField 0 covers fields 1 to TP; a FromField alone covers just that field.
    If FromField = 0 Then
      xFrom = 1 : xTo = TP
    Else
      If ToField = 0 Then
        xFrom = FromField : xTo = FromField
      Else
        xFrom = FromField : xTo = ToField
      End If
    End If

    On Error GoTo refer
    ini = (NNreg - 1) * REGLEN + 1 + O(xFrom)
    fin = (NNreg - 1) * REGLEN + O(xTo + 1)
    Unlock(FI, ini)
    Exit Sub
refer:
    ' Each failure retries the same Unlock; after 500 retries error 50224 is raised with the last
    ' description.
    ref = ref + 1
    If ref > 500 Then
      Err.Raise(50224, , Err.Description)
    End If
    Resume
  End Sub

  ''' <summary>
  ''' Only fields flagged in M_FieldEdited are written, and the edit mode is reset to none after
  ''' either branch.
  ''' </summary>
  Public Sub Update()
    Dim i As Integer, DataType As Integer
    Dim Pos As Integer
    Select Case M_EditMode
      Case MEditMode.adEditInProgress
        For i = 1 To TP
          If Not M_FieldEdited(i) Then Continue For
          DataType = D(i)
          If Not M_IsIndex(i) Then
            Select Case DataType
              Case 1
                ' An empty value becomes "0" so CShort does not fail on it.
                If M_Fields(i) = "" Then M_Fields(i) = "0"
                PutShort(NREG, i, CShort(M_Fields(i)))
              Case 2, 6
                PutSingle(NREG, i, VariosIdx.cCSng(M_Fields(i)))
              Case 3, 7, 80 To 85
                PutDouble(NREG, i, VariosIdx.cCDbl(M_Fields(i)))
              Case 4
                PutInteger(NREG, i, CInt(Val(M_Fields(i))))
              Case 5
                PutField(NREG, i, CorFecha(M_Fields(i)))
              Case 62
                UpdateMemo(NREG, i, M_Fields(i))
              Case 21
                ' Fails unless the trimmed length times two is below E(i); a blank value is stored
                ' as "" without going through Kripto.
                If Len(Trim(M_Fields(i))) * 2 >= E(i) Then Err.Raise(55555, , "Password demasiado grande")
                If Len(Trim(M_Fields(i))) = 0 Then
                  PutField(NREG, i, "")
                Else
                  PutField(NREG, i, Kripto(M_Fields(i)))
                End If

              Case 74, 75
                UpdateImage(NREG, i, M_Fields(i))
              Case 65
                PutDateTime(NREG, i, CDate(M_Fields(i)))
              Case Else : PutField(NREG, i, M_Fields(i))
            End Select
          Else 'isIndex
            ' Index fields go through UpdateField; the position is saved first as a seek-key
            ' string with MustRestorePosition set, and NREG is put back afterwards.
            SavePosition = GetSpecialSeekKeys()
            MustRestorePosition = True
            Pos = NREG
            Select Case DataType
              Case 5 : UpdateField(FI, NREG, i, CorFecha(M_Fields(i)))
              Case Else : UpdateField(FI, NREG, i, M_Fields(i))
            End Select
            NREG = Pos
          End If
        Next i

      Case MEditMode.adEditAdd
        Ins()
    End Select
    M_EditMode = MEditMode.adEditNone
  End Sub

  ''' <summary>
  ''' Chooses the date conversion by length: 6 characters go through CFECHA twice, 8 through CFECHA,
  ''' and 10 through LFECHA. Any other parsable date is reformatted as dd/MM/yyyy first, and
  ''' anything else gives "000000".
  ''' </summary>
  Private Function CorFecha(ByVal Fecha As String) As String
    Select Case Len(Fecha)
      Case 6 : Return CFECHA(CFECHA(Fecha))
      Case 8 : Return CFECHA(Fecha)
      Case 10 : Return LFECHA(Fecha)
      Case Else
        ' campo que contiene un date y lo intenta pasar a fecha
        If IsDate(Fecha) Then Return LFECHA(Format(CDate(Fecha), "dd/MM/yyyy"))
        Return "000000"
    End Select
  End Function

  Private Sub PutMemo(ByVal xNreg As Integer, ByVal Campo As Integer, ByVal Texto As String, Optional NoSpace As Boolean = False, Optional ext As String = ".nsw", Optional Fimem As Integer = 0)
    On Error GoTo refer

    Dim reintentos As Integer, NL As Integer, nlen As Integer, CC As Integer, j As Integer
    ' Unless NoSpace is set, 100 spaces are added so UpdateMemo can later rewrite in place a text
    ' up to 100 characters longer; a 20-character text is stored with length 120.
    If NoSpace Then CC = 0 Else CC = 100
    nlen = Len(Texto)
    If nlen > 0 Then
      ' si hay texto a grabar se obtiene el tamaño fisico del fichero
      j = Fimem
      If j = 0 Then
        j = FreeFile()
        FileOpen(j, Direc & m_TableName & Comun & ext, OpenMode.Binary, OpenAccess.Write)
      End If
      Lock(j)
      nlen = nlen + CC
      Texto &= Space(CC)
      ' A block is always appended after the current end. It holds the total length, the record
      ' number, a Chr(255) marker and then the text. Its 1-based start offset is what the record
      ' stores.
      NL = LOF(j) + 1
      Seek(j, NL)
      FilePut(j, nlen)
      FilePut(j, xNreg)
      FilePut(j, Chr(255))
      FilePut(j, Texto)
      Unlock(j)
      ' A file opened here is closed here, while a handle passed in as Fimem stays open for the
      ' caller.
      If Fimem = 0 Then FileClose(j)
    Else
      ' Empty text stores offset 0, which GetMemo reads as no memo.
      NL = 0
    End If
    PutInteger(xNreg, Campo, NL)
salir:
    Exit Sub
refer:
    ' Errors 52 and 63 give up at once with ErroIdx 100 or 101. Other errors are retried, sleeping
    ' ClNum - reintentos ms while that is positive, and give up with ErroIdx 100 after 1000 tries.
    If Err.Number = 52 Then ErroIdx = 100 : Resume liberar
    If Err.Number = 63 Then ErroIdx = 101 : Resume liberar
    reintentos = reintentos + 1
    If reintentos < ClNum Then
      Thread.Sleep(ClNum - reintentos)
    Else
      If reintentos > 1000 Then ErroIdx = 100 : Resume liberar
    End If
    Resume
liberar:
    On Error Resume Next
    If Fimem = 0 AndAlso j <> 0 Then FileClose(j)
    Exit Sub
  End Sub

  ''' <summary>
  ''' Decodes a single byte through UTF-7 into a string; UpdateMemo uses it for the marker when
  ''' rewriting a block.
  ''' </summary>
  Private Function CChr(value As Byte) As String
    Dim Buf(0) As Byte
    Buf(0) = value
    Return Encoding.UTF7.GetString(Buf)
  End Function

  Private Sub UpdateMemo(ByVal xNreg As Integer, ByVal Campo As Integer, ByVal Texto As String)
    Dim xMemoIndex As Integer, Totalen As Integer, nlen As Integer
    Dim xNN As Integer
    xMemoIndex = GetInteger(xNreg, Campo)
    xNN = FreeFile()
    FileOpen(xNN, Direc & m_TableName & Comun & ".nsw", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)
    ' An offset past the end of the memo file is treated as no memo, so the text is appended as a
    ' new block.
    If xMemoIndex > LOF(xNN) Then xMemoIndex = 0
    If xMemoIndex > 0 Then
      ' actualiza valor anterior como deleted
      Seek(xNN, xMemoIndex)
      FileGet(xNN, Totalen)
      ' If the new text exceeds the block's capacity or is blank, the old header is zeroed and its
      ' body filled with Totalen null characters. A non-blank text is then appended as a new
      ' block. For example, with capacity 120 a 130-character text becomes a new 230-character
      ' block.
      If Totalen < Len(Texto) Or Len(Texto.Trim) = 0 Then
        Seek(xNN, xMemoIndex)
        FilePut(xNN, nlen)
        FilePut(xNN, nlen)
        FilePut(xNN, ChrW(0))
        Dim temp2 As String = New String(ChrW(0), Totalen)
        FilePut(xNN, temp2)
        If Len(Texto.Trim) > 0 Then PutMemo(xNreg, Campo, Texto, False, "", xNN)
      Else

        ' Otherwise the block is rewritten in place, keeping its capacity and padding the text
        ' with spaces up to Totalen.
        Seek(xNN, xMemoIndex)
        FilePut(xNN, Totalen)
        FilePut(xNN, xNreg)
        FilePut(xNN, CChr(255))
        If Len(Texto) < Totalen Then Texto = Texto & Space(Totalen - Len(Texto))
        FilePut(xNN, Texto)
      End If
    Else
      PutMemo(xNreg, Campo, Texto, False, "", xNN)
    End If
    FileClose(xNN)

  End Sub
  ''' <summary>
  ''' Follows the offset stored in the record and returns all Totalen characters, padding included.
  ''' An offset of 0 or past the end, a length past the file size, or a length below 1 all give "".
  ''' Only a file opened here is closed here.
  ''' </summary>
  Private Function GetMemo(ByVal xNreg As Integer, ByVal Campo As Integer, Optional FiMem As Integer = 0) As String
    Dim xMemoIndex As Integer, xCHR As Byte, Totalen As Integer, nlen As Integer, temp As String = ""
    Dim xClosefile As Boolean
    xMemoIndex = GetInteger(xNreg, Campo)
    If FiMem = 0 Then
      FiMem = FreeFile()
      FileOpen(FiMem, Direc & m_TableName & Comun & ".nsw", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
      xClosefile = True
    End If

    If xMemoIndex > LOF(FiMem) Then
      If xClosefile Then FileClose(FiMem)
      Return ""
    End If

    If xMemoIndex > 0 Then
      Seek(FiMem, xMemoIndex)
      FileGet(FiMem, Totalen)
      FileGet(FiMem, nlen)
      FileGet(FiMem, xCHR)

      If Totalen > LOF(FiMem) Then
        If xClosefile Then FileClose(FiMem)
        Return ""
      End If
      If Totalen < 1 Then
        If xClosefile Then FileClose(FiMem)
        Return ""
      End If
      temp = Space(Totalen)
      FileGet(FiMem, temp)
    End If
    If xClosefile Then FileClose(FiMem)
    Return temp
  End Function
  ''' <summary>
  ''' The raw field holds an 8-byte offset read with CVD and a 4-byte length read with CVL. That
  ''' many characters are read from the .nsy file at the offset. "" is returned if either value is
  ''' below 1 or the range runs past LOF plus 2.
  ''' </summary>
  Private Function GetImagen(ByVal xNreg As Integer, ByVal Campo As Integer) As String
    Dim offset As Double, longitud As Integer, fi2 As Integer, bufer As String
    bufer = GetField(xNreg, Campo, False)
    offset = CVD(Left(bufer, 8))
    longitud = CVL(Mid(bufer, 9, 4))
    If offset < 1 Or longitud < 1 Then Return ""
    GetImagen = Space(longitud)
    fi2 = FreeFile()
    FileOpen(fi2, Direc & m_TableName & Comun & ".nsy", OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
    If offset + longitud > LOF(fi2) + 2 Then
      GetImagen = ""
    Else
      Seek(fi2, CLng(offset))
      FileGet(fi2, GetImagen)
    End If
    FileClose(fi2)

  End Function

End Class
