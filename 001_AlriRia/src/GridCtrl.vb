' Takes pipe-delimited requests from web grids and branches on the first field. Option "2"
' rewrites a fixed-width binary VAT-type file from tab-separated rows. Options "3" and
' "GrabarSuministros" insert or update rows in the "Presu" table and then recompute the totals of
' parent budget rows. The fifth pipe field carries the grid text, URL-unescaped when possible. The
' public fields Empresa, DatosDir and ConfigDir must be set first, because the writers use them to
' find files and tables, and each writer reports "OK" or "ERROR: " plus detail.
Imports System.IO
Imports NSFileControl4
Imports AlriRia.Main1
Imports AlriRia.Main5

Public Class GridCtrl

    Private Class TiposIva
        Public Num As String
        Public Des As String
        Public IVA As String
        Public RE As String
    End Class

    Public LocalIp As Boolean
    Public VBADir As String
    Public DatosDir As String
    Public ConfigDir As String
    ''' <summary>
    ''' Company key used for file and table lookups; ActualizarMayoresPresupuesto has a parameter of
    ''' the same name that shadows this field inside it.
    ''' </summary>
    Public Empresa As String
    Public MaxLines As Integer
    Public User As String
    Public ERRData As String
    ''' <summary>
    ''' Controlador para todo lo relacionado con los datos a enviar y recibir por los Grid que utilizan web
    ''' </summary>
    ''' <param name="valores">Cadena completa a tratar</param>
    Public Function ProcessGrid(ByVal valores As String) As String
        ' The request needs at least five pipe fields, since index 4 holds the grid payload.
        Dim grid() As String = valores.Split(New Char() {"|"c})
        Dim Result As String = ""
        Dim Opcion As String = grid(0)
        Dim Valor As String = ""
        ' If unescaping throws, the raw field is used unchanged.
        Try
            Valor = Uri.UnescapeDataString(grid(4))
        Catch ex As Exception
            Valor = grid(4)
        End Try

        ' Option "1" and any unmatched option fall through and return an empty string.
        Select Case Opcion
            Case "1"
                'Tipos de IVA
            Case "2"
                'Tipos de IVA
                Result = PutTiposIva(Valor)
            Case "3"
                Result = GrabarPresupuestos(Valor)
            Case "GrabarSuministros"
                Result = GrabarPresupuestos(Valor)
        End Select

        Return Result
    End Function
    ''' <summary>
    ''' Graba en el archivo los datos del grid de IVA que se han modificado en "ArchivoTiposdeiva(Empresa, DatosDir, ConfigDir)
    ''' </summary>
    ''' <param name="data">Cadena de datos recibida para el conjunto del Grid</param>
    ''' <returns>Cadena con "OK" si todo ha ido bien o "ERROR:...." asignada a la descripción del error</returns>
    Public Function PutTiposIva(ByVal data As String) As String
        ' Rows split on CR if any is present, otherwise on LF; with CRLF input the leftover LF
        ' sits in column 0, which is never read.
        Dim Separador As String = Chr(13)
        If InStr(data, Separador) = 0 Then Separador = Chr(10)
        Dim cParAr() As String = Split(data, Separador)

        Dim Archivo As String = LgVarios.ArchivoTiposdeiva(Empresa, DatosDir, ConfigDir)
        Dim Encoding As Text.Encoding = Text.Encoding.Default

        Dim i As Integer
        Dim RowLines() As String
        Dim DatosIva As Integer
        Dim Numid As String
        Dim Despid As String
        Dim TieneRe As String

        Dim Numero(21) As Byte
        Dim Numre(2) As Byte
        Dim Tiene(2) As Byte
        Dim Base As Single
        Dim re As Single

        Dim reg As FileStream
        Dim BR As BinaryWriter

        ' Scans upward for the last row whose column 1 is non-blank, e.g. rows 0..4 with rows 3
        ' and 4 empty gives DatosIva = 3; if none qualifies DatosIva stays 0 and row 0 is still
        ' written.
        For i = UBound(cParAr) To 0 Step -1
            If cParAr(i).Trim <> "" Then
                RowLines = Split(cParAr(i), Chr(9))
                If RowLines(1).Trim <> "" Then
                    DatosIva = i
                    Exit For
                End If
            End If
        Next i

        ' FileMode.Open requires the file to exist. Writing starts at offset 0 and, once all rows
        ' are written, the file is cut after the last one.
        reg = New FileStream(Archivo, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        BR = New BinaryWriter(reg)

        ' Rows after DatosIva are dropped; an empty row before it has no column 1, so it throws
        ' and the error branch is taken.
        For i = 0 To DatosIva
            RowLines = Split(cParAr(i), Chr(9))

            Try
                Numid = System.Net.WebUtility.HtmlDecode(RowLines(1)).Trim
                TieneRe = System.Net.WebUtility.HtmlDecode(RowLines(4)).Trim
                Despid = System.Net.WebUtility.HtmlDecode(RowLines(5)).Trim
                ' Each record is 33 bytes: 21 for column 1, 2 for column 5, 2 for column 4, then
                ' two 4-byte Singles from columns 2 and 3; a value longer than its width gives
                ' Space a negative count, which throws.
                Numero = Encoding.GetBytes(Numid + Space(21 - Len(Numid)))
                Numre = Encoding.GetBytes(TieneRe + Space(2 - Len(TieneRe)))
                Tiene = Encoding.GetBytes(Despid + Space(2 - Len(Despid)))
                Base = cCSng(System.Net.WebUtility.HtmlDecode(RowLines(2)).Trim)
                re = cCSng(System.Net.WebUtility.HtmlDecode(RowLines(3)).Trim)

                BR.Write(Numero)
                BR.Write(Tiene)
                BR.Write(Numre)
                BR.Write(Base)
                BR.Write(re)
            Catch
                reg.Close()
                Return "ERROR: " & Err.Description
            End Try
        Next

        ' Cuts off stale records when fewer rows are saved, e.g. 10 old records and 8 new ones
        ' leave 8 × 33 = 264 bytes.
        reg.SetLength(reg.Position)
        reg.Close()
        Return "OK"
    End Function
    ''' <summary>
    ''' Graba en el archivo los datos del grid de presupuestos que se han modificado en "Presu" y en "Mayor Presupuesto"
    ''' </summary>
    ''' <param name="valor">Cadena de datos recibida para el conjunto del Grid</param>
    ''' <returns>Cadena con "OK" si todo ha ido bien o "ERROR:...." asignada a la descripción del error</returns>
    Public Function GrabarPresupuestos(ByVal valor As String) As String
        ' Rows here split only on CRLF and columns on tabs.
        Dim filas() As String = valor.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim Columna() As String
        ' The analytic flag is stored in field 5 of every saved row.
        Dim Analitica As String = GetTotal("presupuestoanalitico", DatosDir, Empresa)

        Dim fi As Integer
        Dim fj As Integer
        Dim fDoc As NSFile = Nothing

        Try
            fDoc = New NSFile("", "", False)
            MainMenu.SharedSubs.OpenTable(fDoc, Empresa, "Presu", DatosDir)
            For fi = 0 To UBound(filas)
                Columna = filas(fi).Split(New String() {Chr(9)}, StringSplitOptions.None)
                ' A row is saved only with a key in column 0 and at least 15 columns, because
                ' columns 3 to 14 fill the twelve slots of field 3.
                If Columna(0) <> "" And UBound(Columna) > 13 Then
                    fDoc.SeekKey(Columna(0), NSFile.SeekEnum.adseekfirsteq)
                    ' BookMark 0 means the key was not found, so a new record takes its key and
                    ' column 1; existing records keep their fields 1 and 2.
                    If fDoc.BookMark = 0 Then
                        fDoc.AddNew()
                        fDoc.KField(1, 0) = Columna(0)
                        fDoc.KField(2, 0) = Columna(1)
                    Else
                        fDoc.Edit()
                    End If
                    For fj = 0 To 11
                        fDoc.KField(3, fj) = Columna(3 + fj)
                    Next
                    ' Field 4 set to "0" marks the row as a directly entered value, which
                    ' ActualizarMayoresPresupuesto gathers as a leaf rather than resetting it.
                    fDoc.KField(4, 0) = "0"
                    fDoc.KField(5, 0) = Analitica
                    fDoc.Update()
                End If
            Next
            fDoc.CloseDB()
        Catch ex As Exception
            If fDoc IsNot Nothing Then fDoc.CloseDB()
            Return "ERROR: " & ex.ToString
        End Try
        ' On success the caller gets the result of the totals recompute.
        Return ActualizarMayoresPresupuesto(Empresa)
    End Function
    ''' <summary>
    ''' Zeroes derived rows, gathers leaf rows, adds any missing parent rows from the account plan,
    ''' then sums the leaf values into each parent row.
    ''' </summary>
    Public Function ActualizarMayoresPresupuesto(ByVal Empresa As String) As String
        Dim Preanal As NSFile
        Dim PreAux As NSFile
        Preanal = New NSFile("", "", False)
        PreAux = New NSFile("", "", False)

        Try
            Dim archplan As String
            Dim Cuenta As String
            Dim niv As String
            Dim Niveles As String
            Dim i As Integer
            Dim j As Integer
            Dim Nivel() As Integer

            Cuenta = ""

            ' Analytic mode chooses the cost plan and its level string; otherwise the general plan
            ' and NIVEL are used, and the filter keeps only rows of that mode.
            If GetTotal("presupuestoanalitico", DatosDir, Empresa) = "1" Then
                niv = "1"
                archplan = "COSTO"
                Cuenta += "ANALITICA = 1"
                Niveles = GetTotal("NivelesCosto", DatosDir, Empresa)
            Else
                niv = "0"
                archplan = "PLANC"
                Cuenta += "ANALITICA = 0"
                Niveles = GetTotal("NIVEL", DatosDir, Empresa)
            End If
            ' Niveles is a run of digits, each a key prefix length, read until the first digit
            ' that is not positive, e.g. "2358" gives Nivel(1..4) = 2,3,5,8 and "230" gives
            ' Nivel(1..2) = 2,3; Nivel(0) is unused.
            ReDim Nivel(Len(Niveles))

            For i = 1 To Len(Niveles)
                If Val(Mid$(Niveles, i, 1)) > 0 Then
                    Nivel(i) = Mid$(Niveles, i, 1)
                Else
                    ReDim Preserve Nivel(i - 1)
                    Exit For
                End If
            Next

            MainMenu.SharedSubs.OpenTable(Preanal, Empresa, archplan, DatosDir)
            MainMenu.SharedSubs.OpenTable(PreAux, Empresa, "presu", DatosDir)

            PreAux.Filter(Cuenta, 0, 2000000000, "", "")
            PreAux.Sort("cuenta")

            Dim cAcu() As String
            Dim cAcu2() As String
            Dim acum(,) As String
            Dim totas(12) As Double
            Dim numelem As Integer

            ' Sized by RecordCount with index 0 unused, since numelem is incremented before each
            ' store.
            ReDim cAcu(PreAux.RecordCount)
            ReDim cAcu2(PreAux.RecordCount)
            ReDim acum(PreAux.RecordCount, 12)


            PreAux.MoveFirst()

            Do While Not PreAux.Eof
                ' Rows with field 4 other than "0" get all twelve slots zeroed; rows with "0" are
                ' leaves whose key and values are kept in memory.
                If PreAux.KField(4, 0) <> "0" Then
                    ' Inicializar los valores 
                    PreAux.Edit()
                    For i = 0 To 11
                        PreAux.KField(3, i) = "0"
                    Next i
                    PreAux.Update()
                Else
                    numelem += 1
                    cAcu(numelem) = Trim(PreAux.KField(1, 0))
                    cAcu2(numelem) = (PreAux.KField(4, 0))
                    For i = 0 To 11
                        acum(numelem, i) = PreAux.KField(3, i)
                    Next
                End If
                PreAux.MoveNext(True)
            Loop

            ' For each leaf, from the longest level to the shortest, the key prefix is looked up,
            ' e.g. "43000001" with levels 2,3,5 checks "43000", "430", "43"; a missing prefix is
            ' created from the plan record, and a key shorter than a level makes Substring throw.
            For i = numelem To 1 Step -1
                For j = UBound(Nivel) To 1 Step -1
                    PreAux.SeekKey(cAcu(i).Substring(0, Nivel(j)), NSFile.SeekEnum.adseekfirsteq)
                    If PreAux.BookMark = 0 Then
                        Preanal.SeekKey(cAcu(i).Substring(0, Nivel(j)), NSFile.SeekEnum.adseekfirsteq)
                        PreAux.AddNew()
                        PreAux.KField(1, 0) = Preanal.KField(1, 0)
                        PreAux.KField(2, 0) = Preanal.KField(2, 0)
                        PreAux.KField(4, 0) = Preanal.KField(3, 0)
                        PreAux.KField(5, 0) = niv
                        PreAux.Update()
                    End If
                Next
            Next
            ' Only rows with nivel above zero are totalled from here.
            PreAux.Filter(Cuenta + " and nivel >0", 0, 2000000000, "", "")
            PreAux.MoveFirst()
            Dim cbus As String
            Do While Not PreAux.Eof
                For i = 0 To 11
                    totas(i) = 0
                Next
                cbus = Trim(PreAux.KField(1, 0))
                For i = 1 To numelem
                    ' Each leaf whose key starts with this row's key adds its slot values, e.g.
                    ' leaves holding 100 and 50 in slot 0 give a zeroed row "430" a total of 150.
                    If Left(cAcu(i), Len(cbus)) = cbus Then
                        For j = 0 To 11
                            totas(j) = totas(j) + PreAux.KField(3, j) + acum(i, j)
                        Next
                    End If
                Next
                PreAux.Edit()
                For j = 0 To 11
                    ' Totals are rounded to two decimals before being written back.
                    PreAux.KField(3, j) = RoundD(totas(j), 2)
                Next
                PreAux.Update()
                PreAux.MoveNext(True)
            Loop

            PreAux.CloseDB()
            Preanal.CloseDB()
        Catch ex As Exception
            PreAux.CloseDB()
            Preanal.CloseDB()
            Return "ERROR: " + ex.ToString
        End Try
        Return "OK"
    End Function

#Region "Auxiliares"
    Private Function Decode(ByVal Text As String) As String
        Text = System.Net.WebUtility.HtmlDecode(Text)
        Return Text.Replace("'", "&apos;")
    End Function
#End Region

End Class
