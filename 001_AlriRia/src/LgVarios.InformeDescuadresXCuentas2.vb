' Builds a tab-separated discrepancy report by cross-checking two tables: the VAT ledger opened
' from "Iva01" and the journal lines opened from "Extra". The tables sit under Datosdir plus the
' company string. InformeDescuadresXCuentas2 opens two handles on each table and reads six VAT
' account codes from GetTotal. It runs three passes that mark agreeing Iva01 records with "X" in
' field 19 and append one line per problem. DoubleCheck is the per-record test used by the last
' pass. It reads the caller's current Iva01 record and re-filters both tables it receives.
Imports NSFileControl4
Imports System.Text
Imports NSFileControl4.NSFile
Imports AlriRia.Variables
Imports System.Data.OleDb
Imports System.Web

Partial Module LgVarios
    ''' <summary>
    ''' Returns "OK" when nothing was reported, the report text otherwise, or "ERROR" if any
    ''' exception is raised. Only ElTipo "0" runs checks; any other value skips them and yields
    ''' "OK". Each report line ends in CRLF and has seven tab-separated columns: account or record
    ''' key, date, entry, description, Extra amount, Iva01 amount, message.
    ''' </summary>
    Public Function InformeDescuadresXCuentas2(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        ' Tipos:
        ' 0 = Normal, todo d14 g14
        ' 1 = Solo descuadres
        Dim nsfDiario As New NSFileControl4.NSFile("", "", False)
        ' Second handle on Iva01. DoubleCheck can reposition and filter it while nsfDiario keeps
        ' its place in the pass 3 walk.
        Dim nsfIva As NSFile = New NSFile("", "", False)
        Dim nsfiAllX As NSFile = New NSFile("", "", False)
        ' Second handle on Extra, given to TripleCheck and DoubleCheck so their filtering does not
        ' disturb nsfiAllX.
        Dim nsfiAll2 As NSFile = New NSFile("", "", False)
        Dim TextoFinal As New StringBuilder
        Dim CadenaConex As String = EmpresaCn
        ' Filled at indexes 1 to 6; index 0 is never set. Index 1 holds the supported (input) VAT
        ' account and index 4 the charged (output) one.
        Dim vCtasIva(6) As String
        Dim Pase As String = ""
        Dim Dpase As String = ""
        Dim LCtaSop As String = ""
        Dim LCtaRep As String = ""
        Dim DeQueCta As Integer = 0
        Dim Restador As Integer = 0
        Dim TipoFecha As String = ""
        Dim SBases As String = ""
        Dim LImportePase As Double = 0
        Dim Leer As Boolean
        Dim LFecha As String = ""
        Dim LAsiento As String = ""
        Dim CtaPadre As String = ""
        Dim bgRara As String = ""
        Dim NumeroAsientos As Long

        ' Each code is trimmed because it is later compared by prefix with Left and Len; trailing
        ' spaces would make every comparison fail.
        For vI As Integer = 1 To 6
            vCtasIva(vI) = GetTotal("IVA" & vI, Datosdir, EmpresaCn).Trim
        Next
        Try
            MainMenu.SharedSubs.OpenTable(nsfDiario, Datosdir & CadenaConex, "Iva01", Datosdir)
            MainMenu.SharedSubs.OpenTable(nsfIva, Datosdir & CadenaConex, "Iva01", Datosdir)
            MainMenu.SharedSubs.OpenTable(nsfiAllX, Datosdir & CadenaConex, "Extra", Datosdir)
            MainMenu.SharedSubs.OpenTable(nsfiAll2, Datosdir & CadenaConex, "Extra", Datosdir)
            ' All three passes live in this single case; the order matters because pass 3 skips
            ' records already marked by pass 1.
            Select Case ElTipo
                Case "0"
                    ' PASO 1 : 
                    ' Primero poner el d14 et=X  a Vacio
                    Do While Not nsfDiario.Eof
                        ' Pass 1 walks Iva01 without MoveFirst, using the position left by
                        ' OpenTable. It clears the mark in field 19 so earlier runs' "X" values do
                        ' not hide records from pass 3.
                        nsfDiario.Edit()
                        nsfDiario.KField(19, 0) = ""
                        nsfDiario.Update()

                        nsfDiario.MoveNext()
                    Loop
                    ' PRIMER BUCLE, VENTAS
                    Pase = vCtasIva(1)      ' RECORRIDO DEL DIARIO SEGÚN LA CUENTA CAPTURADA
                    ' First loop: Extra lines on the supported account are the driver. The charged
                    ' account is passed as the second account to TripleCheck.
                    LCtaSop = vCtasIva(1)   ' CUENTA SOPORTADO
                    LCtaRep = vCtasIva(4)   ' CUENTA REPERCUTIDO
                    ' Prefix length used to stop the walk at the first Extra line whose account no
                    ' longer starts with the supported code.
                    Restador = Len(LCtaSop)
                    ' DeQueCta is fixed at 1 here, so TipoFecha is always "S". The letter keeps
                    ' keys from this loop distinct from the "R" keys of the second loop.
                    DeQueCta = 1
                    If DeQueCta = 1 Then
                        TipoFecha = "S"
                    Else
                        TipoFecha = "R"
                    End If

                    ' Accumulates "/"+date key+entry+type for each entry already handled. Several
                    ' Extra lines of one entry on the same account then produce at most one report
                    ' line.
                    DPase = "" ' SE USA PARA GUARDAR IMPORTES DE FECHA/AST_DO QUE YA ESTÁN TRATADAS.

                    ' RECORREMOS EXTRA PARA VER TODAS LAS CUENTAS 624
                    ' Y COMPROBAR SI TIENEN EL ID04 PUESTO EN D14
                    nsfiAllX.Filter("cuenta = " & Pase & "*")
                    ' The trailing * makes the filter a prefix match on the account, e.g. code 472
                    ' also selects 47200001.
                    nsfiAllX.MoveFirst()
                    While Not nsfiAllX.Eof
                        Dim ContaIt As Integer = 0                  ' ESTO ES PARA DEFINIR SI ESTÁ TODO BIEN O QUÉ ES LO QUE PASA
                        ' Safety stop beside the filter: the walk ends at the first line whose
                        ' account prefix differs.
                        If Left(nsfiAllX.KField(2, 0), Restador) <> LCtaSop Then
                            Exit While
                        End If
                        LFecha = nsfiAllX.KField(1, 0)
                        LAsiento = nsfiAllX.KField(3, 0)
                        ' The date goes through CFECHA before the entry number is joined to it, so
                        ' the key has one fixed date form.
                        SBases = CFECHA(LFecha) & LAsiento
                        ' InStr returns 0 only when the key is absent, so each date/entry pair is
                        ' checked once per loop.
                        If InStr(DPase, SBases & TipoFecha) = 0 Then
                            LImportePase = (nsfiAllX.KField(6, 0) * DeQueCta)

                            ' Selects the Iva01 records of the same posting date and entry. An
                            ' empty result means the VAT ledger has no record for this journal
                            ' entry.
                            nsfDiario.Filter("fecha contable =" & LFecha & " and ASIENTO (DOC) CONTABLE =" & LAsiento)
                            nsfDiario.MoveFirst()
                            If nsfDiario.RecordCount <> 0 Then
                                ' TripleCheck's boolean alone decides between a clean entry
                                ' (ContaIt 0) and a mismatch (ContaIt 1).
                                Leer = TripleCheck(LFecha, LAsiento, LCtaSop, LCtaRep, nsfiAll2, nsfIva)
                                If Not Leer Then
                                    ContaIt = 1
                                End If
                            Else
                                ContaIt = 2
                            End If
                            ' ContaIt 0 means everything matched, 1 means ledger and journal
                            ' disagree, 2 means no Iva01 record exists.
                            Select Case ContaIt
                                Case 0
                                    ' Marks every Iva01 record of the entry with "X" so pass 3
                                    ' skips them as already verified.
                                    nsfDiario.MoveFirst()
                                    Do While Not nsfDiario.Eof
                                        nsfDiario.Edit()
                                        nsfDiario.KField(19, 0) = "X"
                                        nsfDiario.Update()
                                        nsfDiario.MoveNext()
                                    Loop
                                ' The Iva01 amount shown is field 17 of the first filtered record,
                                ' since the handle was moved there before TripleCheck.
                                Case 1
                                    ' No coinciden los importes 1
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "No coincide Diario y Libro" & vbCrLf)
                                Case 2
                                    ' No existe el apunte de Iva Repercutido/Soportado 400 o 477.
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & "0" & Chr(9) & "No existe el apunte de Iva/Igic" & vbCrLf)
                                Case Else
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & vbCrLf)
                            End Select
                            ' The key is recorded after reporting, so a failing entry is also
                            ' reported only once.
                            DPase = DPase & "/" & SBases & TipoFecha
                        End If
                        ' AQUÍ VA LO DE LOS IMPORTES
                        nsfiAllX.MoveNext()

                    End While

                    ' NUMERO2 : 
                    ' comprensivo
                    ' guardando la cta 400 en las lineas correspondientes

                    Pase = vCtasIva(4)    ' cuenta repercutido
                    ' Second loop swaps the roles. The charged account drives the walk, and the
                    ' supported account becomes the counterpart passed to TripleCheck.
                    LCtaRep = LCtaSop
                    LCtaSop = vCtasIva(4)
                    Restador = Len(LCtaSop)
                    ' DeQueCta is -1, so TipoFecha becomes "R" and keys from this loop never
                    ' collide with the "S" keys of the first.
                    DeQueCta = -1     ' positivo o negativo con el importe ( EN EL CUENTAOK IRÁ +IMPORTE O -IMPORTE)
                    If DeQueCta = 1 Then
                        TipoFecha = "S"
                    Else
                        TipoFecha = "R"
                    End If
                    DPase = ""      ' SE USA PARA GUARDAR IMPORTES DE FECHA/AST_DO QUE YA ESTÁN TRATADAS.
                    ' RECORREMOS EXTRA PARA VER TODAS LAS CUENTAS 624
                    ' Y COMPROBAR SI TIENEN EL ID04 PUESTO EN D14
                    nsfiAllX.Filter("cuenta = " & Pase & "*")
                    nsfiAllX.MoveFirst()
                    Dim PaseX As Integer = 0
                    While Not nsfiAllX.Eof
                        Dim ContaIt As Integer = 0        ' ESTO ES PARA DEFINIR SI ESTÁ TODO BIEN O QUÉ ES LO QUE PASA
                        If Left(nsfiAllX.KField(2, 0), Restador) <> LCtaSop Then
                            Exit While
                        End If
                        LFecha = nsfiAllX.KField(1, 0)
                        LAsiento = nsfiAllX.KField(3, 0)
                        SBases = CFECHA(LFecha) & LAsiento
                        ' Same once-per-entry test as the first loop, using this loop's fresh
                        ' DPase.
                        If InStr(DPase, SBases & TipoFecha) = 0 Then
                            LImportePase = (nsfiAllX.KField(6, 0) * DeQueCta)
                            nsfDiario.Filter("fecha contable =" & LFecha & " and ASIENTO (DOC) CONTABLE =" & LAsiento)
                            nsfDiario.MoveFirst()
                            If nsfDiario.RecordCount <> 0 Then
                                Leer = TripleCheck(LFecha, LAsiento, LCtaSop, LCtaRep, nsfiAll2, nsfIva)
                                If Not Leer Then
                                    ContaIt = 1
                                End If
                            Else
                                ContaIt = 2
                            End If
                            Select Case ContaIt
                                Case 1
                                    ' No coinciden los importes 1
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "No coincide Diario y Libro" & vbCrLf)
                                Case 2
                                    ' No existe el apunte de Iva Repercutido/Soportado 400 o 477.
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & "0" & Chr(9) & "No existe el apunte de Iva/Igic" & vbCrLf)
                                ' A clean entry here is not marked "X", so its Iva01 records are
                                ' still examined by DoubleCheck in pass 3.
                                Case 0
                                Case Else
                                    TextoFinal.Append(nsfiAllX.KField(2, 0).Trim & Chr(9) & LFecha & Chr(9) & LAsiento & Chr(9) & nsfiAllX.KField(4, 0).Trim & Chr(9) & CDbl(nsfiAllX.KField(6, 0)) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & vbCrLf)
                            End Select
                            DPase = DPase & "/" & SBases & TipoFecha
                        End If
                        ' AQUÍ VA LO DE LOS IMPORTES
                        PaseX = PaseX + 1
                        nsfiAllX.MoveNext()
                    End While

                    ' NUMERO3 : 
                    ' Atacando el d14 g14

                    nsfDiario.Filter("")
                    ' Pass 3 clears the filter and visits every Iva01 record. It reports bad type
                    ' codes and percentages, then re-verifies records that pass 1 did not mark.
                    nsfDiario.MoveFirst()
                    While Not nsfDiario.Eof
                        NumeroAsientos = NumeroAsientos + 1
                        Dim ContaIt As Integer = 0                  ' ESTO ES PARA DEFINIR SI ESTÁ TODO BIEN O QUÉ ES LO QUE PASA

                        ' PRIMERO SI EL DETALLE ESTÁ EN LA EXTRA FALTA, SI ES X, ETC...
                        If nsfDiario.KField(7, 0) = "00" Then
                            ContaIt = 4
                        ElseIf Trim(nsfDiario.KField(7, 0)) = "" Then
                            ContaIt = 4
                        ElseIf nsfDiario.KField(13, 0) > 100 Then
                            ContaIt = 99
                        End If
                        Select Case ContaIt
                            Case 4
                                TextoFinal.Append(nsfDiario.KField(1, 0).Trim & Chr(9) & nsfDiario.KField(21, 0) & Chr(9) & nsfDiario.KField(8, 0) & Chr(9) & Chr(9) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "Tipo no correcto" & vbCrLf)
                            Case 99
                                TextoFinal.Append(nsfDiario.KField(1, 0).Trim & Chr(9) & nsfDiario.KField(21, 0) & Chr(9) & nsfDiario.KField(8, 0) & Chr(9) & Chr(9) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "% mayor que 100" & vbCrLf)
                            Case 0
                        End Select
                        ' SI TODO ESTÁ BIEN, PASE A LOS SIGUIENTES PASOS
                        If ContaIt = 0 Then
                            ' Records already marked "X" by pass 1, or earlier in this pass, are
                            ' skipped.
                            If nsfDiario.KField(19, 0) <> "X" Then
                                nsfIva.Filter("")
                                ' Puts nsfIva on the same Iva01 record as nsfDiario; DoubleCheck
                                ' reads its amounts from that current record.
                                nsfIva.BookMark = nsfDiario.BookMark
                                ' Passes the posting date (field 21), entry (field 8), type letter
                                ' (field 10), both VAT accounts and the invoice number (field 5,
                                ' trimmed).
                                Leer = DoubleCheck(nsfDiario.KField(21, 0), nsfDiario.KField(8, 0), nsfDiario.KField(10, 0), vCtasIva(1), vCtasIva(4), nsfiAll2, nsfIva, Trim(nsfDiario.KField(5, 0)))
                                If Not Leer Then
                                    ContaIt = 3
                                Else
                                    ' A passing record is marked so later DoubleCheck calls
                                    ' exclude it from their Iva01 sums.
                                    nsfDiario.Edit()
                                    nsfDiario.KField(19, 0) = "X"
                                    nsfDiario.Update()
                                End If
                                Select Case ContaIt
                                    Case 3
                                        TextoFinal.Append(nsfDiario.KField(1, 0).Trim & Chr(9) & nsfDiario.KField(21, 0) & Chr(9) & nsfDiario.KField(8, 0) & Chr(9) & Chr(9) & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "esTO ES NUEVO" & vbCrLf)
                                    Case 1
                                    Case 2
                                End Select
                                ' Reached only when DoubleCheck returned True. DoubleCheck returns
                                ' False for any type letter outside the two groups, so the Case
                                ' below always sets CtaPadre and DeQueCta here.
                                If ContaIt = 0 Then
                                    LImportePase = 0
                                    Select Case UCase(nsfDiario.KField(10, 0))
                                        Case "S", "T", "G", "L", "A"
                                            CtaPadre = vCtasIva(1)      ' CTA SOP
                                            DeQueCta = 1
                                        Case "R", "C", "F", "K", "I"
                                            CtaPadre = vCtasIva(4)  ' Repercutido
                                            DeQueCta = -1
                                    End Select
                                    'SEGUNDO PASO
                                    nsfiAllX.Filter("FECHA =" & nsfDiario.KField(21, 0) & " AND ASIENTO =" & nsfDiario.KField(8, 0))
                                    nsfiAllX.MoveFirst()
                                    While Not (nsfiAllX.Eof)
                                        'PRIMER IVA
                                        If CtaPadre = Left(nsfiAllX.KField(2, 0), Len(CtaPadre)) Then
                                            LImportePase = LImportePase + (nsfiAllX.KField(6, 0) * DeQueCta)
                                            ' Keeps the description of the last matching line for
                                            ' the report column.
                                            bgRara = nsfiAllX.KField(4, 0)
                                        End If
                                        nsfiAllX.MoveNext()
                                    End While

                                    ' Both sides are rounded to two decimals, so 105.204 and
                                    ' 105.20 count as equal.
                                    If RoundD(LImportePase, 2) <> RoundD(nsfDiario.KField(17, 0), 2) Then
                                        TextoFinal.Append(nsfDiario.KField(1, 0).Trim & Chr(9) & nsfDiario.KField(21, 0) & Chr(9) & nsfDiario.KField(8, 0) & Chr(9) & bgRara.Trim & Chr(9) & LImportePase & Chr(9) & CDbl(nsfDiario.KField(17, 0)) & Chr(9) & "Importes no coinciden" & vbCrLf)
                                    End If

                                End If
                            End If

                        End If
                        nsfDiario.MoveNext()
                    End While

            End Select
            ' An empty report means no discrepancy was found, or ElTipo was not "0".
            If TextoFinal.ToString = "" Then
                InformeDescuadresXCuentas2 = "OK"
            Else
                InformeDescuadresXCuentas2 = TextoFinal.ToString
            End If

        Catch ex As Exception
            ' Any failure yields only "ERROR"; text already gathered is discarded.
            InformeDescuadresXCuentas2 = "ERROR"
        Finally
            ' Runs on success and on error, so all four handles are always released.
            nsfDiario.CloseDB()
            nsfIva.CloseDB()
            nsfiAllX.CloseDB()
            nsfiAll2.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the Extra lines of one entry agree with the VAT on nsfI's current record.
    ''' A first attempt counts only lines whose description contains the invoice number. If that
    ''' fails, a second attempt sums all the entry's lines against the unmarked Iva01 records of the
    ''' same entry on the same account. nsfDD and nsfI are left filtered and moved.
    ''' </summary>
    Public Function DoubleCheck(ByVal LFecha As String, ByVal LAsiento As String, ByVal SRTC As String, ByVal CtaSop As String, ByVal CtaRep As String, ByVal nsfDD As NSFile, ByVal nsfI As NSFile, ByVal Nfactura As String) As Boolean
        Dim Importe As Double
        Dim CtaPadre As String
        Dim SumE As Double = 0
        Dim SumD As Double = 0
        Dim SinAsiento As Boolean
        Dim LEstado As Integer            ' para cambiar el signo en cada llamada de cta
        Dim LNfactura As String

        Select Case UCase(SRTC)
            ' S R T C  P
            Case "S", "T", "G", "L", "A"
                CtaPadre = CtaSop
                LEstado = 1
            Case "R", "C", "F", "K", "I"
                CtaPadre = CtaRep
                LEstado = -1
            Case Else
                Return False
        End Select
        ' Hay que recorrer todo el extra para comprobar su importe
        ' ya que el que mamta en detrae y el que mamta en carga tambien, por base imponible
        LNfactura = Nfactura
        ' Restricts nsfDD to Extra lines of the given date and entry.
        nsfDD.Filter("FECHA =" & LFecha & " AND ASIENTO =" & LAsiento)
        ' PAra que pueda comprobar que están los dos asientos
        nsfDD.MoveFirst() : SinAsiento = False
        ' SinAsiento turns True as soon as one line is seen. The loop also ends early if a line's
        ' date or entry differs from the arguments.
        Do While Not nsfDD.Eof
            SinAsiento = True
            If LFecha = nsfDD.KField(1, 0) AndAlso LAsiento = nsfDD.KField(3, 0) Then
                If Left(nsfDD.KField(2, 0), Len(CtaPadre)) = CtaPadre Then
                    ' para comprobar que se trata de una familia de facturas de la misma N de DOC
                    If InStr(nsfDD.KField(4, 0), LNfactura) Then
                        Importe = nsfDD.KField(6, 0)
                        SumE = SumE + (Importe * LEstado)
                    End If
                End If
                nsfDD.MoveNext()
            Else
                Exit Do
            End If
        Loop
        ' No Extra line exists for the date and entry, so nothing can match.
        If SinAsiento = False Then        ' Significa que no ha visto nada
            DoubleCheck = False : Exit Function
        End If
        '     Repetición del test puesto arriba
        '     Ahora para la cta 400 o 477.
        ' IMPORTES: 
        ' 17 de IVA sin retención
        ' 18 de retencion
        ' 42 de importe de recargo

        Dim ImpoSinRetener As Double
        Dim ImpoRetenido As Double
        Dim RecargoE As Double
        Dim ImporteDoc As Double
        Dim PorRetencion As Double
        ' Blank amount fields count as 0; others are rounded to two decimals.
        If Trim(nsfI.KField(17, 0)) = "" Then
            ImpoSinRetener = 0.0#
        Else
            ImpoSinRetener = RoundD(nsfI.KField(17, 0), 2)
        End If
        If Trim(nsfI.KField(18, 0)) = "" Then
            ImpoRetenido = 0.0#
        Else
            ImpoRetenido = RoundD(nsfI.KField(18, 0), 2)
        End If
        If Trim(nsfI.Fields(42)) = "" Then
            RecargoE = 0.0#
        Else
            RecargoE = RoundD(nsfI.Fields(42), 2)
        End If
        ' Document VAT is VAT plus retention plus surcharge, e.g. 100 + 0 + 5.20 = 105.20.
        ImporteDoc = RoundD(ImpoSinRetener + ImpoRetenido + RecargoE, 2)
        If Trim(nsfI.KField(16, 0)) = "" Then
            PorRetencion = 0.0#
        Else
            PorRetencion = nsfI.KField(16, 0)
        End If
        ' A nonzero field 16 scales the document VAT as a percentage, e.g. 105.20 at 50 becomes
        ' 52.60.
        If PorRetencion <> 0.0# Then
            ImporteDoc = RoundD(ImporteDoc * (PorRetencion * 0.01), 2)
        End If

        ' PRIMERO COMPRUEBO CON EL + O -.
        If RoundD(SumE, 2) = RoundD(ImporteDoc, 2) Then
            DoubleCheck = True
        Else

            ' Si no coincide, se vuelve a calcular la suma
            SumE = 0

            ' si no coincide, suma solo las lineas que si nos sirven
            ' PERO SIN SIGNO
            nsfDD.Filter("FECHA =" & LFecha & " AND ASIENTO =" & LAsiento)
            ' PAra que pueda comprobar que están los dos asientos
            nsfDD.MoveFirst()
            ' Second sum: the same date and entry, keeping the LEstado sign, but every line on
            ' CtaPadre's accounts counts whatever its description.
            Do While Not nsfDD.Eof
                If LFecha = nsfDD.KField(1, 0) AndAlso LAsiento = nsfDD.KField(3, 0) Then
                    If Left(nsfDD.KField(2, 0), Len(CtaPadre)) = CtaPadre Then
                        Importe = nsfDD.KField(6, 0)
                        SumE = SumE + (Importe * LEstado)
                    End If
                    nsfDD.MoveNext()
                Else
                    Exit Do
                End If
            Loop
            ' Switches nsfI from its single current record to every Iva01 record of the entry; the
            ' caller resets the filter before its next use.
            nsfI.Filter("FECHA CONTABLE =" & LFecha & " AND ASIENTO (DOC) CONTABLE =" & LAsiento)
            nsfI.MoveFirst()
            Do While Not nsfI.Eof
                Dim SUMDEBE16 As Double = 0
                Dim SUMDEBE18 As Double = 0
                ' Only records not yet marked "X" whose field 9 starts with CtaPadre add their
                ' fields 17 and 18; blanks count as 0.
                If Trim(nsfI.KField(19, 0).ToUpper) <> "X" AndAlso Left(nsfI.KField(9, 0), Len(CtaPadre)) = CtaPadre Then
                    If Trim(nsfI.KField(17, 0)) = "" Then
                        SUMDEBE16 = 0.0#
                    Else
                        SUMDEBE16 = nsfI.KField(17, 0)
                    End If
                    If Trim(nsfI.KField(18, 0)) = "" Then
                        SUMDEBE18 = 0.0#
                    Else
                        SUMDEBE18 = nsfI.KField(18, 0)
                    End If
                    SumD = SumD + SUMDEBE16 + SUMDEBE18
                End If : nsfI.MoveNext()
            Loop
            ' Second test: the unfiltered Extra sum against the Iva01 sum, both rounded to two
            ' decimals.
            If RoundD(SumE, 2) = RoundD(SumD, 2) Then
                DoubleCheck = True
            Else
                DoubleCheck = False
            End If
        End If

    End Function

End Module
