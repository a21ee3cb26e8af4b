' Reconciles journal lines against the IVA/IGIC book, meaning the table filtered on "Fecha
' contable" and "ASIENTO (DOC) CONTABLE". The ComprobarIva functions take one accounting entry,
' given by its date and document number. They sort each journal line through CheckAccountType
' against the list of VAT accounts, total the book rows of the same entry, and return a status
' code from comparing both sets of totals rounded to two decimals. The report functions open
' per-company tables with MainMenu.SharedSubs.OpenTable and walk them with Filter, MoveFirst, EOF
' and MoveNext. They return a tab-separated list of problems, "OK", or an error word, and
' InformeDescuadres routes a type code to one of them. CrearIvaCero works the other way, adding
' zero-quota book rows from such a list.
Imports System.Text
Imports NSFileControl4
Imports System.Linq

Partial Module LgVarios

    ''' <summary>
    ''' Every classified journal line adds the same Ecant argument, not its own amount, so each
    ''' journal total is Ecant times the number of lines of that type. Returns 2 when four things
    ''' agree to two decimals: the S rows' field-15 total equals the adjusted R base total, and the
    ''' R quota total, the S quota total and BaseH are all equal. Otherwise it returns 6.
    ''' </summary>
    Public Function ComprobarIvaSP(ByVal CtaIVA() As String, ByVal fech As String, ByVal Doc As String, ByVal Extr As NSFile, ByVal Nsfi As NSFile, ByVal Ecant As Double) As Integer
        Dim BasePre, CuotaPre As Double
        Dim CuotaD, CuotaH, BaseD, BaseH As Double
        Dim IVAD, IVAH, TIVAD, TIVAH, DTD, DTH, TIVAS As Double
        Dim Compa As Double

        TIVAD = 0
        BaseH = 0
        TIVAH = 0
        DTD = 0
        DTH = 0

        ' The date goes through CFECHA and the document number through the "000000" pattern, while
        ' the book filter below uses fech and Doc exactly as passed.
        Extr.Filter("fecha =" & CFECHA(fech) & " and asiento =" & Format(Doc, "000000"), 0, 2000000000, "", "")
        Do While Extr.EOF = False

            Compa = Extr.KField(6, 0)

            Select Case CheckAccountType(Extr.KField(2, 0), CtaIVA)
                Case 0
                    BaseH += Ecant

                Case 1
                    CuotaH += Ecant

                Case 2
                    TIVAD += Ecant

                Case 3
                    IVAD += Ecant

                Case 4
                    ' Type 4 lines whose field 5 is "2" are left out of DTH.
                    If Extr.KField(5, 0) <> "2" Then
                        DTH += Ecant
                    End If

                Case 5
                    DTD += Ecant

                Case 6
                    TIVAS += Ecant

            End Select
            Extr.MoveNext(True)
        Loop

        Nsfi.Filter("Fecha contable =" & fech & " and ASIENTO (DOC) CONTABLE =" & Doc, 0, 2000000000, "", "")
        Nsfi.MoveFirst()
        Dim aa As Double
        Dim bb As Double
        Do Until Nsfi.EOF
            ' Reading stops at the first row whose date (field 21) or document (field 8) differs
            ' as a string from the arguments, so only the leading matching rows are totalled.
            If Nsfi.KField(21, 0) <> fech Or Nsfi.KField(8, 0) <> Doc Then Exit Do
            If Nsfi.KField(10, 0) = "R" Then
                BaseD += Nsfi.KField(6, 0)
                BasePre = Nsfi.KField(15, 0)
                ' The quota is the sum of fields 17 and 18.
                CuotaPre = CDbl(Nsfi.KField(17, 0)) + CDbl(Nsfi.KField(18, 0))

                Dim aux As Double = Nsfi.KField(16, 0)

                ' Field 16 is read as a percentage. With base 100, quota 21 and field 16 = 50, aux
                ' is 0.5. The base becomes 100 - (21 - 10.5) = 89.5 and the quota 10.5, so the
                ' part taken off the quota also comes off the base.
                aux = aux * 0.01
                If aux <> 0 Then
                    BasePre = BasePre - (CuotaPre - (CuotaPre * aux))
                    CuotaPre = CuotaPre * aux
                End If

                IVAH += BasePre
                CuotaD += CuotaPre
            ElseIf Nsfi.KField(10, 0) = "S" Then
                ' S rows keep their base and quota in separate totals (aa, bb) and get no
                ' percentage adjustment.
                TIVAH += Nsfi.KField(6, 0)
                aa += Nsfi.KField(15, 0)

                bb = bb + Nsfi.KField(17, 0) + Nsfi.KField(18, 0)
            End If

            Nsfi.MoveNext(True)
        Loop

        ' VB's And evaluates all four comparisons; each side is rounded to cents before comparing.
        If RoundD(aa, 2) = RoundD(IVAH, 2) And RoundD(CuotaD, 2) = RoundD(bb, 2) And RoundD(CuotaD, 2) = RoundD(BaseH, 2) And RoundD(bb, 2) = RoundD(BaseH, 2) Then
            Return 2
        Else
            Return 6
        End If

    End Function

    ''' <summary>
    ''' Returns 0 when the book has no rows for the entry. It returns 2 when the VAT account total
    ''' matches the book quota and the base total matches the book base. It returns 3 when only the
    ''' quotas match, 2 when the quotas match with opposite sign and the journal total is negative,
    ''' and 1 otherwise.
    ''' </summary>
    Public Function ComprobarIvaS(ByVal CtaIVA() As String, ByVal fech As String, ByVal Doc As String, ByVal Porasientox As Boolean, ByVal Extr As NSFile, ByVal Nsfi As NSFile) As Integer
        Dim CuotaD, CuotaH, BaseD, BaseH As Double
        Dim IVAD, IVAH, TIVAD, TIVAH, DTD, DTH As Double
        Dim cuota As Double
        Dim BaseDP As Double
        Dim BaseHP As Double
        Dim EXISTEI As Boolean = False


        ' With Porasientox the journal is filtered by the six-digit document alone, across all
        ' dates; otherwise date and document are used as passed.
        If Porasientox = True Then Extr.Filter("asiento =" & Format(Doc, "000000"), 0, 2000000000, "", "") Else Extr.Filter("fecha =" & fech & " and asiento =" & Doc, 0, 2000000000, "", "")
        Extr.MoveFirst()
        Do While Extr.EOF = False
            DTH = Extr.KField(6, 0)

            ' Type 0 lines go to the VAT total (IVAH), type 1 to IVAD and type 2 to the base
            ' (BaseD); other types are ignored.
            Select Case CheckAccountType(Extr.KField(2, 0), CtaIVA)
                Case 0
                    IVAH += DTH
                Case 1
                    IVAD += DTH
                Case 2
                    BaseD += DTH
            End Select

            Extr.MoveNext(True)
        Loop

        Nsfi.Filter("Fecha contable =" & fech & " and ASIENTO (DOC) CONTABLE =" & Doc, 0, 2000000000, "", "")
        Nsfi.MoveFirst()
        Dim DtoPor As Double

        Do Until Nsfi.EOF
            ' The flag is set before the range check, so even a first row belonging to another
            ' entry makes the result nonzero.
            EXISTEI = True

            If Nsfi.KField(21, 0) <> fech Or Nsfi.KField(8, 0) <> Doc Then Exit Do
            'Suma la base
            BaseH += Nsfi.KField(6, 0)
            BaseHP = Nsfi.KField(15, 0)
            'Suma TI
            cuota = CDbl(Nsfi.KField(17, 0)) + CDbl(Nsfi.KField(18, 0))
            'Sumamos porcentage de descuento
            If Nsfi.KField(16, 0).Trim = "" Then
                DtoPor = 0
            Else
                ' A blank field 16 means no adjustment; otherwise it is a percentage, e.g. "25"
                ' becomes 0.25.
                DtoPor = CDbl(Nsfi.KField(16, 0))
                DtoPor *= 0.01
            End If


            If DtoPor <> 0 Then

                ' Same adjustment as in ComprobarIvaSP: for base 200, quota 42 and 25 %, the base
                ' becomes 200 - (42 - 10.5) = 168.5 and the quota 10.5.
                BaseHP = BaseHP - (cuota - (cuota * DtoPor))



                cuota = cuota * DtoPor
            End If

            BaseDP += BaseHP
            CuotaH += cuota


            Nsfi.MoveNext(True)
        Loop

        If EXISTEI = False Then
            Return 0
        Else

            ' Comparisons are rounded to two decimals; only CuotaH, the adjusted quota, enters the
            ' quota test.
            If RoundD(IVAH, 2) = RoundD(CuotaH, 2) And RoundD(BaseD, 2) = RoundD(BaseH, 2) Then
                Return 2

            ElseIf (RoundD(CuotaH, 2) < 0) And RoundD(IVAH, 2) = RoundD(CuotaH, 2) And RoundD(BaseD, 2) = RoundD(BaseH, 2) Then
                Return 2
            ElseIf RoundD(IVAH, 2) = RoundD(CuotaH, 2) Then
                ' 3 flags an entry whose quota agrees but whose base does not.
                Return 3
            ElseIf (IVAH < 0) And RoundD(IVAH, 2) = RoundD(-CuotaH, 2) Then
                Return 2
            Else
                Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when the book has no rows for the entry. It returns 2 when the quota, base and
    ''' euro base all agree, or when quota and base agree and BaseH plus TIVAH matches the euro
    ''' base. It returns 4 when only that last sum differs, 3 when only the quota agrees, 2 for a
    ''' positive quota equal without sign reversal, and 1 otherwise.
    ''' </summary>
    Public Function ComprobarIvaR(ByVal CtaIVA() As String, ByVal fech As String, ByVal Doc As String, ByVal Porasientox As Boolean, ByVal Extr As NSFile, ByVal Nsfi As NSFile) As Integer
        Dim CuotaD, CuotaH, BaseD, BaseH As Double
        Dim IVAD, IVAH, TIVAD, TIVAH, DTD, DTH As Double
        Dim BaseIva, BaseIvaEur As Double
        Dim Tipo190 As Double
        Dim EXISTEI As Boolean = False

        IVAD = 0
        BaseH = 0
        TIVAH = 0
        DTD = 0
        DTH = 0

        If Porasientox = True Then Extr.Filter("asiento =" & Format(Doc, "000000"), 0, 2000000000, "", "") Else Extr.Filter("fecha =" & fech & " and asiento =" & Doc, 0, 2000000000, "", "")
        Extr.MoveFirst()
        Dim aux As Double

        Do While Extr.EOF = False
            DTH = Extr.KField(6, 0)

            Select Case CheckAccountType(Extr.KField(2, 0), CtaIVA)
                Case 0
                    TIVAD += DTH
                Case 1
                    IVAH += DTH
                    ' BaseH takes the running TIVAD total of type 0 lines already read, so line
                    ' order matters. A type 0 line of 5 followed by a type 1 line of 21 adds -21 +
                    ' 5 = -16 to BaseH; in the reverse order it adds -21.
                    BaseH = BaseH + (DTH * -1) + TIVAD

                Case 2
                    DTD += DTH
                    ' Type 2 amounts enter the base with their sign reversed, while type 5 amounts
                    ' below enter it unchanged.
                    aux = DTH * -1
                    BaseD = BaseD + aux

                Case 3
                    IVAD = IVAD + DTH

                Case 4
                    If Extr.KField(5, 0) <> "2" Then
                        BaseH += DTH
                    End If
                Case 5
                    BaseD += DTH
                Case 6
                    aux = DTH
                    TIVAH += aux


                Case Else
                    'Suenlas y comisiones TIVA <> 0
                    'Exceptuamos la cuenta de Clientes porque en la base suenla esta cubierta.
                    If Mid(Extr.KField(2, 0), 1, 2) <> "57" Then

                        'Es una cuenta de suenlas y comisiones que no lleva IVA
                        BaseD += DTH
                    End If

            End Select

            Extr.MoveNext(True)
        Loop

        Nsfi.Filter("Fecha contable =" & fech & " and ASIENTO (DOC) CONTABLE =" & Doc, 0, 2000000000, "", "")
        Nsfi.MoveFirst()


        Do Until Nsfi.EOF
            EXISTEI = True
            If Nsfi.KField(21, 0) <> fech Or Nsfi.KField(8, 0) <> Doc Then Exit Do
            'Suma la base
            BaseIva += Nsfi.KField(6, 0)
            BaseIvaEur += Nsfi.KField(15, 0)
            'Suma TI
            CuotaD = CuotaD + Nsfi.KField(17, 0) + Nsfi.KField(18, 0)
            'Suma TI 190
            Tipo190 = Nsfi.KField(29, 0)
            ' Tipo190 is overwritten on each row rather than summed, so the checks below use field
            ' 29 of the last row read.
            Nsfi.MoveNext(True)


        Loop

        If EXISTEI = False Then
            Return 0
        Else


            ' The journal quota IVAD is compared with the negated book quota, and the base with
            ' the negated book base plus Tipo190.
            If RoundD(IVAD, 2) = RoundD(-CuotaD, 2) And RoundD(BaseD, 2) = RoundD(-BaseIva + Tipo190, 2) And RoundD(BaseH, 2) = RoundD(BaseIvaEur, 2) Then

                Return 2
            ElseIf RoundD(IVAD, 2) = RoundD(-CuotaD, 2) And RoundD(BaseD, 2) = RoundD(-BaseIva, 2) Then

                ' 4 marks an entry where quota and base agree but the euro base (field 15) differs
                ' from BaseH plus the type 6 total.
                If RoundD(BaseH + TIVAH, 2) = RoundD(BaseIvaEur, 2) Then
                    Return 2
                Else


                    Return 4
                End If

            ElseIf RoundD(IVAD, 2) = RoundD(-CuotaD, 2) Then
                Return 3
            ElseIf (IVAD > 0) And RoundD(IVAD, 2) = RoundD(CuotaD, 2) Then
                Return 2
            Else
                Return 1
            End If
        End If

    End Function
    ''' <summary>
    ''' ElTipo is forwarded unchanged to the chosen report; any code other than "0", "3", "4", "5"
    ''' or "9" returns "ERROR".
    ''' </summary>
    Public Function InformeDescuadres(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Select Case ElTipo
            Case "0"
                Return InformeDescuadresXCuentas(ElTipo, Datosdir, EmpresaCn)
            Case "3"
                Return InformeDescuadresXIngresosGastos(ElTipo, Datosdir, EmpresaCn)
            Case "4"
                Return ComprobarIvaCero(ElTipo, Datosdir, EmpresaCn)
            Case "5"
                Return InformeIvasVacios(ElTipo, Datosdir, EmpresaCn)
            Case "9"
                Return BuscaDescuadrePorCanal(ElTipo, Datosdir, EmpresaCn)
            Case Else
                Return "ERROR"
        End Select
    End Function


    ''' <summary>
    ''' Cross-checks one account's journal lines with the book rows of one VAT type in both
    ''' directions. Each journal line without a book row of equal quota, and each book row without a
    ''' journal line of equal amount, becomes a tab-separated report line. The result is the report,
    ''' "OK" when nothing was found, "ERROR" when the account has no journal lines, or "Error" on
    ''' any exception.
    ''' </summary>
    Public Function ComprobarCuentaIvaconTipo(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim SeHaHalladoCoincidencia As Boolean
        Dim ContadorTotalCuentas As Integer = 0
        Dim ContadorCuentasOK As Integer = 0

        Dim ImporteIVAEncontrado As Double
        Dim Tipo190Encontrado As Double
        Dim IvaEncontrado As Double

        Dim Asiento As String
        Dim Cuenta As String
        Dim Importe As Double
        Dim Campo15 As String
        Dim Campo19 As String = ""

        Dim EmpresaPivot As String

        Dim SmlVoid As String


        Dim Mensaje As New Text.StringBuilder
        Dim MensajeIva As String = ""
        Dim MesajeDiario As String = ""
        Dim TipoIvaIncluido As Boolean = False
        Dim TipoIvaEncontrado190 As Double


        Dim Extra As New NSFile("", "", False)
        Dim IvaDeExtra As New NSFile("", "", False)

        EmpresaPivot = EmpresaCn

        ' ElTipo is "account#type letter#diary code"; the split is read outside the Try, so fewer
        ' than three parts raises IndexOutOfRangeException to the caller.
        Dim arrTipo() As String = Split(ElTipo, "#")

        SmlVoid = arrTipo(0)
        MensajeIva = arrTipo(1)
        MesajeDiario = arrTipo(2)

        Try

            ' Extra holds the IVA01 book and IvaDeExtra the EXTRA journal, despite their names.
            MainMenu.SharedSubs.OpenTable(Extra, Datosdir & EmpresaPivot, "IVA01", Datosdir)


            MainMenu.SharedSubs.OpenTable(IvaDeExtra, Datosdir & EmpresaPivot, "EXTRA", Datosdir)
            IvaDeExtra.Filter("Cuenta=" & SmlVoid, 0, 2000000000, "", "")

            ' The Finally block still closes both tables on this early return.
            If IvaDeExtra.RecordCount = 0 Then
                Return "ERROR"
            End If
            ' Type letters map to a second book code: S to G, R to F, T to L and C to K; only R
            ' and C flip the sign of journal amounts. Any other letter leaves Campo19 empty.
            If MensajeIva = "S" Then
                Campo19 = "G"

            ElseIf MensajeIva = "R" Then
                Campo19 = "F"
                TipoIvaIncluido = True
            ElseIf MensajeIva = "T" Then
                Campo19 = "L"

            ElseIf MensajeIva = "C" Then
                Campo19 = "K"
                TipoIvaIncluido = True

            End If

            Do Until IvaDeExtra.EOF = True

                Asiento = IvaDeExtra.KField(3, 0)

                If TipoIvaIncluido = True Then
                    ' For R and C, a journal amount of 21 is looked for as a book quota of -21.
                    ImporteIVAEncontrado = IvaDeExtra.KField(6, 0) * -1
                Else
                    ImporteIVAEncontrado = IvaDeExtra.KField(6, 0)

                End If

                ' The date is not part of this filter, so book rows of the same document number on
                ' other dates also match.
                Extra.Filter("S/R/T/C = " & MesajeDiario & " or S/R/T/C = " & Campo19 & " and ASIENTO (DOC) CONTABLE = " & Asiento & " and TIPO IVA/IGIC = " & MensajeIva, 0, 2000000000, "", "")

                Extra.MoveFirst()
                SeHaHalladoCoincidencia = False

                'LA CUENTA NO ESTA EN EL DIARIO CON EL ASIENTO QUIERE YO QUIERO

                If Extra.RecordCount = 0 Then

                    Mensaje.Append(IvaDeExtra.KField(2, 0) & vbTab & IvaDeExtra.KField(1, 0) & vbTab & IvaDeExtra.KField(3, 0) & vbTab & IvaDeExtra.KField(6, 0) & vbTab & "No tiene equivalencia en el libro de IVA/IGIC" & vbNewLine)
                    SeHaHalladoCoincidencia = True

                ElseIf Extra.RecordCount >= 1 Then

                    Do Until Extra.EOF

                        ' This direction compares quotas exactly, without rounding, unlike the
                        ' second pass.
                        If ImporteIVAEncontrado = Extra.KField(17, 0) Then
                            SeHaHalladoCoincidencia = True
                            Exit Do
                        End If
                        Extra.MoveNext(True)

                    Loop
                    If SeHaHalladoCoincidencia = False Then

                        Mensaje.Append(IvaDeExtra.KField(2, 0) & vbTab & IvaDeExtra.KField(1, 0) & vbTab & IvaDeExtra.KField(3, 0) & vbTab & IvaDeExtra.KField(6, 0) & vbTab & "No tiene equivalencia en el libro de IVA/IGIC" & vbNewLine)

                    End If

                End If

                ContadorTotalCuentas += 1
                IvaDeExtra.MoveNext(True)
            Loop

            ' Second pass: every book row of the type, whatever its entry, is looked for in the
            ' account's journal lines.
            Extra.Filter("S/R/T/C = " & MesajeDiario & " or S/R/T/C =" & Campo19 & " AND TIPO IVA/IGIC = " & MensajeIva, 0, 2000000000, "", "")
            Extra.MoveFirst()
            Do Until Extra.EOF

                ContadorCuentasOK += 1

                SeHaHalladoCoincidencia = False
                ImporteIVAEncontrado = Extra.KField(17, 0)

                ' This filter replaces the one IvaDeExtra was walking in the first pass, which is
                ' finished by now.
                IvaDeExtra.Filter("ASIENTO = " & Extra.KField(8, 0) & " And cuenta =" & Trim(SmlVoid), 0, 2000000000, "", "")
                IvaDeExtra.MoveFirst()

                If IvaDeExtra.RecordCount = 0 Then

                    Mensaje.Append(Extra.KField(9, 0) & vbTab & Extra.KField(21, 0) & vbTab & Extra.KField(8, 0) & vbTab & Extra.KField(12, 0) & vbTab & " no tiene equivalencia en el diario" & vbNewLine)

                    ' Skips the amount search and goes straight to the next book row.
                    GoTo Siguiente_extraRecord
                Else

                    Do Until IvaDeExtra.EOF

                        ' The book quota is negated for R and C as in the first pass, then rounded
                        ' to cents before it is compared with the journal amount.
                        If RoundD(If(TipoIvaIncluido, -ImporteIVAEncontrado, ImporteIVAEncontrado), 2) = IvaDeExtra.KField(6, 0) Then

                            SeHaHalladoCoincidencia = True
                            Exit Do
                        End If
                        IvaDeExtra.MoveNext(True)

                    Loop
                    If SeHaHalladoCoincidencia = False Then

                        Mensaje.Append(Extra.KField(9, 0) & vbTab & Extra.KField(21, 0) & vbTab & Extra.KField(8, 0) & vbTab & Extra.KField(12, 0) & vbTab & " no tiene equivalencia en el diario" & vbNewLine)

                    End If

                End If

Siguiente_extraRecord:
                Extra.MoveNext(True)

            Loop
            ' Extra is closed here and again in Finally.
            Extra.CloseDB()
            ' The report is returned when any text was collected; otherwise "OK".
            If Mensaje.Length > 0 Then Return Mensaje.ToString Else Return "OK"
        Catch ex As Exception
            ' This path returns "Error", unlike the "ERROR" of a missing account.
            Return "Error"
        Finally
            IvaDeExtra.CloseDB()
            Extra.CloseDB()
        End Try

    End Function



    ''' <summary>
    ''' Lists the date and document of each IVA01 row whose field 7 is blank, one tab-separated line
    ''' per row. It returns "OK" when there are none and "Error" on any exception; ElTipo is not
    ''' used.
    ''' </summary>
    Public Function InformeIvasVacios(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim IvaMirar As New NSFile("", "", False)
        Dim Mensaje As New System.Text.StringBuilder
        Dim EmpresaPivot As String
        EmpresaPivot = EmpresaCn

        Try


            MainMenu.SharedSubs.OpenTable(IvaMirar, Datosdir & EmpresaPivot, "IVA01", Datosdir)

            ' No MoveFirst is called, so the scan starts at whatever row OpenTable leaves current.
            Do Until IvaMirar.EOF
                If Trim(IvaMirar.KField(7, 0)) = "" Then

                    Mensaje.Append(IvaMirar.KField(21, 0)) 'Fecha
                    Mensaje.Append(vbTab)

                    Mensaje.Append(IvaMirar.KField(8, 0)) 'Asiento 
                    Mensaje.Append(vbNewLine)

                End If
                IvaMirar.MoveNext(True)
            Loop

            If Trim(Mensaje.ToString) = "" Then
                Return "OK"
            Else
                Return Mensaje.ToString
            End If
        Catch ex As Exception
            Return "Error"
        Finally
            IvaMirar.CloseDB()
        End Try


    End Function

    ''' <summary>
    ''' Adds one IVA01 row with zero quota for each line of a tab-separated list and returns "OK".
    ''' Any exception returns "ERROR"; rows already written by Update are not removed here.
    ''' </summary>
    Public Function CrearIvaCero(ByVal ElTipo As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim Arr() As String
        Dim Mensaje() As String
        Dim Contador As Integer = 0
        Dim Cuenta As String = ""
        Dim Libro As String = ""
        Dim Titulo As String = ""
        Dim SR As String = ""
        Dim Asiento As String = ""
        Dim Importe As Double = 0
        Dim Importe_in_eur As Double = 0
        Dim Hot As New NSFile("", "", False)
        Dim Extra As New NSFile("", "", False)
        Dim Doc As String = ""
        Dim EmpresaPivot As String
        Dim Refe As String = ""

        EmpresaPivot = EmpresaCn

        Dim fech As String

        ' ElTipo is "book for other types#book for R, C, F, K#date#list". Each list line holds the
        ' type letter, account, document, entry number and amount, separated by tabs.
        Arr = Split(ElTipo, "#")

        Try

            MainMenu.SharedSubs.OpenTable(Hot, Datosdir & EmpresaPivot, "IVA01", Datosdir)
            MainMenu.SharedSubs.OpenTable(Extra, Datosdir & EmpresaPivot, "EXTRA", Datosdir)

            ' A trailing empty line leaves Auxi with one element, so Auxi(1) throws and the method
            ' returns "ERROR" after the earlier rows.
            Mensaje = Split(Arr(3), vbNewLine)

            fech = Arr(2)

            For Contador = 0 To Mensaje.Count - 1
                Dim Auxi() As String
                Auxi = Split(Mensaje(Contador), vbTab)
                Cuenta = Auxi(1).Trim
                SR = Auxi(0).Trim
                Importe = Auxi(4)
                Importe_in_eur = Importe
                Doc = Auxi(2)
                Dim Prueba As String = Auxi(2)

                ' InStr returns the start position for an empty SR, so a blank type also selects
                ' the second book.
                If InStr(1, "RCFK", SR) <> 0 Then
                    Libro = Arr(1)
                Else
                    Libro = Arr(0)
                End If

                ' The journal line of the same entry and account supplies the invoice reference.
                ' Refe is not reset per line, so a line without a match reuses the previous line's
                ' reference, or "" for the first.
                Extra.Filter("ASIENTO =" & Auxi(3) & " And CUENTA =" & Cuenta, 0, 2000000000, "", "")
                Extra.MoveFirst()

                If Extra.RecordCount <> 0 Then
                    If Extra.KField(22, 0).Trim = "" Then
                        Titulo = UCase(Trim(Extra.KField(4, 0)))
                        ' The reference is taken from the upper-cased description, first after
                        ' "FRA." and then after "FACTURA".
                        Refe = GetRef(UCase(Titulo), UCase("Fra."))
                        If Trim(Refe) = "" Then

                            Refe = GetRef(Titulo, "FACTURA")

                        End If

                    Else

                        Refe = Extra.KField(22, 0)

                    End If

                End If

                ' The new row stores the absolute amount as both base (fields 6, 15 and 31) and
                ' zero in quotas 17 and 18 and discount 16.
                With Hot
                    .AddNew()
                    .KField(1, 0) = Cuenta.Trim
                    .KField(2, 0) = GetTitulo(Cuenta.Trim, Datosdir, EmpresaPivot)
                    .KField(3, 0) = ""
                    .KField(5, 0) = Refe


                    ' A list amount of "-12.5" is stored as 12.5.
                    Importe = System.Math.Abs(CDbl(Auxi(4)))
                    Importe_in_eur = Importe

                    .KField(16, 0) = "0"

                    .KField(6, 0) = CStr(Importe)
                    .KField(7, 0) = fech
                    .KField(8, 0) = Auxi(3)
                    .KField(9, 0) = Libro
                    .KField(10, 0) = SR
                    .KField(11, 0) = Doc
                    ' The order number comes from GetOrden for this company and type letter.
                    .KField(12, 0) = MainMenu.SharedSubs.GetOrden(EmpresaPivot, SR, Datosdir)
                    .KField(13, 0) = "0"
                    .KField(14, 0) = "0"
                    .KField(15, 0) = CStr(RoundD(Importe_in_eur, 2))
                    .KField(16, 0) = "0"
                    .KField(17, 0) = "0"
                    .KField(18, 0) = "0"
                    .KField(19, 0) = ""
                    ' Field 21 gets the document column, the same value as field 11.
                    .KField(21, 0) = Prueba
                    .KField(22, 0) = Refe
                    .KField(24, 0) = ""
                    .KField(25, 0) = ""
                    .KField(26, 0) = ""
                    .KField(27, 0) = ""
                    .KField(28, 0) = ""
                    .KField(29, 0) = "0"
                    .KField(30, 0) = ""
                    .KField(31, 0) = CStr(Importe)

                    .KField(34, 0) = ""
                    .KField(36, 0) = Refe
                    .KField(37, 0) = ""
                    .Fields("Tipo Factura") = ""
                    .Fields("Tipo gasto o ingreso") = ""
                    .Fields("fecha grabacion") = Date.Today.ToShortDateString

                    .Update()
                End With
                ' Each line of the list is written as one row.
            Next


            Return "OK"
        Catch ex As Exception
            Return "ERROR"
        Finally
            Hot.CloseDB()
            Extra.CloseDB()
        End Try
    End Function

End Module
