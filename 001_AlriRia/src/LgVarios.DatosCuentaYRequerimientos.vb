Imports System.Text

Partial Module LgVarios

    Public Function ModificarDatoscuenta(m As Menu, Datosdir As String) As String
        ModificarDatoscuenta = "OK"
        Dim FileName = "PLANC"
        Dim Fichero1 As NSFileControl4.NSFile
        Dim Empresa As String
        ' HiddenData is a comma list: item 0 is the index in m where the optional values begin,
        ' and items 1 to 6 are flags for six optional fields in a fixed order. For example,
        ' "3,1,0,1" takes ElcampoKeme from GetValue(3) and Elcampo14 from GetValue(4), while
        ' Elcampo2 stays empty.
        Dim Lavar = Split(m.HiddenData, ",")
        Dim Laclavecuenta = m.GetValue(1)
        Dim ladescripcion = m.GetValue(2)
        Dim Elcampo2 As String = ""
        Dim Elcampo14 As String = ""
        Dim Elcampo9 As String = ""
        Dim Elcampo6 As String = ""
        Dim Elcampo41 As String = ""
        Dim ElcampoKeme As String = ""
        Dim Actual = CInt(Lavar(0))

        ' When the optional values begin at index 4, index 3 carries the company code; any other
        ' start index uses the menu's own company.
        If Actual = 4 Then
            Empresa = m.GetValue(3)
        Else
            Empresa = m.Empresa
        End If

        ' The loop starts at 1 because item 0 is the start index, not a flag. A flag that is not
        ' exactly "1" consumes no value from m.
        For i = 1 To UBound(Lavar)
            If Lavar(i) = "1" Then
                Select Case i
                    Case 1
                        ElcampoKeme = m.GetValue(Actual)
                    Case 2
                        Elcampo2 = m.GetValue(Actual)
                    Case 3
                        Elcampo14 = m.GetValue(Actual)
                    Case 4
                        Elcampo9 = m.GetValue(Actual)
                    Case 5
                        Elcampo6 = m.GetValue(Actual)
                    Case 6
                        Elcampo41 = m.GetValue(Actual)
                End Select
                ' Actual advances only for flagged fields, so the sent values are packed one after
                ' another with no gaps for fields that were left out.
                Actual = Actual + 1
            End If
        Next


        Fichero1 = New NSFileControl4.NSFile
        ' The company is passed here without the Datosdir prefix, unlike the other routines in
        ' this module.
        MainMenu.SharedSubs.OpenTable(Fichero1, Empresa, FileName, Datosdir)

        Fichero1.SeekKey(Laclavecuenta)
        ' A positive BookMark after SeekKey is taken to mean the account key was found; otherwise
        ' the record is left alone and the error text is returned.
        If Fichero1.BookMark > 0 Then

            Fichero1.Edit()
            Fichero1.KField(2) = ladescripcion
            ' Field 14 is always overwritten, trimmed and upper-cased, so a field that was not
            ' sent becomes empty.
            Fichero1.KField(14) = Trim(UCase(ElcampoKeme))
            ' Each switch-like field is written as "1" only when the trimmed value is exactly "1".
            ' Anything else, including a field that was not sent, writes "0".
            If Trim(Elcampo2) = "1" Then
                Fichero1.KField(6) = "1"
            Else
                Fichero1.KField(6) = "0"
            End If

            If Trim(Elcampo14) = "1" Then
                Fichero1.KField(29) = "1"
            Else
                Fichero1.KField(29) = "0"
            End If

            If Trim(Elcampo9) = "1" Then
                Fichero1.KField(28) = "1"
            Else
                Fichero1.KField(28) = "0"
            End If
            If Trim(Elcampo6) = "1" Then
                Fichero1.KField(26) = "1"
            Else
                Fichero1.KField(26) = "0"
            End If
            ' Field 27 keeps at most the first three characters, so "ABCD" is stored as "ABC". The
            ' value "0" clears the field.
            If Trim(Elcampo41) <> "0" Then
                Fichero1.KField(27) = Mid(Elcampo41, 1, 3)
            Else
                Fichero1.KField(27) = ""
            End If

            Fichero1.Update()
        Else
            ModificarDatoscuenta = "ERROR Cuenta no encontrada"
        End If
        ' The table is closed on both paths, found or not.
        Fichero1.CloseDB()
    End Function


    ''' <summary>
    ''' The selected option chooses one comma-joined list of account prefixes. The function then
    ''' emits one tab-separated line for every level-0 PLANC record under each prefix.
    ''' </summary>
    Public Function Leer_cuentas_Naturaleza(m As Menu, Datosdir As String, CtaDIva(,) As String) As String

        Dim Fichero1 As New NSFileControl4.NSFile
        Dim LLineas As New StringBuilder
        Dim MatrizCuentas(10) As String
        Dim MatrizDeCuentas As String()
        Dim ClaveNatu As Integer
        Dim Empresa As String = m.Empresa
        Try
            ' Option 1 uses list 1 (column 5 of CtaDIva), option 2 uses list 2 (column 2), and
            ' option 3 uses list 4 (the retention and client accounts). Slot 3 is never filled.
            Select Case m.GetOption
                Case 1
                    ClaveNatu = 1
                Case 2
                    ClaveNatu = 2
                Case 3
                    ClaveNatu = 4
            End Select

            MatrizCuentas(1) = ""
            MatrizCuentas(2) = ""
            ' CtaDIva is read at rows 2 and 5 for columns 0 to 9, so it needs at least those
            ' bounds. Blank entries are skipped, and each kept prefix gets a trailing comma.
            For I = 0 To 9
                If Trim(CtaDIva(5, I)) <> "" Then MatrizCuentas(1) = MatrizCuentas(1) & Trim(CtaDIva(5, I)) & ","
                If Trim(CtaDIva(2, I)) <> "" Then MatrizCuentas(2) = MatrizCuentas(2) & Trim(CtaDIva(2, I)) & ","
            Next
            ' This list holds exactly two accounts taken from stored totals, joined by a comma.
            MatrizCuentas(4) = Trim(Main1.GET_TOTAL("Cuenta Retencion", Datosdir & Empresa)) & "," & Trim(Main1.GET_TOTAL("Clientes", Datosdir & Empresa))

            MainMenu.SharedSubs.OpenTable(Fichero1, Datosdir & Empresa, "Planc", Datosdir)
            MatrizDeCuentas = Split(MatrizCuentas(ClaveNatu), ",")
            For K = 0 To UBound(MatrizDeCuentas)
                ' The trailing comma leaves an empty last element after Split; this check skips
                ' it.
                If Trim(MatrizDeCuentas(K)) <> "" Then
                    ' The trailing asterisk makes the account a prefix match, and only records
                    ' with nivel 0 are listed.
                    Fichero1.Filter("cuenta =" & MatrizDeCuentas(K) & "* and nivel =0")
                    Fichero1.MoveFirst()
                    Do While Not Fichero1.EOF()
                        ' Each line is field 1 twice, the trimmed description and field 27. Option
                        ' 3 adds field 32, and each line ends with CRLF.
                        LLineas.Append(Fichero1.KField(1))
                        LLineas.Append(vbTab)
                        LLineas.Append(Fichero1.KField(1))
                        LLineas.Append(vbTab)
                        LLineas.Append(Trim(Fichero1.KField(2)))
                        LLineas.Append(vbTab)
                        LLineas.Append(Trim(Fichero1.KField(27)))
                        If ClaveNatu = 4 Then
                            LLineas.Append(vbTab)
                            LLineas.Append(Trim(Fichero1.KField(32)))
                        End If
                        LLineas.Append(vbCrLf)
                        Fichero1.MoveNext()

                    Loop
                End If
            Next
            Fichero1.CloseDB()
            Leer_cuentas_Naturaleza = LLineas.ToString
        Catch ex As Exception
            ' Any exception returns an empty string, the same result as finding no matching
            ' accounts.
            Leer_cuentas_Naturaleza = ""
        Finally
            Fichero1.CloseDB()
        End Try
    End Function
    ''' <summary>
    ''' Value 0 is the account, and the first word of value 1 is the naturaleza code. When the menu
    ''' has exactly three values, the first word of value 2 goes to field 32.
    ''' </summary>
    Public Function GrabarRegistroNaturalezaCuentas(m As Menu, Datosdir As String) As String

        Dim Fichero1 As New NSFileControl4.NSFile
        Dim Empresa As String = m.Empresa

        Try
            Dim L As Integer
            Dim Naturaleza As String
            Dim satellite As String = ""
            ' L is the position of the first space, and Mid takes the text up to and including it
            ' before trimming. A value with no space gives L = 0 and therefore an empty code.
            L = InStr(m.GetValue(1), " ")
            Naturaleza = Trim(Mid(m.GetValue(1), 1, L))
            If m.Count = 3 Then
                L = InStr(m.GetValue(2), " ")
                satellite = Trim(Mid(m.GetValue(2), 1, L))

            End If

            ' A code written like "A-" is cut to its first character, so "A- Activo" stores "A".
            If Trim(Mid(Naturaleza, 2, 1)) = "-" Then Naturaleza = Mid(Naturaleza, 1, 1)
            MainMenu.SharedSubs.OpenTable(Fichero1, Datosdir & Empresa, "Planc", Datosdir)

            ' The record edited is whichever one comes first under this exact-account filter.
            Fichero1.Filter("cuenta =" & m.GetValue(0))
            Fichero1.MoveFirst()

            Fichero1.Edit()
            Fichero1.KField(27) = Trim(Naturaleza)
            If m.Count = 3 Then Fichero1.KField(32) = Trim(satellite)

            Fichero1.Update()
            GrabarRegistroNaturalezaCuentas = "OK"
        Catch ex As Exception
            GrabarRegistroNaturalezaCuentas = "ERROR"
        Finally
            Fichero1.CloseDB()
        End Try
    End Function


