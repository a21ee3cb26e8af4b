' Reconciles IVA/IGIC book entries in table Iva01 against journal extract lines in table Extra for
' one company. It returns a tab-separated report of discrepancies, "OK" when there are none, or
' "ERROR" when an exception is raised inside the Try. The control accounts come from the GetTotal
' entries IVA1 and IVA4. The extract is scanned under each prefix in turn, and each date/asiento
' is checked against the book through TripleCheck. Book entries are then checked for type and
' percentage, and the unflagged ones are verified with DoubleCheck and compared with the summed
' extract amounts. Field 19 carries the reconciled flag from one pass to the next.
Imports NSFileControl4

Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json
Imports Syncfusion.XlsIO
Imports System.Text.Json

Partial Module LgVarios

    ''' <summary>
    ''' ElTipo selects the check, and only "0" runs anything, so any other value leaves the report
    ''' empty and returns "OK". Each report line holds the account, date, asiento, concept, extract
    ''' amount, book amount (field 17) and a message, separated by tabs and ending in CRLF.
    ''' </summary>
    Public Function InformeDescuadresXCuentas(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim DB1 As New NSFileControl4.NSFile
        ' DBSBA and DBSBA2 are second handles on Iva01 and Extra. They go to TripleCheck and
        ' DoubleCheck in place of DB1 and DB4, whose cursor positions the loops here depend on.
        Dim DBSBA As New NSFileControl4.NSFile
        Dim DBSBA2 As New NSFileControl4.NSFile
        Dim DB4 As New NSFileControl4.NSFile
        Dim strInvalido As New Text.StringBuilder
        Dim Res As String
        Dim Cuenta As String
        Dim CUENTA_ANT As String = ""
        Dim IVA As String
        Dim IVA_ANT As String = ""
        Dim ORDEN As String
        Dim IVA_ACUM As String
        Dim Acumulador


        Dim CuentaDiar As String = ""
        Dim CuentaDiarAnt As String = ""
        Dim LenCuentaDiar As Integer
        Dim LenCuentaDiarAnt As Integer = 0

        Dim Signo As String = ""
        Dim SignoIva As Integer = 0
        Dim CheckCuentas As String = ""

        Dim CTMayor As String = ""
        Dim ImpIva As String
        Dim ImpIVATOT As Double = 0

        Dim STIPO As String

        Dim FECHA_ANT As String = ""
        Dim ASIENTO_ANT As String = ""
        Dim IMP_ANT As String
        Dim CONCEPTO_IVA As String = ""

        Dim ii As Integer
        Dim tot_registro As Integer

        ' Slots 1 to 6 are filled, index 0 stays unused, and only slots 1 and 4 are read below.
        ' These calls sit outside the Try, so a failure in GetTotal reaches the caller instead of
        ' producing "ERROR".
        Dim IvaXY(6) As String


        For ii = 1 To 6
            IvaXY(ii) = GetTotal("IVA" & ii, Datosdir, EmpresaCn).Trim
        Next

        Try

            ' Because the tables are opened inside the Try, a failure here returns "ERROR", and
            ' the Finally still calls CloseDB on all four handles.
            MainMenu.SharedSubs.OpenTable(DB1, Datosdir + EmpresaCn, "Iva01", Datosdir)
            MainMenu.SharedSubs.OpenTable(DBSBA, Datosdir + EmpresaCn, "Iva01", Datosdir)

            MainMenu.SharedSubs.OpenTable(DB4, (Datosdir + EmpresaCn), "Extra", Datosdir)
            MainMenu.SharedSubs.OpenTable(DBSBA2, (Datosdir + EmpresaCn), "Extra", Datosdir)

            Select Case ElTipo
                Case "0"

                    ' Clears the reconciled flag in field 19 on each Iva01 record the loop
                    ' reaches, so flags from an earlier run do not hide entries from the final
                    ' pass.
                    While DB1.Eof = False
                        DB1.Edit()
                        'TODOS LOS FLAGS IVAS IMPACTADOS O CONTABILIZADOS.
                        DB1.KField(19) = ""
                        DB1.Update()

                        DB1.MoveNext(True)
                    End While

                    'Acumulador por cuenta principal

                    CUENTA_ANT = IvaXY(1)
                    ' CuentaDiarAnt is the prefix that ends the loop below. IVA_ANT holds the
                    ' other control account and is handed to TripleCheck as its counterpart.
                    CuentaDiarAnt = IvaXY(1)
                    IVA_ANT = IvaXY(4)
                    LenCuentaDiarAnt = Len(CuentaDiarAnt)
                    SignoIva = 1 'SUMA

                    If SignoIva = 1 Then
                        Signo = "S"
                    Else
                        Signo = "R"
                    End If

                    'Iremos añadiendo la fecha + asiento para no duplicar comprobaciones
                    CheckCuentas = ""

                    ' The filter selects accounts that start with the prefix. The Left comparison
                    ' below also exits at the first record whose account does not start with it.
                    DB4.Filter("cuenta = " & CUENTA_ANT & "*")
                    DB4.MoveFirst()
                    While DB4.Eof = False
                        tot_registro = 0

                        If Left(DB4.KField(2), LenCuentaDiarAnt) <> CuentaDiarAnt Then
                            Exit While
                        End If

                        FECHA_ANT = DB4.KField(1)
                        ASIENTO_ANT = DB4.KField(3)

                        CTMayor = CFECHA(FECHA_ANT) & ASIENTO_ANT
                        ' CheckCuentas is a "/"-separated list of date+asiento+sign keys, so an
                        ' asiento with several lines on the account is checked only once per pass.
                        ' For example, after the first line of asiento 125 the key for that date,
                        ' then "125S", is appended.
                        If InStr(CheckCuentas, CStr(CTMayor) + Signo) = 0 Then

                            ImpIVATOT = DB4.KField(6) * SignoIva

                            'Iremos guardando las fechas y asiento para checkear si el IVA ha sido contabilizado.
                            DB1.Filter("fecha contable =" & FECHA_ANT & " and ASIENTO (DOC) CONTABLE =" & ASIENTO_ANT)
                            DB1.MoveFirst()

                            ' tot_registro is 0 when the book has entries for that date/asiento
                            ' and TripleCheck agrees, 1 when TripleCheck returns False, and 2 when
                            ' the book has no entry at all.
                            If DB1.RecordCount <> 0 Then
                                'No coinciden
                                If TripleCheck(FECHA_ANT, ASIENTO_ANT, CuentaDiarAnt, IVA_ANT, DBSBA2, DBSBA) = False Then
                                    tot_registro = 1
                                End If
                            Else
                                'No hay registros
                                tot_registro = 2
                            End If

                            Select Case tot_registro
                                Case 0
                                    'Procede ponemos el flag a X.
                                    DB1.MoveFirst()
                                    While DB1.Eof = False
                                        DB1.Edit()
                                        DB1.KField(19) = "X"
                                        DB1.Update()

                                        DB1.MoveNext(True)
                                    End While
                                Case 1
                                    ' The book amount is read from the first filtered Iva01
                                    ' record, where MoveFirst left DB1.
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & CDbl(DB1.KField(17)) & vbTab & "No coincide Diario y Libro" + vbCrLf)
                                Case 2
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & "0" & vbTab & "No existe el apunte de Iva/Igic" + vbCrLf)
                                Case Else
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & CDbl(DB1.KField(17)) & vbTab & "" + vbCrLf)
                            End Select

                            'Actualizamos checkcuentas con la fecha-Asiento-Signo; 
                            CheckCuentas = CheckCuentas & "/" & CTMayor & Signo
                        End If
                        DB4.MoveNext(True)
                    End While

                    'Acumulador por cuenta principal IVA.

                    CUENTA_ANT = IvaXY(4)
                    ' The roles swap here: the IVA4 account becomes the scanned prefix and IVA1
                    ' the counterpart, with sign -1 and key suffix "R". CheckCuentas is reset, so
                    ' a date/asiento already seen in the first pass is checked again.
                    IVA_ANT = CuentaDiarAnt
                    CuentaDiarAnt = IvaXY(4)
                    LenCuentaDiarAnt = Len(CuentaDiarAnt)
                    SignoIva = -1 'RESTA

                    If SignoIva = 1 Then
                        Signo = "S"
                    Else
                        Signo = "R"
                    End If

                    'Iremos añadiendo la fecha + asiento para no duplicar comprobaciones
                    CheckCuentas = ""

                    DB4.Filter("cuenta = " & CUENTA_ANT & "*")
                    DB4.MoveFirst()
                    Dim f4 As Integer = 0
                    While DB4.Eof = False
                        tot_registro = 0

                        If Left(DB4.KField(2), LenCuentaDiarAnt) <> CuentaDiarAnt Then
                            Exit While
                        End If

                        FECHA_ANT = DB4.KField(1)
                        ASIENTO_ANT = DB4.KField(3)

                        CTMayor = CFECHA(FECHA_ANT) & ASIENTO_ANT
                        If InStr(CheckCuentas, CStr(CTMayor) + Signo) = 0 Then

                            ImpIVATOT = DB4.KField(6) * SignoIva

                            'Iremos guardando las fechas y asiento para checkear si el IVA ha sido contabilizado.
                            DB1.Filter("fecha contable =" & FECHA_ANT & " and ASIENTO (DOC) CONTABLE =" & ASIENTO_ANT)
                            DB1.MoveFirst()

                            If DB1.RecordCount <> 0 Then
                                'No coinciden
                                If TripleCheck(FECHA_ANT, ASIENTO_ANT, CuentaDiarAnt, IVA_ANT, DBSBA2, DBSBA) = False Then
                                    tot_registro = 1
                                End If
                            Else
                                'No hay registros
                                tot_registro = 2
                            End If

                            Select Case tot_registro
                                Case 1
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & CDbl(DB1.KField(17)) & vbTab & "No coincide Diario y Libro" + vbCrLf)
                                Case 2
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & "0" & vbTab & "No existe el apunte de Iva/Igic" + vbCrLf)
                                ' Unlike the first pass, a successful match here reports nothing
                                ' and sets no flag, so those book entries still reach the final
                                ' pass.
                                Case 0
                                Case Else
                                    strInvalido.Append(DB4.KField(2).Trim & vbTab & FECHA_ANT & vbTab & ASIENTO_ANT & vbTab & DB4.KField(4).Trim & vbTab & CDbl(DB4.KField(6)) & vbTab & CDbl(DB1.KField(17)) & vbTab & "" + vbCrLf)
                            End Select
                            'Actualizamos checkcuentas con la fecha-Asiento-Signo; 
                            CheckCuentas = CheckCuentas & "/" & CTMayor & Signo
                        End If

                        f4 += 1
                        DB4.MoveNext(True)
                    End While


                    'Quedan las cuentas de IVA con D/C que no estan en el apunte del extracto
                    'Aquí ya pasamos de Mayor a IVA, y sacamos los TC que tengan % IVA, Recargo Eqv, no
                    'porque esos los tratamos desde su apunte de Mayor - Extracto
                    DB1.Filter("")
                    DB1.MoveFirst()

                    Dim conta1 As Long
                    Dim TipoIncorrecto As Boolean = False

                    'Por APUNTE.
                    While DB1.Eof = False
                        conta1 += 1

                        tot_registro = 0
                        ' A type code in field 7 of "00" or blank gives 4. Otherwise a percentage
                        ' in field 13 above 100 gives 99. If field 13 is not numeric, CDbl throws
                        ' and the whole result becomes "ERROR".
                        If DB1.KField(7) = "00" Then
                            tot_registro = 4
                        Else
                            If (Trim(DB1.KField(7)) = "") Then
                                tot_registro = 4
                            Else
                                If CDbl(DB1.KField(13)) > 100 Then
                                    tot_registro = 99
                                End If
                            End If
                        End If

                        Select Case tot_registro
                            Case 4
                                strInvalido.Append((DB1.KField(1).Trim & vbTab & DB1.KField(21) & vbTab & DB1.KField(8) & vbTab & "" & vbTab & "0" & vbTab & CDbl(DB1.KField(17)) & vbTab & "Tipo no correcto" + vbCrLf))
                            Case 99
                                strInvalido.Append((DB1.KField(1).Trim & vbTab & DB1.KField(21) & vbTab & DB1.KField(8) & vbTab & "" & vbTab & "0" & vbTab & CDbl(DB1.KField(17)) & vbTab & "% mayor que 100" + vbCrLf))
                            Case Else
                        End Select
                        If tot_registro <> 0 Then
                            TipoIncorrecto = True
                        End If
                        DB1.MoveNext(True)
                    End While


                    ' Any bad type or percentage skips the amount checks entirely. The report then
                    ' holds only the type errors and the lines from the two extract passes.
                    If Not TipoIncorrecto Then
                        'Iremos por IVA consultando los importes  
                        DB1.MoveFirst()
                        'Por APUNTE.
                        While DB1.Eof = False
                            'Ahora comprobamos los no contabílizados que estén bien.
                            If DB1.KField(19) <> "X" Then
                                ' ImpIVATOT and CONCEPTO_IVA are reset so that a DoubleCheck
                                ' failure reports 0 and an empty concept, not values left over
                                ' from the previous entry.
                                tot_registro = 0
                                ImpIVATOT = 0
                                CONCEPTO_IVA = ""


                                DBSBA.Filter("")
                                ' DBSBA's filter is cleared and the bookmark places it on the same
                                ' record as DB1. DoubleCheck then receives it together with the
                                ' date (21), asiento (8), type (10), both control accounts and the
                                ' trimmed field 5.
                                DBSBA.BookMark = DB1.BookMark
                                If DoubleCheck(DB1.KField(21), DB1.KField(8), DB1.KField(10), IvaXY(1), IvaXY(4), DBSBA2, DBSBA, Trim(DB1.KField(5))) = False Then
                                    tot_registro = 3
                                Else
                                    DB1.Edit()
                                    DB1.KField(19) = "X"
                                    DB1.Update()
                                End If

                                Select Case tot_registro
                                    Case 3
                                        strInvalido.Append(DB1.KField(1).Trim & vbTab & DB1.KField(21) & vbTab & DB1.KField(8) & vbTab & CONCEPTO_IVA.Trim & vbTab & CDbl(ImpIVATOT) & vbTab & CDbl(DB1.KField(17)) & vbTab & "No coinciden los datos. Revisar cuenta Cliente, Fecha e importes" + vbCrLf)
                                    Case 1
                                    Case 2
                                    Case Else
                                End Select
                                If tot_registro = 0 Then
                                    ImpIVATOT = 0

                                    'BASADO EN IGIC
                                    Select Case UCase(DB1.KField(10))
                                        Case "S", "T", "G", "L", "A"
                                            CuentaDiar = IvaXY(1)
                                            SignoIva = 1
                                        Case "R", "C", "F", "K", "I"
                                            CuentaDiar = IvaXY(4)
                                            SignoIva = -1
                                        Case Else
                                    End Select

                                    ' The extract is filtered to the entry's date and asiento.
                                    ' Every line whose account starts with CuentaDiar is added,
                                    ' and CONCEPTO_IVA ends holding the concept of the last
                                    ' matching line.
                                    DB4.Filter("FECHA =" & DB1.KField(21) & " AND ASIENTO =" & DB1.KField(8))
                                    DB4.MoveFirst()

                                    While DB4.Eof = False
                                        'IVA tipo S,T... sumatorio por cuenta
                                        If CuentaDiar = Left(DB4.KField(2), Len(CuentaDiar)) Then
                                            ImpIVATOT = ImpIVATOT + (DB4.KField(6) * SignoIva)
                                            CONCEPTO_IVA = DB4.KField(4)
                                        End If
                                        DB4.MoveNext(True)
                                    End While

                                    ' The amounts are compared at two decimals. For example, type
                                    ' "R" with IVA4 lines of 21.00 and 10.50 sums to -31.50; a
                                    ' book amount of -31.50 passes, while 31.50 is reported.
                                    If RoundD(ImpIVATOT, 2) <> RoundD(DB1.KField(17), 2) Then
                                        strInvalido.Append(DB1.KField(1).Trim & vbTab & DB1.KField(21) & vbTab & DB1.KField(8) & vbTab & CONCEPTO_IVA.Trim & vbTab & CDbl(ImpIVATOT) & vbTab & CDbl(DB1.KField(17)) & vbTab & "Importes no coinciden" + vbCrLf)
                                    End If
                                End If
                            End If
                            DB1.MoveNext(True)
                        End While
                        'Fin del bucle por apunte.
                    End If
            End Select

            ' An empty builder means no check added a line, whether because all passed or because
            ' ElTipo was not "0".
            If strInvalido.ToString = "" Then
                Res = "OK"
            Else
                Res = strInvalido.ToString
            End If

        Catch e As Exception
            ' Any exception inside the Try discards the lines already collected and returns only
            ' "ERROR".
            Res = "ERROR"
        Finally
            DB1.CloseDB()
            DBSBA.CloseDB()
            DB4.CloseDB()
            DBSBA2.CloseDB()
        End Try

        InformeDescuadresXCuentas = Res
    End Function

End Module
