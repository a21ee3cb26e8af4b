' Checks a company's chart of accounts, or its cost-centre tree, against the digit lengths
' configured per level and builds a report of accounts that do not fit. The report can also repair
' them. AnalizarPlan and AnalizarCentrosDeCosto share the same two-pass shape. The first pass
' walks level-0 (posting) accounts and checks their length and that every parent prefix exists.
' The second walks the higher-level accounts and checks their length and stored level. In option 2
' both delete, relevel and insert records, but only when TieneApuntes finds no entries on any
' account slated for deletion. The three BorrarCuenta overloads share one core that refuses to
' delete an account that has entries.
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports NSFileControl4
Imports Newtonsoft.Json

Partial Class ObviNor


    ''' <summary>
    ''' Validates the PLANC chart against the NIVEL1..NIVEL5 and AUX1..AUX3 lengths and returns the
    ''' result through Present. When m.GetOption is 2 it also repairs PLANC, using the accounts
    ''' collected during the two passes.
    ''' </summary>
    Private Function AnalizarPlan(ByVal m As AlriRia.Menu) As String
        Dim cta As String
        Dim n As Integer, nadig As Integer, ndig As Integer, nivelcnt As Integer
        Dim ok As Boolean
        Dim maxaux As Integer
        Dim aux(2) As Integer
        Dim N_ctasinestruc As New Collection
        Dim N_ctadenivelerroneo As New Collection
        Dim N_ctademayorinexistentes As New Collection
        Dim N_ctademayorsinestructura As New Collection
        Dim aux2 As Integer
        Dim finblanco As Boolean
        Dim erroneo(5) As Boolean
        Dim tieneapuntes As Boolean
        Dim nivel As Integer
        Dim nivele(5) As Integer
        Dim mayor(5) As String
        Dim niveles As Integer
        Dim tieneapuntes2 As String
        Dim nsfma As NSFile
        Dim nsfmn As NSFile
        Dim nsfa As NSFile
        Dim nsfe As NSFile
        Dim s As Long

        ' Prefixing "0" lets an empty total convert to 0 instead of failing in CInt, and a level
        ' or auxiliary length of 0 means "not used".
        maxaux = GetMaxAux(GetTotal("AUX", ""))
        aux(0) = CInt("0" & GetTotal("AUX1", ""))
        aux(1) = CInt("0" & GetTotal("AUX2", ""))
        aux(2) = CInt("0" & GetTotal("AUX3", ""))

        nivele(1) = CInt("0" & GetTotal("NIVEL1", ""))
        nivele(2) = CInt("0" & GetTotal("NIVEL2", ""))
        nivele(3) = CInt("0" & GetTotal("NIVEL3", ""))
        nivele(4) = CInt("0" & GetTotal("NIVEL4", ""))
        nivele(5) = CInt("0" & GetTotal("NIVEL5", ""))

        ' niveles becomes the number of consecutive configured levels; for example, lengths
        ' 1,2,3,0,0 give 3.
        For n = 1 To 5
            If nivele(n) = 0 Then
                niveles = (n - 1)
                Exit For
            End If
        Next
        ' When all five levels are set the loop never exits early, so niveles is still 0 here and
        ' is set to 5.
        If niveles = 0 Then niveles = 5

        ' Two separate handles on PLANC: nsfmn carries the filtered, sorted cursor of the first
        ' loop, while nsfma is used for key seeks and later edits, so seeking does not move the
        ' loop's position.
        nsfma = New NSFile
        OpenTable(nsfma, m.Empresa, "PLANC")

        nsfmn = New NSFile
        OpenTable(nsfmn, m.Empresa, "PLANC")

        nsfa = New NSFile
        ' EXTRA holds the entries that TieneApuntes checks; plancx2.NSd is the reference plan that
        ' SeekMayor searches for a title for missing parent accounts.
        OpenTable(nsfa, m.Empresa, "EXTRA")

        nsfe = New NSFile
        nsfe.OpenFile(CommonDir() & "plancx2.NSd", System.Reflection.Assembly.GetExecutingAssembly)

        nsfmn.Filter("NIVEL = 0")
        nsfmn.Sort("CUENTA")
        While nsfmn.Eof = False

            ok = False
            cta = nsfmn.KField(1)
            'Existe nivel
            ndig = Len(Trim(cta))
            ' A posting account is well formed if its trimmed length equals maxaux or one of the
            ' three auxiliary lengths.
            If ndig = maxaux Then ok = True
            'Existe Auxiliar
            For n = 0 To 2
                If ndig = aux(n) Then
                    ok = True
                    Exit For
                End If
            Next
            If ok = False Then
                'Existe mayor
                'Tiene apuntes
                For n = 1 To niveles
                    ' A posting account whose length equals a major level is listed with the
                    ' wrongly-levelled accounts, so that the correction step can assign it that
                    ' level.
                    If ndig = nivele(n) Then
                        tieneapuntes2 = Me.TieneApuntes(nsfa, nsfmn.KField(1))
                        N_ctadenivelerroneo.Add(nsfmn.KField(1) & vbTab & nsfmn.KField(2) & vbTab & tieneapuntes2)
                        If tieneapuntes2 <> "" Then tieneapuntes = True
                        ok = True
                        Exit For
                    End If
                Next
                If ok = False Then
                    ' Any other length is unstructured and becomes a deletion candidate in option
                    ' 2.
                    tieneapuntes2 = Me.TieneApuntes(nsfa, nsfmn.KField(1))
                    N_ctasinestruc.Add(nsfmn.KField(1) & vbTab & nsfmn.KField(2) & vbTab & tieneapuntes2)
                    ' A single candidate with entries sets tieneapuntes, and that blocks the whole
                    ' correction, not just this account.
                    If tieneapuntes2 <> "" Then tieneapuntes = True
                    erroneo(0) = True
                End If
            End If

            ' With levels 1,2,3, account "43000012" must have parents "4", "43" and "430". Because
            ' accounts arrive sorted, mayor caches the last prefix checked per level, so each
            ' distinct prefix is sought once and not once per account.
            For aux2 = 1 To niveles
                'Las cuentas de mayor existen
                If mayor(aux2) <> Left(cta, nivele(aux2)) Then
                    nsfma.SeekKey(Left(cta, nivele(aux2)))
                    If nsfma.BookMark = 0 Then
                        ' The missing parent is recorded with a title taken from the reference
                        ' plan and its level number, which is exactly the form the insert loop
                        ' expects.
                        N_ctademayorinexistentes.Add(Left(cta, nivele(aux2)) & vbTab & SeekMayor(nsfe, cta) & vbTab & CStr(aux2))
                        erroneo(2) = True
                    End If
                End If
                mayor(aux2) = Left(cta, nivele(aux2))
            Next
            nsfmn.MoveNext()
        End While
        'Estructura de las cuentas de mayor
        nsfma.Filter("NIVEL <> 0")
        nsfma.Sort("CUENTA")
        nsfma.MoveFirst()
        While nsfma.Eof = False
            ndig = Len(Trim(nsfma.KField(1)))
            For aux2 = 1 To niveles
                ' finblanco stays True only when the length matches a configured level; after Exit
                ' For it is not reset.
                finblanco = False
                If ndig = nivele(aux2) Then
                    finblanco = True
                    Exit For
                End If
            Next
            If finblanco = False Then
                N_ctademayorsinestructura.Add(nsfma.KField(1) & vbTab & nsfma.KField(2))
                erroneo(3) = True
            End If
            ' The stored level must point to a level whose length equals the account's length; for
            ' example, a 3-digit account stored as level 2 with NIVEL2 = 2 is flagged. A level
            ' above 5 is flagged before nivele is indexed.
            nivel = Val(nsfma.KField(3))
            If nivel > UBound(nivele) OrElse nivele(nivel) <> ndig Then
                N_ctadenivelerroneo.Add(nsfma.KField(1) & vbTab & nsfma.KField(2) & vbTab & nsfma.KField(3))
                erroneo(1) = True
            End If
            nsfma.MoveNext()
        End While

        Dim sb As New StringBuilder

        If m.GetOption = 2 Then
            If tieneapuntes = False Then
                ' Deletions run first, then level fixes, then inserts of missing parents. Each
                ' list entry's first tab-separated field is the account key.
                For Each cad As String In N_ctasinestruc
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        nsfma.Delete(nsfma.BookMark)
                    End If
                Next
                For Each cad As String In N_ctademayorsinestructura
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        nsfma.Delete(nsfma.BookMark)
                    End If
                Next
                ' The level is rewritten to whichever configured level matches the account's
                ' length; an entry whose length matches no level is left unchanged.
                For Each cad As String In N_ctadenivelerroneo
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        ndig = Len(Trim(nsfma.KField(1)))
                        For aux2 = 1 To niveles
                            If ndig = nivele(aux2) Then
                                nsfma.Edit()
                                nsfma.KField(3) = aux2
                                nsfma.Update()
                            End If
                        Next
                    End If
                Next
                ' Each entry supplies the key, title and level fields in that order.
                For Each cad As String In N_ctademayorinexistentes
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.AddNew()
                    nsfma.KField(1) = nwc(0)
                    nsfma.KField(2) = nwc(1)
                    nsfma.KField(3) = nwc(2)
                    nsfma.Update()
                Next
            Else
                ' With entries present nothing is changed, and the report explains why.
                sb.Append("_No se puede corregir porque hay cuentas que deben ser borradas que tienen apuntes.")
            End If
        End If

        ' All tables are closed before the report is built; the report only reads the collections.
        nsfma.CloseDB()
        nsfa.CloseDB()
        nsfmn.CloseDB()
        nsfe.CloseDB()

        sb.Append("_Estructura del Plan Contable" & vbCrLf)
        For aux2 = 1 To niveles
            ' Left of the zero string draws a mask with one zero per digit; for example, a level
            ' of 3 digits prints "000".
            sb.Append(Left("0000000000", nivele(aux2)) & vbTab & "NIVEL - " & CStr(aux2) & vbCrLf)
        Next
        sb.Append("_Estructura de Cuentas Auxiliares" & vbCrLf)
        For aux2 = 0 To 2
            If aux(aux2) <> 0 Then
                sb.Append(Left("0000000000", aux(aux2)) & vbTab & aux(aux2) & " dígitos" & vbCrLf)
            End If
        Next
        ' A section is written only when its erroneo flag is set. Lines starting with "_" act as
        ' section headings in the text passed to Present.
        If erroneo(0) = True Then
            sb.Append("_Cuentas erróneas" & vbCrLf)
            For Each cad As String In N_ctasinestruc
                sb.Append(cad & vbCrLf)
            Next
        End If
        If erroneo(1) = True Then
            sb.Append("_Cuentas de mayor con nivel erróneo" & vbCrLf)
            For Each cad As String In N_ctadenivelerroneo
                sb.Append(cad & vbCrLf)
            Next
        End If
        If erroneo(2) = True Then
            sb.Append("_Cuentas de mayor inexistentes" & vbCrLf)
            For Each cad As String In N_ctademayorinexistentes
                sb.Append(cad & vbCrLf)
            Next
        End If
        If erroneo(3) = True Then
            sb.Append("_Cuentas de mayor que no encajan con la estructura" & vbCrLf)
            For Each cad As String In N_ctademayorsinestructura
                sb.Append(cad & vbCrLf)
            Next
        End If
        ' The three column names match the tab-separated fields stored in every collection entry.
        Return Present("Analisis del Plan Contable", m.Empresa, Now.ToShortDateString, "Cuenta,Titulo,Detalle", sb.ToString, "0,0,0", "", "00")
    End Function

    ''' <summary>
    ''' Same two-pass check and repair as AnalizarPlan, applied to the COSTO tree and its ANALI
    ''' entries. It takes one leaf length and no auxiliary list.
    ''' </summary>
    Private Function AnalizarCentrosDeCosto(ByVal m As AlriRia.Menu) As String
        Dim cta As String
        Dim n As Integer, nadig As Integer, ndig As Integer, nivelcnt As Integer
        Dim ok As Boolean

        Dim N_ctasinestruc As New Collection
        Dim N_ctadenivelerroneo As New Collection
        Dim N_ctademayorinexistentes As New Collection
        Dim N_ctademayorsinestructura As New Collection
        Dim aux2 As Integer
        Dim finblanco As Boolean
        Dim erroneo(5) As Boolean
        Dim tieneapuntes As Boolean
        Dim nivel As Integer
        Dim niveles As Integer
        Dim tieneapuntes2 As String
        Dim nsfma As NSFile
        Dim nsfmn As NSFile
        Dim nsfa As NSFile
        Dim s As Long

        Dim ncostosd As String

        ' NIVELESCOSTO holds one digit per level in its first five characters and the leaf length
        ' in its last two. For example, "1230006" gives levels 1,2,3 (so niveles is 3) and nadig =
        ' 6.
        Dim niveles_str As String = GetTotal("NIVELESCOSTO", "")
        nadig = CInt(Right(niveles_str, 2).Trim)
        Dim nivele(5) As Integer
        nivele(1) = CInt("0" & niveles_str.Substring(0, 1))
        nivele(2) = CInt("0" & niveles_str.Substring(1, 1))
        nivele(3) = CInt("0" & niveles_str.Substring(2, 1))
        nivele(4) = CInt("0" & niveles_str.Substring(3, 1))
        nivele(5) = CInt("0" & niveles_str.Substring(4, 1))

        Dim mayor(5) As String

        For n = 1 To 5
            If nivele(n) = 0 Then
                niveles = (n - 1)
                Exit For
            End If
        Next
        If niveles = 0 Then niveles = 5


        ' No reference plan is opened here, so missing parents get a fixed title instead of going
        ' through SeekMayor.
        nsfma = New NSFile
        OpenTable(nsfma, m.Empresa, "COSTO")

        nsfmn = New NSFile
        OpenTable(nsfmn, m.Empresa, "COSTO")

        nsfa = New NSFile
        OpenTable(nsfa, m.Empresa, "ANALI")

        nsfmn.Filter("NIVEL = 0")
        nsfmn.Sort("CUENTA")
        While nsfmn.Eof = False

            ok = False
            cta = nsfmn.KField(1)
            'Existe nivel
            ndig = Len(Trim(cta))
            ' Only the single leaf length nadig is accepted for posting centres.
            If ndig = nadig Then ok = True
            If ok = False Then
                'Existe mayor
                'Tiene apuntes
                For n = 1 To niveles
                    If ndig = nivele(n) Then
                        tieneapuntes2 = Me.TieneApuntes(nsfa, nsfmn.KField(1))
                        N_ctadenivelerroneo.Add(nsfmn.KField(1) & vbTab & nsfmn.KField(2) & vbTab & tieneapuntes2)
                        If tieneapuntes2 <> "" Then tieneapuntes = True
                        ok = True
                        Exit For
                    End If
                Next
                If ok = False Then
                    tieneapuntes2 = Me.TieneApuntes(nsfa, nsfmn.KField(1))
                    N_ctasinestruc.Add(nsfmn.KField(1) & vbTab & nsfmn.KField(2) & vbTab & tieneapuntes2)
                    If tieneapuntes2 <> "" Then tieneapuntes = True
                    erroneo(0) = True
                End If
            End If

            For aux2 = 1 To niveles
                'Las cuentas de mayor existen
                If mayor(aux2) <> Left(cta, nivele(aux2)) Then
                    nsfma.SeekKey(Left(cta, nivele(aux2)))
                    If nsfma.BookMark = 0 Then
                        ' In this method the two lists swap roles relative to their names: missing
                        ' parents go into N_ctademayorsinestructura. The report headings and
                        ' correction loops below are written to match this.
                        N_ctademayorsinestructura.Add(Left(cta, nivele(aux2)) & vbTab & "Mayor sin Título" & vbTab & CStr(aux2))
                        erroneo(2) = True
                    End If
                End If
                mayor(aux2) = Left(cta, nivele(aux2))
            Next
            nsfmn.MoveNext()
        End While

        'Estructura de las cuentas de mayor
        nsfma.Filter("NIVEL <> 0")
        nsfma.Sort("CUENTA")
        nsfma.MoveFirst()
        Dim nesco As Integer
        While nsfma.Eof = False
            ndig = Len(Trim(nsfma.KField(1)))
            For aux2 = 1 To niveles
                finblanco = False
                If ndig = nivele(aux2) Then
                    finblanco = True
                    Exit For
                End If
            Next
            If finblanco = False Then
                ' Major centres whose length fits no level go into N_ctademayorinexistentes, which
                ' the correction deletes.
                N_ctademayorinexistentes.Add(nsfma.KField(1) & vbTab & nsfma.KField(2))
                erroneo(3) = True
            End If
            nesco = Val(nsfma.KField(3))
            ' The bound check runs before indexing nivele, so a stored level above 5 is flagged
            ' without an out-of-range access.
            If nesco <= UBound(nivele) Then
                If nivele(nesco) <> ndig Then
                    N_ctadenivelerroneo.Add(nsfma.KField(1) & vbTab & nsfma.KField(2) & vbTab & nsfma.KField(3))
                    erroneo(1) = True
                End If
            Else
                N_ctadenivelerroneo.Add(nsfma.KField(1) & vbTab & nsfma.KField(2) & vbTab & nsfma.KField(3))
                erroneo(1) = True
            End If
            nsfma.MoveNext()
        End While

        Dim sb As New StringBuilder

        ' The correction follows the same order and entries-based guard as AnalizarPlan, with the
        ' swapped list roles.
        If m.GetOption = 2 Then
            If tieneapuntes = False Then
                For Each cad As String In N_ctasinestruc
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        nsfma.Delete(nsfma.BookMark)
                    End If
                Next
                For Each cad As String In N_ctademayorinexistentes
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        nsfma.Delete(nsfma.BookMark)
                    End If
                Next
                For Each cad As String In N_ctadenivelerroneo
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.SeekKey(nwc(0))
                    If nsfma.BookMark > 0 Then
                        ndig = Len(Trim(nsfma.KField(1)))
                        For aux2 = 1 To niveles
                            If ndig = nivele(aux2) Then
                                nsfma.Edit()
                                nsfma.KField(3) = aux2
                                nsfma.Update()
                            End If
                        Next
                    End If
                Next
                For Each cad As String In N_ctademayorsinestructura
                    Dim nwc() As String = Split(cad, vbTab)
                    nsfma.AddNew()
                    nsfma.KField(1) = nwc(0)
                    nsfma.KField(2) = nwc(1)
                    nsfma.KField(3) = nwc(2)
                    nsfma.Update()
                Next
            Else
                sb.Append("_No se puede corregir porque hay cuentas que deben ser borradas que tienen apuntes.")
            End If
        End If

        nsfma.CloseDB()
        nsfa.CloseDB()
        nsfmn.CloseDB()

        sb.Append("_Estructura del Plan Contable" & vbCrLf)
        For aux2 = 1 To niveles
            sb.Append(Left("0000000000", nivele(aux2)) & vbTab & "NIVEL - " & CStr(aux2) & vbCrLf)
        Next
        sb.Append("_Estructura de Cuentas Auxiliares" & vbCrLf)
        ' The auxiliary section shows the single leaf length, for example "000000" followed by "6
        ' dígitos".
        sb.Append(Left("0000000000", nadig) & vbTab & nadig & " dígitos" & vbCrLf)
        If erroneo(0) = True Then
            sb.Append("_Cuentas erróneas" & vbCrLf)
            For Each cad As String In N_ctasinestruc
                sb.Append(cad & vbCrLf)
            Next
        End If
        If erroneo(1) = True Then
            sb.Append("_Cuentas de mayor con nivel erróneo" & vbCrLf)
            For Each cad As String In N_ctadenivelerroneo
                sb.Append(cad & vbCrLf)
            Next
        End If
        ' The inexistentes heading prints N_ctademayorsinestructura because that list holds the
        ' missing parents here.
        If erroneo(2) = True Then
            sb.Append("_Cuentas de mayor inexistentes" & vbCrLf)
            For Each cad As String In N_ctademayorsinestructura
                sb.Append(cad & vbCrLf)
            Next
        End If
        If erroneo(3) = True Then
            sb.Append("_Cuentas de mayor que no encajan con la estructura" & vbCrLf)
            For Each cad As String In N_ctademayorinexistentes
                sb.Append(cad & vbCrLf)
            Next
        End If

        Return Present("Analisis del Plan Contable", m.Empresa, Now.ToShortDateString, "Cuenta,Titulo,Detalle", sb.ToString, "0,0,0", "", "00")
    End Function


    ''' <summary>
    ''' Returns "Tiene apuntes" when the entries table has at least one record for the account, or
    ''' "" otherwise. It leaves that filter applied on the shared handle, so each call replaces the
    ''' previous one.
    ''' </summary>
    Private Function TieneApuntes(ByVal Extra As NSFile, ByVal Cuenta As String) As String
        ' EXTRA names its account field CUENTA; any other table, such as ANALI, is filtered on
        ' CUENTA CONTABLE.
        If Extra.TableName = "EXTRA" Then
            Extra.Filter("CUENTA = " & Cuenta)
        Else
            Extra.Filter("CUENTA CONTABLE = " & Cuenta)
        End If
        If Extra.RecordCount > 0 Then
            Return "Tiene apuntes"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds a title for a missing parent by trying ever shorter prefixes of the account in the
    ''' reference plan. Recursion depth is at most the account's length.
    ''' </summary>
    Private Function SeekMayor(ByVal nsf As NSFile, ByVal Cuenta As String) As String
        Dim smayor As String
        Dim nk As Integer

        ' For "4300001" it tries "430000", then "43000", and so on, and returns the title of the
        ' first key found; if it runs out of characters it returns "Mayor sin Título".
        smayor = Left(Trim(Cuenta), Len(Trim(Cuenta)) - 1)
        If Len(smayor) < 1 Then
            Return "Mayor sin Título"
        End If
        nsf.SeekKey(smayor)
        If nsf.BookMark > 0 Then
            Return nsf.KField(2)
        Else
            Return SeekMayor(nsf, smayor)
        End If
    End Function

    ''' <summary>
    ''' XML entry point: advances one node, takes that node's Value as the account code and gets the
    ''' company from the same reader.
    ''' </summary>
    Private Function BorrarCuenta(ByVal rdr As XmlTextReader) As String

        rdr.Read()
        Dim Cuenta As String = rdr.Value

        Return BorrarCuenta(Cuenta, GetEmpresa(rdr))
    End Function

    Private Function BorrarCuenta(ByVal m As AlriRia.Menu) As String

        ' Deletion needs the confirmation checkbox (value 2) to be "1"; otherwise a message is
        ' returned and nothing is opened.
        If m.GetValue(2) <> "1" Then
            Return "MSG Debe marcar la casilla 'Seguro de borrar cuenta'"
        End If

        Return BorrarCuenta(m.GetValue(1), m.Empresa)

    End Function

    ''' <summary>
    ''' Deletes an account from Planc and Datos after checking Extra for entries. It returns a
    ''' message starting with "MSG" when it refuses, and "OK" otherwise.
    ''' </summary>
    Private Function BorrarCuenta(ByVal Cuenta As String, ByVal Empresa As String) As String
        Dim nf As New NSFile
        OpenTable(nf, Empresa, "Extra")
        ' The account plus "*" is cut to ten characters to fit the key length; for a ten-character
        ' account the asterisk is dropped, leaving the code itself.
        Dim s As String = Cuenta.Trim & "*"
        If s.Length > 10 Then
            s = s.Substring(0, 10)
        End If
        nf.Filter("Cuenta = " & s)
        ' The Extra handle is closed before the early return, because the other two tables have
        ' not been opened yet.
        If nf.RecordCount > 0 Then
            nf.CloseDB()
            Return "MSG:La cuenta: " & Cuenta & "  tiene apuntes contables"
        End If
        Dim nfplanc As New NSFile
        OpenTable(nfplanc, Empresa, "Planc")
        Dim nfdatos As New NSFile
        OpenTable(nfdatos, Empresa, "Datos")

        ' SeekKey's result is used directly as the record to delete, and a value of 0 means not
        ' found. An account missing from either table is skipped, and "OK" is still returned.
        Dim x As Integer = nfplanc.SeekKey(Left(Cuenta, 10))
        If x > 0 Then
            nfplanc.Delete(x)
        End If

        x = nfdatos.SeekKey(Left(Cuenta, 10))
        If x > 0 Then
            nfdatos.Delete(x)
        End If

        nfdatos.CloseDB()
        nfplanc.CloseDB()
        nf.CloseDB()

        Return "OK"
    End Function

    Private Function NuevaCuenta(ByVal m As AlriRia.Menu) As String

        Return ""

    End Function

End Class