#Region "Funciones para Bloquear y desbloquear Cuentas del Plan General contable"
    ''' <summary>
    ''' Returns "1" when field 10 of the account's first filtered record is "1", otherwise "0". An
    ''' exception also reports "0".
    ''' </summary>
    Public Function Estacuentabloqueada(ByVal Lacuenta As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim Fichero1 As New NSFileControl4.NSFile
        Dim Lineas As New StringBuilder
        Dim Empresa As String = EmpresaCn
        Try
            MainMenu.SharedSubs.OpenTable(Fichero1, Datosdir & Empresa, "Planc", Datosdir)
            Fichero1.Filter("Cuenta =" & Lacuenta)
            Fichero1.MoveFirst()
            If Fichero1.KField(10) = "1" Then
                Estacuentabloqueada = "1"
            Else
                Estacuentabloqueada = "0"
            End If

        Catch ex As Exception
            Estacuentabloqueada = "0"
        Finally
            Fichero1.CloseDB()
        End Try
    End Function

    ''' <summary>
    ''' Toggles the lock flag in field 10. Lacuenta may be "key#text", for example
    ''' "4300001#Embargo", where the text becomes the lock description in field 4.
    ''' </summary>
    Public Function BloquearCuentaPlan(ByVal Lacuenta As String, ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim Fichero1 As New NSFileControl4.NSFile
        Dim Lineas As New StringBuilder
        Dim NuevoEstado As String
        Dim Empresa As String = EmpresaCn
        Dim buffer = Lacuenta
        ' Appending "#" guarantees that Split yields index 1, so a bare key gives an empty
        ' description.
        If InStr(buffer, "#") = 0 Then
            buffer = buffer & "#"
        End If

        Dim MatrizDescripcion = Split(buffer, "#")
        Dim ClaveCuenta = MatrizDescripcion(0)
        Dim Descripcion = MatrizDescripcion(1)

        Try
            MainMenu.SharedSubs.OpenTable(Fichero1, Datosdir & Empresa, "Planc", Datosdir)
            Fichero1.Filter("Cuenta =" & ClaveCuenta)
            Fichero1.MoveFirst()

            If Fichero1.KField(10) = "1" Then
                NuevoEstado = "0"
            Else
                NuevoEstado = "1"
            End If
            ' Unlocking always clears the stored description, whatever text was sent.
            If NuevoEstado = "0" Then
                Descripcion = ""
            End If
            Fichero1.Edit()
            Fichero1.KField(10) = NuevoEstado
            Fichero1.KField(4) = Descripcion
            Fichero1.Update()
            BloquearCuentaPlan = "OK"
        Catch ex As Exception
            BloquearCuentaPlan = "ERROR"
        Finally
            Fichero1.CloseDB()
        End Try
    End Function
#End Region

    Public Function ResumenLibroRequerimientos(ByVal Datosdir As String, ByVal EmpresaCn As String) As String
        Dim Ts As Double
        Dim LibroTotal As String()
        Dim Texto As New StringBuilder
        Dim Valor As Double
        Dim Fichero1 As New NSFileControl4.NSFile

        Try
            MainMenu.SharedSubs.OpenTable(Fichero1, Datosdir & EmpresaCn, "PLANC", Datosdir)
            LibroTotal = Split(GetResumenLibrosIrpf(), vbCrLf)
            Texto.Append("INGRESOS INTEGROS" & vbCrLf)

            For i = 0 To UBound(LibroTotal)
                If Trim(LibroTotal(i)) <> "" Then
                    Dim DatosAlMarge = Split(LibroTotal(i), ",")
                    'DatosAlMarge(0)= clave
                    'DatosAlMarge(1)= descripcion
                    'DatosAlMarge(2)= valor
                    'DatosAlMarge(3)= columna para el QBE

                    If Val(DatosAlMarge(1)) = 180 Then
                        'Linea para totalizar INGRESOS INTEGROS ( Codigo 180)-por su peculiaridad, sumamos ssu valor sin mas
                        'es una linea calculada a la que hay que sumar los importes que tenga acumulados.
                        Texto.Append(DatosAlMarge(0))
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(1))
                        Texto.Append(vbTab)
                        ' Ts is the sum of every ordinary line since the start, or since the last
                        ' reset. Ordinary lines worth 100 and 50 followed by code 180 print 150.
                        Texto.Append(Ts)
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(3))
                        Texto.Append(vbLf)
                        ' Resetting here makes the total printed at code 218 cover only the lines
                        ' after 180, under the GASTOS DEDUCIBLES heading.
                        Ts = 0
                        Valor = 0
                        Texto.Append(vbLf)
                        Texto.Append(vbLf)
                        Texto.Append("GASTOS DEDUCIBLES")
                        Texto.Append(vbLf)


                    ElseIf Val(DatosAlMarge(1)) = 218 Then 'Linea para totalizar las Perdidas de ejercicios Anteriores
                        Texto.Append(DatosAlMarge(0))
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(1))
                        Texto.Append(vbTab)
                        ' Ts is not reset after code 218, so later ordinary lines keep adding to
                        ' it.
                        Texto.Append(Ts)
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(3))
                        Texto.Append(vbLf)
                    Else
                        Valor = 0
                        ' The caller's open PLANC table is handed to ImporteListado and is closed
                        ' only in this function's Finally block.
                        Valor = ImporteListado(DatosAlMarge(3), Fichero1, DatosAlMarge)
                        Texto.Append(DatosAlMarge(0))
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(1))
                        Texto.Append(vbTab)

                        Texto.Append(Valor)
                        Texto.Append(vbTab)
                        Texto.Append(DatosAlMarge(3))
                        Texto.Append(vbLf)
                        Ts = Ts + Valor
                    End If
                End If
            Next
            ResumenLibroRequerimientos = Texto.ToString
        Catch ex As Exception
            ' Any exception discards the partial text and returns "ERROR".
            ResumenLibroRequerimientos = "ERROR"
        Finally
            Fichero1.CloseDB()
        End Try


    End Function

    ''' <summary>
    ''' Expands three group keys into their lists of naturaleza codes and treats any other key as a
    ''' single code. For every level-0 record of each code, it sums twelve indexed values of fields
    ''' 12 and 13, negates keys that start with "I" and rounds the result to 2 decimals.
    ''' </summary>
    Private Function ImporteListado(Laclave As String, ByVal Planx As NSFileControl4.NSFile, Ln() As String) As Double


        ' There are 21 slots. Unused slots stay Nothing, and Trim turns them into "", so the loop
        ' below skips them.
        Dim Cuenta(20) As String, SubTotal As Double
        Select Case Laclave
            Case "GY4" 'INGRESOS INTEGROS: 14,15,16 y 17
                Cuenta(0) = "GY4"
                Cuenta(1) = "G14"
                Cuenta(2) = "G15"
                Cuenta(3) = "G16"
                Cuenta(4) = "G17"
            Case "GX6" 'PERDIDAS EJERCICIOS ANTERIRES
                Cuenta(0) = "GX6"
                Cuenta(1) = "G23"
                Cuenta(2) = "G24"

            Case "GY8" 'OTROS GASTOS DEDUCIBLES;
                Cuenta(0) = "GY8"
                Cuenta(1) = "G27"
                Cuenta(2) = "G28"
                Cuenta(3) = "G29"
                Cuenta(4) = "G30"
                Cuenta(5) = "G31"
                Cuenta(6) = "G32"
                Cuenta(7) = "G33"
            Case Else
                Cuenta(0) = Laclave
        End Select
        SubTotal = 0

        For i = 0 To UBound(Cuenta)
            If Trim(Cuenta(i)) <> "" Then

                With Planx
                    ' Each code sets a new filter on the same table object, which stays open for
                    ' the caller's next line.
                    .Filter("NATURALEZA =" & Cuenta(i) & " and nivel =0")
                    .MoveFirst()
                    If .RecordCount <> 0 Then
                        Do While .EOF = False
                            'Sumas naturaleza Ingresos(G14,15,16,17)
                            If Val(Ln(1)) <= 179 Then
                                ' Codes up to 179 and codes other than 180 run the same
                                ' twelve-index summation.
                                For Index = 1 To 12
                                    SubTotal = SubTotal + .KField(12, Index) + .KField(13, Index)
                                Next
                            ElseIf Val(Ln(1)) = 180 Then 'Linea para totalizar INGRESOS INTEGROS ( Codigo 180)-por su peculiaridad, sumamos ssu valor sin mas
                                'es una linea calculada a la que hay que sumar los importes que tenga acumulados.
                                Dim Ts As Double
                                SubTotal = Ts
                                Ts = 0
                            Else
                                For Index = 1 To 12
                                    SubTotal = SubTotal + .KField(12, Index) + .KField(13, Index)
                                Next
                            End If
                            .MoveNext()
                        Loop
                    End If
                End With
            End If
        Next
        ' For example, key "I05" with a sum of 250.456 becomes -250.456 and then -250.46 after
        ' rounding.
        If Mid(Laclave, 1, 1) = "I" Then SubTotal = SubTotal * -1
        ImporteListado = Main1.RoundD(SubTotal, 2)

    End Function

End Module
