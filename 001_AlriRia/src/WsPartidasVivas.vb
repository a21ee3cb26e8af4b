Imports System.Web
Imports NSFileControl4
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

''' <summary>
''' Serves pipe-separated commands that read, match and mark entry records in the EXTRA files of a
''' company and of the chain of earlier companies it points to. Debit and credit entries are paired
''' by a shared reference, and the mark and reference are written back to each record.
''' </summary>
Public Class WsPartidasVivas

    Dim M As Menu
    ''' <summary>
    ''' IVA1, Extra1 and Plan1 are built in Setup from DatosDir, a fixed prefix, the extension
    ''' returned by Main1.GetComun and ".NSD". For example, DatosDir "C:\D\" with extension "01"
    ''' gives Plan1 "C:\D\PLANC01.NSD".
    ''' </summary>
    Dim IVA1 As String = ""
    Dim Extra1 As String = ""
    Dim Plan1 As String = ""
    ''' <summary>
    ''' Holds the company string passed to GetEmpresasAnteriores and used as the key for the Main1
    ''' total reads and writes.
    ''' </summary>
    Dim Empresa As String
    Dim ConfigDir As String
    Dim Opcion() As String
    Dim DatosDir As String = ""
    ''' <summary>
    ''' This form gets no configuration directory and no option string, so Opcion becomes a
    ''' one-element array that holds an empty string.
    ''' </summary>
    Public Sub New(M1 As Menu, DatosDir1 As String, Empresa1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1)
    End Sub
    Public Sub New(configdir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        Setup(configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub
    ''' <summary>
    ''' Both constructors go through here, so every path and the company key are set before any
    ''' command runs.
    ''' </summary>
    Private Sub Setup(ConfigDir1 As String, DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
        Dim Extension As String = Main1.GetComun(Empresa1, DatosDir)
        Extra1 = DatosDir & "EXTRA" & Extension & ".NSD"
        IVA1 = DatosDir & "IVA01" & Extension & ".NSD"
        Plan1 = DatosDir & "PLANC" & Extension & ".NSD"
    End Sub
    ''' <summary>
    ''' Dispatches on the first "|" field, with no regard to case. The first three commands get only
    ''' the second field, and CONSULTAEMPRESAS gets no argument at all. The last two get the whole
    ''' string and split it again themselves. An unknown name returns "". A command that needs an
    ''' argument but has no "|" throws an index error out of this method.
    ''' </summary>
    Function EjecutaFunction(lafunction As String) As String
        Dim Lafunciones() As String = lafunction.Split("|")
        Select Case Lafunciones(0).ToUpper
            Case "LEERCUENTAS"
                Return LeerCuentas(Lafunciones(1).ToString)
            Case "PVPORIMPORTES"
                Return PVImportes(Lafunciones(1).ToString)
            Case "BORRARPUNTEO"
                Return BorraPunteo(Lafunciones(1).ToString)
            Case "CONSULTAEMPRESAS"
                Return GetConsultaEmpresas()
            Case "INFORMEDATOSPV"
                Return InformedatosPV(lafunction)
            ' GrabapunteoManual re-reads only field 1, so the line list must not itself contain
            ' "|".
            Case "GRABARPUNTEOMANUAL"
                Return GrabapunteoManual(lafunction)
            Case Else
                Return ""
        End Select

    End Function
    ''' <summary>
    ''' Expects "GRABARPUNTEOMANUAL|" followed by CrLf-separated lines of the form
    ''' "bookmark~x~filepath". These match the bookmark and path parts of the locator column that
    ''' Getextracto builds. Each listed record gets the configured correct mark in field 7 and one
    ''' shared new RF- reference in field 23.
    ''' </summary>
    Function GrabapunteoManual(losdatos As String) As String
        Dim Lospar() As String = Split(Split(losdatos, "|")(1), vbCrLf)
        Dim loselem() As String
        Dim Lafila As Integer

        Dim Nsf As New NSFile("")
        Dim Cuenta As String = ""
        Dim Cuentaanterior As String = ""
        ' Taken once per call, so every line in the batch shares one reference. The counter is
        ' advanced even if the batch later stops with "Error".
        Dim Referencia As String = GetNextRef()
        Dim Marca As String = Main1.GET_TOTAL("PunteoCorrecto", Empresa)
        Dim Ficheros As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
        Dim Laempresa As String
        Try
            ' Collects the EXTRA file path of every company in the chain, compared without regard
            ' to case. Each chain entry is "dir|extension", and the extension is its second part.
            For Each Laempresa In GetEmpresasAnteriores(DatosDir, Empresa, False)
                Ficheros.Add(DatosDir & "extra" & Split(Laempresa.ToString, "|")(1) & ".nsd")
            Next

            For Lafila = 0 To UBound(Lospar)
                If Trim(Lospar(Lafila)) <> "" Then

                    loselem = Split(Lospar(Lafila), "~")
                    Cuenta = loselem(2)
                    ' A path outside the chain stops the batch with "Error". Lines before it in
                    ' the same call have already been updated.
                    If Not Ficheros.Contains(Cuenta) Then
                        Return "Error"
                    End If
                    ' The file is reopened only when the path changes. Lines grouped by file
                    ' therefore reuse one open handle.
                    If Cuentaanterior <> Cuenta Then
                        Cuentaanterior = Cuenta
                        Nsf.CloseDB()
                        Nsf.OpenFile(Cuentaanterior, Reflection.Assembly.GetExecutingAssembly)
                        Nsf.MoveFirst()

                    End If
                    ' The bookmark positions on the exact record whose identifier Getextracto
                    ' wrote into column 0 and into the locator.
                    Nsf.BookMark = loselem(0)
                    Nsf.Edit()
                    Nsf.KField(7) = Marca
                    Nsf.KField(23) = Referencia
                    Nsf.Update()

                End If
            Next
            Return "OK"
        Catch ex As Exception
            Return "Error"
        Finally
            Nsf.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Expects "INFORMEDATOSPV|from account|to account|x|from date|to
    ''' date|flag|flag|flag|flag|minimum balance|x|x". The Boolean and Double conversions run before
    ''' the Try, so a malformed value throws to the caller instead of returning "Error".
    ''' </summary>
    Function InformedatosPV(Losdatos As String) As String
        Dim Lospar() As String = Split(Losdatos, "|")
        Dim Cuentadesde As String = Lospar(1)
        Dim Cuentahasta As String = Lospar(2)
        Dim Empresaant As String = Lospar(3)
        Dim Desdefecha As String = Lospar(4)
        Dim Hastafecha As String = Lospar(5)
        Dim Show1 As Boolean = Lospar(6)
        Dim Show2 As Boolean = Lospar(7)
        Dim Showapertura As Boolean = Lospar(8)
        Dim ShowRebuts As Boolean = Lospar(9)
        Dim SaldoMínimo As Double = Lospar(10)
        Dim Mínimo As Double = Lospar(11)
        Dim Máximo As String = Lospar(12)
        Dim Nsfx As New NSFile("", "", False)
        Dim strres As New Text.StringBuilder
        Try
            With Nsfx
                .OpenFile(Plan1, Reflection.Assembly.GetExecutingAssembly)
                .MoveFirst()
                ' Keeps only level-zero plan accounts in the range. The account values are joined
                ' into the filter text unquoted.
                .Filter("cuenta >= " & Cuentadesde & " and cuenta <= " & Cuentahasta & " and nivel =0")
                'por cada cuenta impactada hacemos informe
                .MoveFirst()
                While Not .Eof
                    ' Arguments bind by position: Showapertura goes into Show1, Show2 into Show2,
                    ' ShowRebuts into ShowApertura and Show1 into Show0. The open plan file is
                    ' passed so DoInforme reads balances from the current row, and DoInforme never
                    ' moves that cursor.
                    strres.Append(DoInforme(.KField(1), Desdefecha, Hastafecha, Showapertura, Show2, ShowRebuts, Show1, SaldoMínimo, Mínimo, Nsfx))
                    .MoveNext()

                End While

            End With
            Return strres.ToString
        Catch ex As Exception
            Return "Error"
        Finally
            Nsfx.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Builds one account's report block. It sums the 15 period slots of plan fields 12 and 13,
    ''' takes the unmarked extract lines from GetextractoT, lists them with their total, and
    ''' compares that total with the balance.
    ''' </summary>
    Function DoInforme(Cuenta As String, DesdeFecha As String, HastaFecha As String, Show1 As Boolean, Show2 As Boolean, ShowApertura As Boolean, Show0 As Boolean, SaldoMinimo As Double, Mínimo As Double, Nsfx As NSFile) As String


        Dim strreg As New Text.StringBuilder
        Dim ImpDebe As Double = 0
        Dim ImpHaber As Double = 0
        Dim TotalSaldos As Double = 0
        Dim SumaDebes As Double = 0
        Dim SumaHabers As Double = 0
        Dim lofila As Integer
        Dim lasfilas() As String
        Dim Elementos() As String
        Dim Fecha As String
        Dim Mostrar As Boolean = True
        ' Mostrar is False when ShowApertura is set. That makes the test at the column 9 check
        ' pass for every line.
        If ShowApertura Then
            Mostrar = False
        Else
            Mostrar = True
        End If
        Try

            For lofila = 0 To 14
                SumaDebes += Main1.RoundD(Nsfx.KField(12, lofila), 2)
                SumaHabers += Main1.RoundD(Nsfx.KField(13, lofila), 2)
            Next
            ' Each sum is rounded to two decimals before the two are added.
            TotalSaldos = Main1.RoundD(SumaDebes, 2) + Main1.RoundD(SumaHabers, 2)

            ' A positive minimum skips accounts whose total lies strictly between -minimum and
            ' +minimum. With a minimum of 10, a total of -4.5 returns "" and a total of 10 is
            ' reported.
            If SaldoMinimo > 0 Then
                If TotalSaldos < SaldoMinimo And TotalSaldos > -SaldoMinimo Then
                    Return ""
                End If
            End If


            strreg.Append(Cuenta & " - " & Nsfx.KField(2).Trim & vbCrLf)
            ' GetextractoT returns "ERROR" on failure. That string splits into a single field, so
            ' indexing it throws and the account yields "".
            lasfilas = Split(GetextractoT(Cuenta), vbCrLf)
            For lofila = 0 To UBound(lasfilas)
                If Trim(lasfilas(lofila)) <> "" Then
                    ' The columns are: 2 field 1, 3 and 4 fields 3 and 4, 5 debit amount, 6 credit
                    ' amount, 8 field 7 (the mark), 9 field 8 and 11 the reference.
                    Elementos = Split(lasfilas(lofila), vbTab)
                    ' Only lines dated within the range asked for are reported.
                    If IsDate(DesdeFecha) AndAlso CDate(Elementos(2)) < CDate(DesdeFecha) Then Continue For
                    If IsDate(HastaFecha) AndAlso CDate(Elementos(2)) > CDate(HastaFecha) Then Continue For
                    Fecha = Elementos(8)
                    ' Only lines whose mark is empty or "0" are listed, which means lines the
                    ' matching routines have not marked, and then only when Show0 is set.
                    If Fecha = "" OrElse Fecha = "0" Then
                        If Show0 Then
                            ' This is a string comparison. With Mostrar True, a column 9 value
                            ' such as "A1" sorts above "9" and is dropped, while "12" sorts below
                            ' "9" and is kept.
                            If Not (Mostrar And Elementos(9) > "9") Then
                                ' Shows the debit amount when its rounded value is non-zero, and
                                ' otherwise shows the credit column.
                                If Main1.RoundD(Elementos(5), 2) <> 0 Then
                                    strreg.Append(Elementos(2) & vbTab & Elementos(3) & vbTab & Elementos(4) & vbTab & Elementos(11) & vbTab & Elementos(5) & vbCrLf)
                                Else
                                    strreg.Append(Elementos(2) & vbTab & Elementos(3) & vbTab & Elementos(4) & vbTab & Elementos(11) & vbTab & Elementos(6) & vbCrLf)
                                End If
                                ' One of the two columns is always "0" in the extract, so this
                                ' adds the line's single amount. Lines of 100 and -40 give a Total
                                ' of 60.
                                ImpDebe = CDbl(Elementos(5)) + CDbl(Elementos(6))
                                ImpHaber += ImpDebe
                            End If
                        End If
                    End If
                End If
            Next

            strreg.Append(vbCrLf)
            strreg.Append(vbTab & vbTab & "Total" & vbTab & vbTab & ImpHaber & vbCrLf)

            ' The balance uses the two unrounded period sums. With a Total of 60 and a balance of
            ' 100, Diferencia is -40.
            strreg.Append(vbTab & vbTab & "Saldo según último balance" & vbTab & vbTab & (SumaDebes + SumaHabers) & vbCrLf)
            strreg.Append(vbTab & vbTab & "Diferencia" & vbTab & vbTab & ImpHaber - (SumaDebes + SumaHabers) & vbCrLf)

            strreg.Append(vbCrLf)

            Return strreg.ToString
        Catch ex As Exception
            ' Pauses only under a debugger. The account then drops out of the report with an empty
            ' block.
            If System.Diagnostics.Debugger.IsAttached Then Stop
            Return ""

        End Try

    End Function
    ''' <summary>
    ''' Resets field 7 to "0" and field 23 to "" on every record whose account matches the
    ''' "Lacuenta*" filter. This is done in the EXTRA file of each company in the chain.
    ''' </summary>
    Function BorraPunteo(Lacuenta As String) As String
        Dim listaempresas As New Microsoft.VisualBasic.Collection()
        Dim Loselem As String
        Dim elem() As String
        Dim listadir(20) As String
        Dim listaext(20) As String
        Dim lafil As Integer
        Dim Nsf As New NSFile("")
        Try
            listaempresas = GetEmpresasAnteriores(DatosDir, Empresa, False)
            lafil = 0
            For Each Loselem In listaempresas
                ' Keeps at most 20 chain entries in slots 0 to 19, so slot 20 is always empty and
                ' skipped.
                If lafil > 19 Then Exit For
                elem = Split(Loselem.ToString, "|")
                listadir(lafil) = elem(0)
                listaext(lafil) = elem(1)
                lafil += 1
            Next
            With Nsf
                For lafil = 0 To 20

                    If Trim(listadir(lafil)) <> "" Then
                        .OpenFile(DatosDir & "extra" & listaext(lafil) & ".nsd", Reflection.Assembly.GetExecutingAssembly)
                        .MoveFirst()
                        .Filter("Cuenta = " & Lacuenta & "*")
                        .MoveFirst()

                        While Not .Eof

                            .Edit()
                            .KField(7) = "0"
                            .KField(23) = ""
                            .Update()
                            .MoveNext()
                        End While
                        .CloseDB()
                    End If
                Next

            End With
            Return "OK"

        Catch ex As Exception
            ' Records cleared before the failure stay cleared.
            Return "ERROR. No se ha podido borrar las referencias"
        Finally
            Nsf.CloseDB()
        End Try

    End Function
    ''' <summary>
    ''' Automatic matching for one account. Getextracto splits the entries into debit and credit
    ''' lines, and CheckRef2 runs twice with the two lists and the two amount columns swapped.
    ''' GuardaPunteo writes the results back, and both lists are returned. CheckRef2 rewrites array
    ''' elements in place, so the later steps see its marks.
    ''' </summary>
    Function PVImportes(Lacuenta As String) As String
        Dim sbstr As New Text.StringBuilder
        Dim lasfilash() As String
        Dim lasfilasd() As String
        Dim ladebestr As String = ""
        Dim lahaberstr As String = ""

        ' Only the ByRef outputs are used. The combined return value matters only when it is
        ' "ERROR".
        If Getextracto(Lacuenta, ladebestr, lahaberstr) = "ERROR" Then
            Return "ERROR"
        End If
        Try

            lasfilash = Split(ladebestr, vbCrLf)
            lasfilasd = Split(lahaberstr, vbCrLf)


            ' First pass: the credit lines drive the search using column 6, and the debit lines
            ' are added using column 5. The second pass reverses both roles.
            CheckRef2(lasfilasd, lasfilash, 5, 6)
            CheckRef2(lasfilash, lasfilasd, 6, 5)

            GuardaPunteo(lasfilasd, lasfilash)

            Dim lafila As Integer
            For lafila = 0 To UBound(lasfilash)
                If Trim(lasfilash(lafila)) <> "" Then
                    ' Each returned line gets one more tab-separated "0" column after the locator.
                    sbstr.Append(lasfilash(lafila) & vbTab & "0")
                    sbstr.Append(vbCrLf)

                End If
            Next
            For lafila = 0 To UBound(lasfilasd)
                If Trim(lasfilasd(lafila)) <> "" Then
                    sbstr.Append(lasfilasd(lafila) & vbTab & "0")
                    sbstr.Append(vbCrLf)
                End If
            Next

            Return sbstr.ToString

        Catch ex As Exception
            ' Any failure, including one rethrown by GuardaPunteo, comes back as the exception's
            ' message text rather than "ERROR".
            Return ex.Message

        End Try

    End Function
    ''' <summary>
    ''' Writes column 8 into field 7 and column 11 into field 23 for every extract line in both
    ''' lists. It uses the file path and bookmark from the locator in column 14 and column 0.
    ''' </summary>
    Sub GuardaPunteo(Harray() As String, Darray() As String)
        Dim nsf As New NSFile("")
        Dim lasred As Integer
        Dim losdatos() As String
        Dim db As String = ""
        Dim dbant As String = ""


        Try
            ' Stops one short of the last element. Getextracto ends each list with CrLf, so Split
            ' leaves a trailing empty element. An empty list gives a loop from 0 to -1 that does
            ' nothing.
            For lasred = 0 To UBound(Harray) - 1
                losdatos = Split(Harray(lasred), vbTab)
                db = Split(losdatos(14), "~")(2)
                If dbant <> db Then
                    dbant = db
                    nsf.CloseDB()
                    nsf.OpenFile(dbant, Reflection.Assembly.GetExecutingAssembly)
                    nsf.MoveFirst()
                End If

                nsf.BookMark = losdatos(0)
                nsf.Edit()
                ' Lines CheckRef2 did not change are written too. Field 23 then receives whichever
                ' reference Getextracto chose for column 11, possibly one taken from field 22 or
                ' derived by GetRef.
                nsf.KField(7) = losdatos(8)
                nsf.KField(23) = losdatos(11)
                nsf.Update()

            Next
            nsf.CloseDB()
            dbant = ""
            For lasred = 0 To UBound(Darray) - 1
                losdatos = Split(Darray(lasred), vbTab)
                db = Split(losdatos(14), "~")(2)
                If dbant <> db Then
                    dbant = db
                    nsf.CloseDB()
                    nsf.OpenFile(dbant, Reflection.Assembly.GetExecutingAssembly)
                    nsf.MoveFirst()
                End If

                nsf.BookMark = losdatos(0)
                nsf.Edit()
                nsf.KField(7) = losdatos(8)
                nsf.KField(23) = losdatos(11)
                nsf.Update()

            Next



        Catch ex As Exception
            ' Errors go to PVImportes. Finally still closes the open file.
            Throw
        Finally
            nsf.CloseDB()

        End Try

    End Sub
    ''' <summary>
    ''' Walks Harray from last to first and groups each unflagged line with every line sharing its
    ''' reference. Only lines with a column 13 other than "1" and a reference longer than 3
    ''' characters are considered. The group includes lines in Darray and earlier lines in Harray.
    ''' When the group's amounts add up to exactly zero, each member gets the mark in column 8, the
    ''' group reference in column 11 and "1" in column 13, so later iterations skip it.
    ''' </summary>
    Sub CheckRef2(Harray() As String, Darray() As String, Pos1 As Integer, Pos2 As Integer)


        Dim i As Integer
        Dim j As Integer
        Dim lasfilash() As String
        Dim avanza() As Boolean
        Dim avanza2() As Boolean
        Dim elemh() As String
        Dim elemd() As String
        Dim lafila As Integer
        Dim marca As String
        Dim Cambiada As String = ""
        Dim Nextref As String = ""
        Dim Importerestante As Double
        Dim Byinstr As Boolean

        Dim MarcaIn As String
        ' The correct-match mark defaults to "1" when the stored value is blank or "0".
        MarcaIn = Main1.GET_TOTAL("PunteoCorrecto", Empresa)
        Main1.GET_TOTAL("PunteoInCorrecto", Empresa)
        If Trim(MarcaIn) = "" Or MarcaIn = "0" Then
            MarcaIn = "1"
        End If
        'Debe

        For i = UBound(Harray) To 0 Step -1

            If Trim(Harray(i)) <> "" Then

                elemh = Split(Harray(i), vbTab)
                ' Getextracto sets column 13 to "-1", so only lines flagged in an earlier
                ' iteration or pass are skipped.
                If elemh(13) <> "1" Then

                    If Len(elemh(11)) > 3 Then
                        ReDim avanza(UBound(Darray))
                        ReDim avanza2(UBound(Harray))

                        'procesamos las cuentas
                        Cambiada = Trim(elemh(11))

                        ' A line that already has a non-zero mark and no RF- reference forms a
                        ' group of one. Its remainder is zero, so it is simply re-stamped with the
                        ' current mark and its own reference.
                        If Val(elemh(8)) <> 0 And Not elemh(11).StartsWith("RF-") Then
                            elemh(13) = "1"
                            avanza2(i) = True
                            Importerestante = 0
                            Byinstr = False
                            Nextref = Cambiada
                        Else

                            ' Adding a space makes the substring test match whole RF- references.
                            ' "RF-12 " is found in "RF-12 " but not in "RF-123 ". The stamped
                            ' reference keeps that trailing space.
                            If elemh(11).StartsWith("RF-") Then
                                Byinstr = False
                                Cambiada += " "
                                Nextref = Cambiada
                            Else
                                ' Any other reference matches as a substring, and if the group
                                ' balances it receives a new RF- reference.
                                Byinstr = True
                            End If

                            'Nuevo método, en lugar de por importes buscamos referencia. 
                            Importerestante = CDbl(elemh(Pos2))
                            avanza2(i) = True
                            For lafila = UBound(Darray) To 0 Step -1
                                If Darray(lafila).Trim <> "" Then
                                    elemd = Split(Darray(lafila), vbTab)
                                    ' Darray lines join regardless of column 13, so a line already
                                    ' flagged can be counted again.
                                    If InStr(elemd(11) & " ", Cambiada) Then
                                        avanza(lafila) = True
                                        Importerestante += CDbl(elemd(Pos1))
                                    End If
                                End If
                            Next
                            ' Earlier Harray lines join only if not yet flagged. Their amounts
                            ' come from the same column as the driving line.
                            For lafila = i - 1 To 0 Step -1
                                lasfilash = Split(Harray(lafila), vbTab)
                                If lasfilash(13) <> "1" Then
                                    If InStr(lasfilash(11) & " ", Cambiada) Then
                                        avanza2(lafila) = True
                                        Importerestante += CDbl(lasfilash(Pos2))
                                    End If

                                End If
                            Next

                        End If

                        'Si es igual a cero grabamos, actualizamos  suma todos los importes con la misma referencia añadimos marca y contadores

                        If Importerestante = 0 Then
                            'Calculamos contador
                            If Byinstr Then
                                ' A new counter value is taken only for balanced substring groups.
                                ' RF- groups and single marked lines keep their reference.
                                Nextref = GetNextRef
                                Byinstr = False
                            End If
                            'Cargamos suma y marca
                            For lafila = 0 To UBound(avanza)
                                If avanza(lafila) Then
                                    elemd = Split(Darray(lafila), vbTab)
                                    marca = ""
                                    ' Rebuilds the line field by field so that only columns 8, 11
                                    ' and 13 change.
                                    For j = 0 To UBound(elemd)
                                        Select Case j
                                            Case 8 'Saldo no conciliado
                                                marca += MarcaIn
                                            Case 11
                                                marca += Nextref
                                            Case 13
                                                marca += "1"
                                            Case Else
                                                marca += elemd(j)
                                        End Select
                                        If j <> UBound(elemd) Then
                                            marca += vbTab
                                        End If

                                    Next
                                    Darray(lafila) = marca

                                End If
                            Next

                            'Cargamos referencia
                            For lafila = 0 To UBound(avanza2)
                                If avanza2(lafila) Then
                                    elemh = Split(Harray(lafila), vbTab)
                                    marca = ""
                                    For j = 0 To UBound(elemh)
                                        Select Case j
                                            Case 8 'Saldo no conciliado
                                                marca += MarcaIn
                                            Case 11
                                                marca += Nextref
                                            Case 13
                                                marca += "1"

                                            Case Else
                                                marca += elemh(j)
                                        End Select
                                        If j <> UBound(elemh) Then
                                            marca += vbTab
                                        End If
                                    Next
                                    Harray(lafila) = marca

                                End If
                            Next
                        End If
                    End If
                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Reads CONTADOR3, stores the incremented value and returns it with an "RF-" prefix. A stored
    ''' 41 becomes 42 and returns "RF-42".
    ''' </summary>
    Function GetNextRef() As String
        Dim Cont2 As Integer = CInt(Main1.GetTotal("CONTADOR3", DatosDir, Empresa)) + 1
        Main1.PutTotal("CONTADOR3", Cont2.ToString, Empresa)
        Return "RF-" & Cont2
    End Function
    ''' <summary>
    ''' Pulls a reference out of a description. It starts at FacDes, or, when FacDes is absent and
    ''' the text begins with "J. " or "J ", at the first space found from character 5 onward, and
    ''' otherwise at character 1. From there it keeps only spaces and digits. "PAGO FRA 104/7 X"
    ''' starts at "FRA" and gives "1047".
    ''' </summary>
    Function GetRef(Desc As String, FacDes As String) As String
        Dim lasLetras As String = ""
        Dim Posaux As Integer
        Dim Posaux2 As Integer
        Dim i As Integer
        Dim result As String
        Posaux = InStr(Desc, FacDes)
        If Posaux = 0 Then
            'No tiene la referencia, intentamos buscar el número de factura
            If Left(Desc, 3) = "J. " Or Left(Desc, 2) = "J " Then
                Posaux = InStr(5, Desc, " ")
                If Posaux = 0 Then
                    Posaux = 1
                End If
            Else
                Posaux = 1
            End If
        End If

        For i = Posaux To Len(Desc)

            Posaux2 = Asc(Mid(Desc, i, 1))
            If Posaux2 = 32 OrElse (Posaux2 >= 48 AndAlso Posaux2 <= 57) Then
                lasLetras += Mid(Desc, i, 1)

            End If

        Next
        result = Trim(lasLetras)
        Return result

    End Function

    ''' <summary>
    ''' Builds tab-separated lines for one account from each chain company's EXTRA file, keeping
    ''' only records whose field 8 is numeric. Lines whose field 5 equals 1 go to DatosDebe and the
    ''' rest to DatosHaber. The columns are: 0 bookmark, 1 field 2, 2 field 1, 3 field 3, 4 field 4,
    ''' 5 debit, 6 credit, 7 "0", 8 field 7, 9 field 8, 10 field 14, 11 reference, 12 company slot,
    ''' 13 "-1", 14 "bookmark~amount~path".
    ''' </summary>
    Function Getextracto(CuentaE As String, ByRef DatosDebe As String, ByRef DatosHaber As String) As String
        'La matriz primera es para debe y la segunda para HABER
        Dim txtextractod As New Text.StringBuilder
        Dim txtextractoh As New Text.StringBuilder
        Dim txtextracto As New Text.StringBuilder
        Dim ListaEmpresas(20) As String
        Dim ListaExtra(20) As String
        Dim Loselem As String
        Dim contador As Integer
        Dim Fila As Integer
        Dim Nsfx As New NSFile("", "", False)
        Dim ColEmpresas As Microsoft.VisualBasic.Collection
        Try
            ColEmpresas = GetEmpresasAnteriores(DatosDir, Empresa, False)

            ' Slots start at 1 with the current company, so at most 19 companies are read.
            contador = 1
            For Each Loselem In ColEmpresas
                If contador > 19 Then Exit For
                Dim elem() As String = Split(Loselem.ToString, "|")
                ListaEmpresas(contador) = elem(0)
                ListaExtra(contador) = elem(1)
                contador += 1
            Next
            ' Runs from the highest slot down, so the furthest earlier company's lines come first
            ' and the current company's come last.
            For Fila = 20 To 0 Step -1
                If Trim(ListaEmpresas(Fila)) <> "" Then
                    Nsfx.CloseDB()
                    Nsfx.OpenFile(DatosDir & "extra" & ListaExtra(Fila) & ".nsd", Reflection.Assembly.GetExecutingAssembly)
                    Nsfx.MoveFirst()
                    With Nsfx
                        .Filter("Cuenta =" & CuentaE)
                        .MoveFirst()
                        While Not .Eof


                            If IsNumeric(.KField(8)) Then 'Es conciliada.
                                'Creamos las strings una con el debe y otra con el haber

                                txtextracto.Append(.BookMark)
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(2)))
                                txtextracto.Append(vbTab)
                                txtextracto.Append(.KField(1))
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(3)))
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(4)))
                                txtextracto.Append(vbTab)
                                If Val(.KField(5)) = 1 Then
                                    txtextracto.Append(Trim(.KField(6)))
                                    txtextracto.Append(vbTab)
                                    txtextracto.Append("0")
                                Else
                                    txtextracto.Append("0")
                                    txtextracto.Append(vbTab)
                                    txtextracto.Append(Trim(.KField(6)))
                                End If
                                txtextracto.Append(vbTab)

                                txtextracto.Append("0")
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(7)))
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(8)))
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(14)))
                                txtextracto.Append(vbTab)

                                ' The reference is field 23 when it holds an RF- value, otherwise
                                ' field 22 when it is not blank, otherwise a number derived from
                                ' the description by GetRef.
                                If .KField(23).StartsWith("RF-") Then
                                    txtextracto.Append(Trim(.KField(23))) 'Referenciamanual
                                ElseIf .KField(22).Trim <> "" Then
                                    txtextracto.Append(Trim(.KField(22))) 'Referencia automática
                                Else
                                    txtextracto.Append(GetRef(.KField(4), "FRA"))
                                End If

                                txtextracto.Append(vbTab)
                                txtextracto.Append(Fila)
                                txtextracto.Append(vbTab)
                                txtextracto.Append("-1")
                                txtextracto.Append(vbTab)
                                txtextracto.Append(.BookMark & "~" & .KField(6) & "~" & DatosDir & "extra" & ListaExtra(Fila) & ".nsd")
                                txtextracto.Append(vbCrLf)
                                If Val(.KField(5)) = 1 Then
                                    txtextractod.Append(txtextracto.ToString)

                                Else
                                    txtextractoh.Append(txtextracto.ToString)

                                End If

                                txtextracto.Clear()
                            End If
                            .MoveNext()
                        End While
                    End With
                    Nsfx.CloseDB()
                End If
            Next
            DatosDebe = txtextractod.ToString
            DatosHaber = txtextractoh.ToString
            Return txtextractod.ToString & vbCrLf & txtextractoh.ToString

        Catch ex As Exception
            Return "ERROR"
        Finally
            Nsfx.CloseDB()

        End Try
    End Function

    ''' <summary>
    ''' Same line layout as Getextracto's columns 0 to 11, but for every record of the account, in
    ''' one combined list, and without the slot, flag and locator columns.
    ''' </summary>
    Function GetextractoT(CuentaE As String) As String
        'La matriz primera es para debe y la segunda para HABER
        Dim txtextracto As New Text.StringBuilder
        Dim ListaEmpresas(20) As String
        Dim ListaExtra(20) As String
        Dim Loselem As String
        Dim contador As Integer
        Dim Fila As Integer
        Dim Nsfx As New NSFile("", "", False)
        Dim ColEmpresas As Microsoft.VisualBasic.Collection
        Try
            ColEmpresas = GetEmpresasAnteriores(DatosDir, Empresa, False)

            contador = 1
            For Each Loselem In ColEmpresas
                If contador > 19 Then Exit For
                Dim elem() As String = Split(Loselem.ToString, "|")
                ListaEmpresas(contador) = elem(0)
                ListaExtra(contador) = elem(1)
                contador += 1
            Next
            For Fila = 20 To 0 Step -1
                If Trim(ListaEmpresas(Fila)) <> "" Then
                    Nsfx.CloseDB()
                    Nsfx.OpenFile(DatosDir & "extra" & ListaExtra(Fila) & ".nsd", Reflection.Assembly.GetExecutingAssembly)
                    Nsfx.MoveFirst()
                    With Nsfx
                        .Filter("Cuenta =" & CuentaE)
                        .MoveFirst()
                        While Not .Eof


                            'Creamos las strings una con el debe y otra con el haber

                            txtextracto.Append(.BookMark)
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(2)))
                            txtextracto.Append(vbTab)
                            txtextracto.Append(.KField(1))
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(3)))
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(4)))
                            txtextracto.Append(vbTab)
                            If Val(.KField(5)) = 1 Then
                                txtextracto.Append(Trim(.KField(6)))
                                txtextracto.Append(vbTab)
                                txtextracto.Append("0")
                            Else
                                txtextracto.Append("0")
                                txtextracto.Append(vbTab)
                                txtextracto.Append(Trim(.KField(6)))
                            End If
                            txtextracto.Append(vbTab)

                            txtextracto.Append("0")
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(7)))
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(8)))
                            txtextracto.Append(vbTab)
                            txtextracto.Append(Trim(.KField(14)))
                            txtextracto.Append(vbTab)

                            If .KField(23).StartsWith("RF-") Then
                                txtextracto.Append(Trim(.KField(23))) 'Referenciamanual
                            ElseIf .KField(22).Trim <> "" Then
                                txtextracto.Append(Trim(.KField(22))) 'Referencia automática
                            Else
                                txtextracto.Append(GetRef(.KField(4), "FRA"))
                            End If


                            txtextracto.Append(vbCrLf)
                            .MoveNext()
                        End While
                    End With
                End If
                Nsfx.CloseDB()
            Next

            Return txtextracto.ToString

        Catch ex As Exception
            Return "ERROR"
        Finally
            Nsfx.CloseDB()

        End Try
    End Function
    ''' <summary>
    ''' Expects "account~flag". Lists level-zero plan accounts as code, code, name and an icon path.
    ''' A missing "~" part throws inside the Try and gives "".
    ''' </summary>
    Function LeerCuentas(Lacuenta As String) As String

        Dim Nsf As New NSFile("")

        Dim sbp As New Text.StringBuilder
        Dim cuentaF As String = Lacuenta
        Dim importeCuenta As Double
        Dim Fila As Integer
        Dim Puntear As Boolean
        Dim Escuenta As Boolean

        Dim infocu() As String = Split(Lacuenta, "~")
        Try
            cuentaF = Trim(infocu(0))
            ' Codes shorter than 7 characters get "*" appended, so "43" is filtered as "43*".
            If Len(cuentaF) < 7 Then
                cuentaF = cuentaF + "*"
            End If

            Nsf.OpenFile(Plan1, Reflection.Assembly.GetExecutingAssembly)
            Nsf.MoveFirst()
            Nsf.Filter("cuenta =" & cuentaF & " and nivel = 0")
            Nsf.MoveFirst()
            Escuenta = False
            ' With flag "1", only accounts whose period slots 0 to 12 of fields 12 and 13 add up
            ' to a non-zero amount are listed. Any other flag lists all of them.
            If infocu(1) = "1" Then
                Puntear = True
            Else
                Puntear = False
            End If


            While Not Nsf.Eof

                Escuenta = Not Puntear
                If Puntear Then
                    importeCuenta = 0
                    For Fila = 0 To 12
                        importeCuenta += Main1.RoundD(Nsf.KField(12, Fila), 2) + Main1.RoundD(Nsf.KField(13, Fila), 2)
                    Next
                    If importeCuenta <> 0 Then
                        Escuenta = True
                    End If
                End If
                If Escuenta Then
                    sbp.Append(Nsf.KField(1).Trim)
                    sbp.Append(vbTab)
                    sbp.Append(Nsf.KField(1).Trim)
                    sbp.Append(vbTab)
                    sbp.Append(Nsf.KField(2).Trim)
                    sbp.Append(vbTab)
                    sbp.Append("IMAGES/BT2/RUBBER.PNG")
                    sbp.Append(vbCrLf)

                End If
                Nsf.MoveNext()

            End While


            Return sbp.ToString
        Catch ex As Exception
            Return ""
        Finally
            Nsf.CloseDB()

        End Try

    End Function
    ''' <summary>
    ''' Returns the directory part of up to 19 chain entries, one per line.
    ''' </summary>
    Function GetConsultaEmpresas() As String
        Dim Listaemp As New Microsoft.VisualBasic.Collection
        Listaemp = GetEmpresasAnteriores(DatosDir, Empresa, False)
        Dim contador As Integer = 1
        Dim Loselem As String
        Dim sbstr As New Text.StringBuilder

        For Each Loselem In Listaemp
            If contador > 19 Then Exit For
            Dim elem() As String = Split(Loselem.ToString, "|")
            sbstr.Append(elem(0))
            sbstr.Append(vbCrLf)
            contador += 1
        Next

        Return sbstr.ToString
    End Function
    ''' <summary>
    ''' Returns "dir|extension" entries, starting with the given company and then following each
    ''' company's "EMPRESA ANTERIOR" total backwards. The chain stops at a blank value or when the
    ''' resulting file does not exist.
    ''' </summary>
    Function GetEmpresasAnteriores(DatosDir As String, Empresa As String, SoloEmpresa As Boolean) As Microsoft.VisualBasic.Collection
        Dim LasEmpresas As New Microsoft.VisualBasic.Collection
        Dim DirT As String = ""
        Dim listaemp As String = ""
        Dim extraT As String = ""

        'Ponemos el nombre de la empresa
        LgVarios.m_Separate(Empresa, extraT, DirT, "")
        Dim Extension As String = Main1.GetComun(DirT, DatosDir)
        LasEmpresas.Add(DirT & "|" & Extension)
        listaemp = DirT
        Dim Cont As Integer = 1

        While DirT <> ""
            ' The lookup key is DatosDir joined with the previous entry's directory.
            DirT = Main1.GET_TOTAL("EMPRESA ANTERIOR", DatosDir & listaemp)
            If DirT.Trim = "" Then
                Exit While
            End If
            ' A bare name is turned into a ".nst" path under DatosDir.
            If InStr(DirT, "\") = 0 And InStr(DirT, "/") = 0 Then
                DirT = DatosDir & DirT & ".nst"
            End If
            If Not IO.File.Exists(DirT) Then Exit While

            ' After the prefix step, this branch runs only when the path still has no separator.
            ' Otherwise the path is split by LgVarios.m_Separate before the extension is looked
            ' up.
            If InStr(DirT, "\") = 0 And InStr(DirT, "/") = 0 Then
                Extension = Main1.GetComun(DirT, DatosDir)
            Else
                LgVarios.m_Separate(DirT, extraT, DirT, "")
                Extension = Main1.GetComun(DirT, extraT)
            End If

            listaemp = DirT
            LasEmpresas.Add(listaemp & "|" & Extension)
            Cont += 1 'hacen falta las del otro ejercicio
        End While

        Return LasEmpresas
    End Function

End Class
