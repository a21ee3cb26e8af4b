Imports System.Text

''' <summary>
''' Reconciles one bank statement file against the ledger entries of one account over a date range.
''' Concilia fills the per-call fields below, and Coincidentes, Saldo_Contabilidad and
''' GetTituloCuenta read them. Those helpers therefore only give meaningful results after Concilia
''' has loaded the data for the same company, account and dates.
''' </summary>
Friend Class Conciliacion
    Public User As String
    ''' <summary>
    ''' Used as a raw prefix in expressions such as Q43Dir &amp; Archivo, with no separator added,
    ''' so the value must already end with a path separator.
    ''' </summary>
    Public Q43Dir As String
    Public ConfigDir As String
    ''' <summary>
    ''' Date strings taken from menu values 3 and 4. They are compared through CDate in Concilia,
    ''' but as plain text against GetFInicio and GetFFin in Saldo_Contabilidad, so their exact text
    ''' format matters as well as their value.
    ''' </summary>
    Dim Dfecha As String
    Dim Hfecha As String
    Dim Fecha_Operacion_Bancos As String
    Dim Descripcion_Bancos As String
    Dim _Bancos As String
    Dim Saldo_Inicial_Bancos As Double
    Dim Saldo_Final_Bancos As Double
    Dim Total_Debe_Bancos As Double
    Dim Total_Haber_Bancos As Double
    Dim Importe As Double
    Dim Importe_Haber_Bancos As Double
    Dim Importe_Debe_Bancos As Double
    Dim Fecha_Inicial_Bancos As String
    Dim Fecha_Final_Bancos As String
    Dim Itm As String
    ''' <summary>
    ''' Number of bank entries and ledger entries loaded by the last Concilia call. Every parallel
    ''' array below is filled from index 1, so element 0 is never used.
    ''' </summary>
    Dim Contador_Q43 As Integer
    Dim Contador_Contab As Integer
    ''' <summary>
    ''' Parallel bank arrays indexed 1..Contador_Q43. A charge is stored as a negative
    ''' Importe_Debe_Q43 with Importe_Haber_Q43 at 0; a credit is stored as a positive
    ''' Importe_Haber_Q43 with Importe_Debe_Q43 at 0.
    ''' </summary>
    Dim Fecha_Operacion_Q43() As String
    Dim Descripcion_Q43() As String
    Dim Importe_Debe_Q43() As Double
    Dim Importe_Haber_Q43() As Double
    ''' <summary>
    ''' Ledger amounts indexed 1..Contador_Contab. A negative amount goes into the Haber array and
    ''' keeps its sign; zero or positive goes into Debe. For each row, one element of the pair is
    ''' always 0.
    ''' </summary>
    Dim Importe_Debe_Contabilidad() As Double
    Dim Importe_Haber_Contabilidad() As Double
    ''' <summary>
    ''' Match_Q43 marks bank rows paired with a ledger row in reports 1 and 2. Procesado_Q43 marks
    ''' bank rows already counted into an amount group in report 3.
    ''' </summary>
    Dim Match_Q43() As Boolean
    Dim Procesado_Q43() As Boolean
    Dim Empresa As String
    Dim Cuenta As String
    ''' <summary>
    ''' Sums of charges and credits dated before Dfecha, used to roll the header balance forward to
    ''' the start of the requested range.
    ''' </summary>
    Dim Tot_Db_Bancos As Double
    Dim Tot_Hb_Bancos As Double
    ''' <summary>
    ''' Working slot for Unir_Q43. Linea1 and Linea2 hold the line at the same index of the first
    ''' and second file. Linea3 and Linea33 hold a merged movement line and its complement line, and
    ''' Fecha3 is the sort key. Pasa says whether a second-file line is kept.
    ''' </summary>
    Structure Arreglo_Q43
        Dim Linea1 As String
        Dim Linea2 As String
        Dim Linea3 As String
        Dim Linea33 As String
        Dim Fecha1 As Date
        Dim Fecha2 As Date
        Dim Fecha3 As Date
        Dim Arr1 As Integer
        Dim Arr2 As Integer
        Dim Pasa As Boolean
    End Structure
    Public DatosDir As String
    ''' <summary>
    ''' Shared buffer used by Unir_Q43; it is grown there while reading and reset at the end of that
    ''' method.
    ''' </summary>
    Public Arreglo() As Arreglo_Q43


    ''' <summary>
    ''' Orders Arreglo_Q43 slots by Fecha3, oldest first. Array.Sort is not stable, so slots with
    ''' equal dates may come out in any relative order.
    ''' </summary>
    Public Class Comparar_Fecha_Q43 : Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If CType(x, Arreglo_Q43).Fecha3 < CType(y, Arreglo_Q43).Fecha3 Then Return -1
            If CType(x, Arreglo_Q43).Fecha3 > CType(y, Arreglo_Q43).Fecha3 Then Return 1
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Deletes the file named in menu value 1 from Q43Dir. GetFileName drops any directory part, so
    ''' the name is always resolved inside Q43Dir. Returns "OK", or "ERROR:" followed by the
    ''' exception message.
    ''' </summary>
    Public Function EliminarQ43(ByVal m As Menu) As String

        Dim Archivo As String
        Try
            Archivo = System.IO.Path.GetFileName(m.GetValue(1))
            Kill(Q43Dir & Archivo)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Moves the file named in menu value 1 from UpLoadDir into Q43Dir and returns "OK", or a
    ''' string starting with "ERROR:".
    ''' </summary>
    Public Function SubirQ43(ByVal m As Menu, ByVal UpLoadDir As String) As String

        Dim Archivo As String

        Archivo = System.IO.Path.GetFileName(m.GetValue(1))

        Dim oEsperaCopyEnd As Integer

' Polls for the upload every 100 ms. The counter must exceed 100 before giving up, so the error
' comes after 101 misses, roughly ten seconds.
oIni:
        If Not IO.File.Exists(UpLoadDir & Archivo) Then
            Threading.Thread.Sleep(100)
            oEsperaCopyEnd += 1
            If oEsperaCopyEnd > 100 Then
                Return "ERROR:No se encuentra el archivo " & UpLoadDir & Archivo
            Else
                GoTo oIni
            End If
        End If
        Try
            ' Overwrites any file of the same name in Q43Dir. The upload copy is removed only
            ' after the copy succeeds.
            System.IO.File.Copy(UpLoadDir & Archivo, Q43Dir & Archivo, True)
            Kill(UpLoadDir & Archivo)
        Catch ex As Exception
            Return "ERROR:" & ex.Message
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Menu value 1 is the file name in Q43Dir, 2 the ledger account, 3 and 4 the from and to
    ''' dates. m.GetOption selects report 1 to 4. Ledger rows go into local arrays, and bank rows in
    ''' the date range go into the class arrays. The selected report is then built as tab-separated
    ''' columns with vbCr row ends. Any input problem returns a string starting with "ERROR".
    ''' </summary>
    Public Function Concilia(ByVal m As Menu, ByVal UpLoadDir As String) As String
        Dim Salida As New System.Text.StringBuilder
        Dim Archivo As String
        Archivo = System.IO.Path.GetFileName(m.GetValue(1))
        Dim Archivo_Completo As String = ""
        Dim Cuentas As String
        Cuentas = m.GetValue(2)
        Dim Tot_Cont As Double = 0
        Dim Tot_Acum As Double = 0
        Dim st As String
        Dim Archivo_Union As String
        Dim Txt_Archivo_Union As String
        Dim Ruta_Archivo_Union As String
        Dim Pasa As Boolean
        Dim Cuenta_Bancaria As String
        Dim Contra_Cuenta_Bancaria As String
        Dim Tipo_Reg As String
        Dim q43_Sw As Boolean
        Dim mPar As String
        Dim Ultimo_Saldo_Contable As Double = 0
        Dim Importe_Haber_Contabilidad_Dif_Cero As Boolean

        If Archivo.Trim = "" Then
            Return "ERROR Debe elegir un archivo q43<br>Vea la opción de menu:Módulos/Conciliación/Subir archivo Q43"
        End If

        Dim NO_Actualiza As String = "0"
        Cuenta = Cuentas
        DatosDir = Me.DatosDir
        Dfecha = m.GetValue(3)
        Hfecha = m.GetValue(4)

        ' A reversed range is rejected before any table or file is opened. The uploaded copy is
        ' removed so it does not linger.
        If CDate(Dfecha) > CDate(Hfecha) Then
            If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
            Return "ERROR Por favor seleccione correctamnete las Fechas"
        End If

        Dim Cont As Integer
        Dim Contador As Integer
        Empresa = m.Empresa
        Dim OpcDat1 As Integer = m.GetOption
        Dim Tot_Mas_Conta As Double
        Dim Tot_Menos_Conta As Double
        Dim Tot_Dif_Banco As Double
        Dim Tot_Dif_Conta As Double
        mPar = "Desde " & Dfecha & " a " & Hfecha & " al "

        ' The statement is read from Q43Dir, where SubirQ43 places it, not from UpLoadDir.
        Archivo_Completo = Q43Dir & Archivo
        If Not IO.File.Exists(Archivo_Completo) Then
            Return "ERROR:El archvivo Q43: " & Archivo_Completo & " No existe"
        End If
Leer_Contabilidad:
        Dim db As New NSFileControl4.NSFile("", "", False)
        ' Loads the EXTRA rows of the account between the two dates, excluding the diaries A, B
        ' and C. The 0 to 2000000000 arguments take every matching record.
        AlriRia.MainMenu.SharedSubs.OpenTable(db, m.Empresa, "EXTRA", Me.DatosDir)
        db.Filter("Cuenta = " & Cuentas & " and Fecha => " & Dfecha & " And Fecha <= " _
         & Hfecha & " And Diario <> A and Diario <> B and Diario <> C", 0, 2000000000, "", "")
        Contador_Contab = db.RecordCount
        ' Sized by RecordCount and filled from index 1. This relies on the loop reading exactly
        ' RecordCount rows.
        Dim Proc_Contable(Contador_Contab) As Boolean
        Dim Diario_Contable(Contador_Contab) As String
        Dim Contra_CC_Contable(Contador_Contab) As String
        Dim Concepto_Contable(Contador_Contab) As String
        Dim Num_Fila As Integer = 1

        db.MoveFirst()
        ' Report 4 lists only the bank file, so it is still allowed to run when the account has no
        ' ledger movements.
        If db.RecordCount = 0 And OpcDat1 <> 4 Then
            If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
            db.CloseDB()
            Return "ERROR Cuenta Contable Sin Movimientos..."
        End If

        Do While Not db.Eof
            ReDim Preserve Importe_Debe_Contabilidad(Num_Fila)

            ReDim Preserve Importe_Haber_Contabilidad(Num_Fila)

            ' Splits the signed amount in field 6 by sign. For example, -50 gives Haber -50 and
            ' Debe 0, while 30 gives Debe 30 and Haber 0.
            If db.KField(6, 0) < 0 Then
                Importe_Haber_Contabilidad(Num_Fila) = db.KField(6, 0)
                Importe_Debe_Contabilidad(Num_Fila) = 0
            Else
                Importe_Haber_Contabilidad(Num_Fila) = 0
                Importe_Debe_Contabilidad(Num_Fila) = db.KField(6, 0)
            End If

            Diario_Contable(Num_Fila) = db.KField(1, 0)
            Contra_CC_Contable(Num_Fila) = db.KField(4, 0)
            Concepto_Contable(Num_Fila) = db.KField(3, 0)

            Num_Fila += 1
            db.MoveNext(True)
        Loop
        db.CloseDB()

        ' Builds a file name from characters 1-3 and 9-10 of the account plus the GetComun value
        ' for the company.
        Archivo_Union = Mid(Cuentas, 1, 3) & Mid(Cuentas, 9, 2) & GetComun(m.Empresa, Me.DatosDir) & ".Q43"

        Dim fs As System.IO.FileStream
        Dim s As System.IO.StreamReader
        Dim Reg_Cabecera As String

        ' Reads only the first record to get the bank account (characters 3-20) and the record
        ' type, then closes the file before the full pass.
        fs = New System.IO.FileStream(Archivo_Completo, IO.FileMode.Open, IO.FileAccess.Read)
        s = New System.IO.StreamReader(fs)
        Reg_Cabecera = s.ReadLine
        Cuenta_Bancaria = Mid(Reg_Cabecera, 3, 18)
        Tipo_Reg = Left(Reg_Cabecera, 2)
        st = Left(s.ReadLine, 2)  'verificar segundo registro
        fs.Close()
        s.Close()

        ' Accepts the file only if its first record type is "11" or "22". Anything else is treated
        ' as a wrong format.
        If Tipo_Reg <> "11" And Tipo_Reg <> "22" Then
            If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
            Return "ERROR Formato de Archivo Q43 Incorrecto"
        End If

        If NO_Actualiza = "1" Then
            If IO.File.Exists(UpLoadDir & Archivo_Union) Then
                Txt_Archivo_Union = UpLoadDir & Archivo
                Ruta_Archivo_Union = UpLoadDir & Archivo_Union
                If Not IO.File.Exists(Ruta_Archivo_Union) Then
                    System.IO.File.Copy(Txt_Archivo_Union, Ruta_Archivo_Union)
                    Archivo = Archivo_Union
                    If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
                Else
                    fs = New System.IO.FileStream(UpLoadDir & Archivo_Union, IO.FileMode.Open)
                    s = New System.IO.StreamReader(fs)
                    Contra_Cuenta_Bancaria = Mid(s.ReadLine, 3, 18)
                    fs.Close()
                    s.Close()
                    If Cuenta_Bancaria = Contra_Cuenta_Bancaria Then
                        Unir_Q43(UpLoadDir & Archivo_Union, UpLoadDir & Archivo)
                        Kill(UpLoadDir & Archivo)
                        Archivo = Archivo_Union
                    Else
                        If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
                        Return "ERROR Archivo Incorrecto. " & vbCr & "Cuenta Bancaria: " & Cuenta_Bancaria & "." _
                        & vbCr & "Contra Cuenta Bancaria: " & Contra_Cuenta_Bancaria
                    End If
                End If
            Else
                System.IO.File.Copy(UpLoadDir & Archivo, UpLoadDir & Archivo_Union)
                Kill(UpLoadDir & Archivo)
                Archivo = Archivo_Union
            End If
        End If

        ' These totals are class fields that survive between calls, so they must be reset before
        ' every read.
        Total_Debe_Bancos = 0
        Total_Haber_Bancos = 0
        Contador = 1
        Cont = 1
        Pasa = False
        Contador_Q43 = 0
        Dim Sa_Cu_Ba As Double = 0
        Dim Sa_Cu_Co As Double = 0
        Tot_Db_Bancos = 0
        Tot_Hb_Bancos = 0
        fs = New System.IO.FileStream(Archivo_Completo, IO.FileMode.Open)
        s = New System.IO.StreamReader(fs)
        Try
        Me.Itm = s.ReadLine()
Lectura_Q43:
        ' In Visual Basic a string compared with Nothing is also equal to "", so the read stops at
        ' end of file and also at the first blank line.
        If Itm = Nothing Then
            GoTo Continuacion
        End If

        ' Only the first line is read as the header, and only when it starts with "11". Otherwise
        ' the opening balance keeps whatever value the field already holds.
        If Contador = 1 Then 'primer registro
            If Left(Itm, 2) = "11" Then
                ' Characters 34-45 are the integer part and 46-47 the decimals, joined with a
                ' comma, so CDbl expects a culture whose decimal separator is the comma. For
                ' example, "000000012345" and "67" give 12345.67. A "1" at character 33 makes the
                ' balance negative.
                Saldo_Inicial_Bancos = CDbl(Format(CDbl(Mid(Itm, 34, 12) & "," & Mid(Itm, 46, 2)), "##,##0.00"))
                If Mid(Itm, 33, 1) = "1" Then Saldo_Inicial_Bancos = -Saldo_Inicial_Bancos
                ' Characters 21-26 and 27-32 are read as two-digit year, month and day, then
                ' rearranged to day/month/year.
                Fecha_Inicial_Bancos = Mid(Itm, 25, 2) & "/" & Mid(Itm, 23, 2) & "/" & Mid(Itm, 21, 2)
                Fecha_Final_Bancos = Mid(Itm, 31, 2) & "/" & Mid(Itm, 29, 2) & "/" & Mid(Itm, 27, 2)
                If Dfecha <> Fecha_Inicial_Bancos Or Hfecha <> Fecha_Final_Bancos Then
                    'se deja para nuevos desarrollos
                Else
                    'ok
                End If
            End If
        End If

        If Left(Itm, 2) = "22" Then
            ' The operation date at characters 11-16 uses the same year-month-day layout. Format
            ' "d" turns it into the culture's short date so CDate can compare it with Dfecha and
            ' Hfecha.
            Fecha_Operacion_Bancos = Format(CDate(Mid(Itm, 15, 2) & "/" & Mid(Itm, 13, 2) & "/" & Mid(Itm, 11, 2)), "d")
            ' Movements before the range only adjust the opening balance. With a header balance of
            ' 1000 and a charge of 100 before Dfecha, the opening shown is 1000 - 100 = 900.
            If CDate(Fecha_Operacion_Bancos) < CDate(Dfecha) Then
                If Mid(Itm, 28, 1) = "1" Then
                    Tot_Db_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                Else
                    Tot_Hb_Bancos += CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                End If
            End If
            ' Every movement up to Hfecha updates the running closing balance, and the last
            ' assignment wins. With an opening of 1000, a charge of 200 and a credit of 50, the
            ' result is 1000 - 200 + 50 = 850.
            If CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                If Mid(Itm, 28, 1) = "1" Then
                    Sa_Cu_Co = Sa_Cu_Co + CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                Else
                    Sa_Cu_Ba = Sa_Cu_Ba + CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                End If
                Saldo_Final_Bancos = Saldo_Inicial_Bancos - Sa_Cu_Co + Sa_Cu_Ba
            End If
            ' Only movements inside the range become rows. q43_Sw remembers whether the last
            ' movement was kept, so the complement lines that follow it can attach to it.
            If CDate(Fecha_Operacion_Bancos) >= CDate(Dfecha) And CDate(Fecha_Operacion_Bancos) <= CDate(Hfecha) Then
                q43_Sw = True
                Contador_Q43 += 1

                ' The arrays grow by one per kept movement so that index Contador_Q43 always
                ' exists.
                ReDim Preserve Importe_Debe_Q43(Contador_Q43)
                ReDim Preserve Importe_Haber_Q43(Contador_Q43)
                ReDim Preserve Fecha_Operacion_Q43(Contador_Q43)
                ReDim Preserve Descripcion_Q43(Contador_Q43)
                ReDim Preserve Match_Q43(Contador_Q43)
                ReDim Preserve Procesado_Q43(Contador_Q43)



                If Mid(Itm, 28, 1) = "1" Then
                    ' A "1" at character 28 marks a charge. It is stored as a negative amount (the
                    ' "-" string converts back to a Double), so it can equal a negative ledger
                    ' Haber amount when matching.
                    Importe_Debe_Bancos = "-" & Format(CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)), "##,##0.00")
                    Importe_Haber_Bancos = 0
                    Total_Debe_Bancos = Total_Debe_Bancos + CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                Else
                    Importe_Haber_Bancos = Format(CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2)), "##,##0.00")
                    Total_Haber_Bancos = Total_Haber_Bancos + CDbl(Mid(Itm, 29, 12) & "," & Mid(Itm, 41, 2))
                    Importe_Debe_Bancos = 0
                End If
                Fecha_Operacion_Q43(Contador_Q43) = Fecha_Operacion_Bancos
                Importe_Debe_Q43(Contador_Q43) = Importe_Debe_Bancos
                Importe_Haber_Q43(Contador_Q43) = Importe_Haber_Bancos
                Procesado_Q43(Contador_Q43) = False
                ' The description is characters 53-64 and 65-80, each trimmed and joined by a
                ' space. CleanUp turns control characters into spaces.
                Descripcion_Q43(Contador_Q43) = CleanUp(Trim(Mid(Itm, 53, 12)) & " " & Trim(Mid(Itm, 65, 16)))
            Else
                q43_Sw = False
            End If
        End If
        If Left(Itm, 2) = "23" And q43_Sw = True Then 'si se encuenta dentro del range de fechas grabo en la tabla transitoria
            ' Complement text is appended to the last kept movement with no separator. It is
            ' ignored when the preceding movement fell outside the range.
            Descripcion_Q43(Contador_Q43) = Descripcion_Q43(Contador_Q43) & CleanUp(Trim(Mid(Itm, 5, 38)) & " " & Trim(Mid(Itm, 43, 38)))
        End If
        Itm = s.ReadLine
        Contador += 1
        GoTo Lectura_Q43
Continuacion:
        Finally
        fs.Close()
        s.Close()
        End Try
        ' Removes any leftover copy of the upload. The data just read stays in Q43Dir.
        If NO_Actualiza = "0" Then
            If IO.File.Exists(UpLoadDir & Archivo) Then Kill(UpLoadDir & Archivo)
        End If

        Select Case OpcDat1 'Considerar Nuevos Informes en el futuro.........
            ' Full report. Each bank row shows date, description, charge and credit, then either
            ' its matched ledger row or nothing. Unmatched ledger rows follow, then the difference
            ' totals and the closing balances.
            Case 1
                Salida.Append("*" & vbTab & "CC: " & Cuenta_Bancaria & vbTab & vbTab & vbTab & _
                vbTab & vbTab & vbTab & "Cuenta: " & Cuentas & " " & GetTituloCuenta(Cuentas) & vbCr)
                Salida.Append(vbTab)
                Salida.Append("Saldo Inicial Banco..." & vbTab)
                ' A positive value gets one extra leading tab, so positives and non-positives fall
                ' in adjacent columns. The trailing tabs (3 or 4) keep every row the same width.
                If Saldo_Inicial_Bancos > 0 Then        '13-10-2009
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos) & vbTab)
                    For I As Integer = 1 To 3
                        Salida.Append(vbTab)
                    Next
                Else
                    Salida.Append(CStr(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos) & vbTab)
                    For I As Integer = 1 To 4
                        Salida.Append(vbTab)
                    Next
                End If
                Salida.Append(" Saldo Inicial Contabilidad..." & vbTab)
                ' Ledger balance before Dfecha; the negative branch below shifts it one column to
                ' the right.
                Tot_Cont = Saldo_Contabilidad("INICIAL", Me.DatosDir)
                If Tot_Cont < 0 Then
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Tot_Cont))
                Else
                    Salida.Append(CStr(Tot_Cont) & vbTab)
                End If

                Salida.Append(vbCr)
                Salida.Append("_" & vbCr)

                For num_pos_bancos = 1 To Contador_Q43

                    Salida.Append(Fecha_Operacion_Q43(num_pos_bancos) & vbTab)
                    Salida.Append(Descripcion_Q43(num_pos_bancos) & vbTab)
                    Salida.Append(CStr(Importe_Debe_Q43(num_pos_bancos)) & vbTab)
                    Salida.Append(CStr(Importe_Haber_Q43(num_pos_bancos)) & vbTab)
                    Match_Q43(num_pos_bancos) = False
                    ' Greedy one-to-one matching: the first unused ledger row with the mirrored
                    ' amount is taken, then marked used. With bank charges -50 and -50 and ledger
                    ' Haber amounts -50, 20 and -50, the first charge takes ledger row 1 and the
                    ' second takes row 3. The Coincidentes count shows how many rows share that
                    ' amount.
                    For num_pos_contabilidad = 1 To Contador_Contab

                        If Importe_Debe_Q43(num_pos_bancos) = Importe_Haber_Contabilidad(num_pos_contabilidad) And Importe_Debe_Q43(num_pos_bancos) <> 0 Then
                            If Proc_Contable(num_pos_contabilidad) = False Then
                                Salida.Append(Coincidentes("DEBE", Importe_Debe_Q43(num_pos_bancos)) & vbTab)
                                Salida.Append(Diario_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(Concepto_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(Contra_CC_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(" " & vbTab)
                                Salida.Append(Importe_Haber_Contabilidad(num_pos_contabilidad))
                                Proc_Contable(num_pos_contabilidad) = True
                                Match_Q43(num_pos_bancos) = True
                                Importe_Haber_Contabilidad_Dif_Cero = True
                                Exit For
                            End If
                        End If

                        If Importe_Haber_Q43(num_pos_bancos) = Importe_Debe_Contabilidad(num_pos_contabilidad) And Importe_Haber_Q43(num_pos_bancos) <> 0 Then
                            If Proc_Contable(num_pos_contabilidad) = False Then
                                Salida.Append(Coincidentes("HABER", Importe_Haber_Q43(num_pos_bancos)) & vbTab)
                                Salida.Append(Diario_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(Concepto_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(Contra_CC_Contable(num_pos_contabilidad) & vbTab)
                                Salida.Append(Importe_Debe_Contabilidad(num_pos_contabilidad) & vbTab)
                                Salida.Append(" ")
                                Proc_Contable(num_pos_contabilidad) = True
                                Match_Q43(num_pos_bancos) = True
                                Importe_Haber_Contabilidad_Dif_Cero = True
                                Exit For
                            End If
                        End If

                    Next

                    Salida.Append(vbCr)
                Next

                ' Ledger rows left without a bank match are listed under five empty columns. Their
                ' positive and negative amounts are summed separately.
                For num_pos_contabilidad = 1 To Contador_Contab
                    If Proc_Contable(num_pos_contabilidad) = False Then
                        For I As Integer = 1 To 5
                            Salida.Append(" " & vbTab)
                        Next
                        Salida.Append(Diario_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(Concepto_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(Contra_CC_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(Importe_Debe_Contabilidad(num_pos_contabilidad) & vbTab)
                        Salida.Append(Importe_Haber_Contabilidad(num_pos_contabilidad))
                        Salida.Append(vbCr)
                        Tot_Mas_Conta += Importe_Debe_Contabilidad(num_pos_contabilidad)
                        Tot_Menos_Conta += Importe_Haber_Contabilidad(num_pos_contabilidad)
                    End If
                Next

                ' The differences block appears only when some ledger row is unmatched or at least
                ' one pair was matched.
                If Tot_Mas_Conta <> 0 Or Tot_Menos_Conta <> 0 Or Importe_Haber_Contabilidad_Dif_Cero = True Then

                    Salida.Append(vbCr)
                    Salida.Append(vbTab)

                    If Importe_Haber_Contabilidad_Dif_Cero = True Then
                        Salida.Append("Diferencias Banco..." & vbTab)
                    Else
                        Salida.Append(vbTab)
                    End If

                    ' Unmatched bank charges, which are negative, are summed into Tot_Dif_Banco,
                    ' and unmatched credits into Tot_Dif_Conta.
                    For num_pos_bancos = 1 To Contador_Q43
                        If Match_Q43(num_pos_bancos) = False Then
                            Tot_Dif_Banco += Importe_Debe_Q43(num_pos_bancos)
                            Tot_Dif_Conta += Importe_Haber_Q43(num_pos_bancos)
                        End If

                    Next

                    Salida.Append(CStr(Tot_Dif_Banco) & vbTab)
                    Salida.Append(CStr(Tot_Dif_Conta) & vbTab)

                    Salida.Append(vbTab)
                    Salida.Append(vbTab)
                    Salida.Append(vbTab)

                    If Tot_Mas_Conta <> 0 Or Tot_Menos_Conta <> 0 Then
                        Salida.Append("Diferencias Cuenta Contable..." & vbTab)
                    Else
                        Salida.Append(vbTab)
                    End If

                    Salida.Append(CStr(Tot_Mas_Conta) & vbTab)
                    Salida.Append(Tot_Menos_Conta)

                    Salida.Append(vbCr)
                End If


                Salida.Append(vbTab)
                Salida.Append("Saldo Diferencias Banco..." & vbTab)
                If Tot_Dif_Banco + Tot_Dif_Conta > 0 Then
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Tot_Dif_Banco + Tot_Dif_Conta) & vbTab)
                    For I As Integer = 1 To 3
                        Salida.Append(vbTab)
                    Next
                Else
                    Salida.Append(CStr(Tot_Dif_Banco + Tot_Dif_Conta) & vbTab)
                    For I As Integer = 1 To 4
                        Salida.Append(vbTab)
                    Next
                End If
                Salida.Append("Saldo Diferencias Cuenta Contable..." & vbTab)
                ' Net of the unmatched ledger rows, for example 80 + (-30) = 50.
                Tot_Acum = Tot_Mas_Conta + Tot_Menos_Conta

                If Tot_Acum < 0 Then
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Tot_Acum))
                Else
                    Salida.Append(CStr(Tot_Acum) & vbTab)
                End If
                Salida.Append(vbCr)
                Salida.Append("_" & vbCr)

                Salida.Append(vbTab)
                Salida.Append("Saldo Final Banco..." & vbTab)
                If Saldo_Final_Bancos > 0 Then        '13-10-2009
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                    For I As Integer = 1 To 3
                        Salida.Append(vbTab)
                    Next
                Else
                    Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                    For I As Integer = 1 To 4
                        Salida.Append(vbTab)
                    Next
                End If
                Salida.Append("Saldo Final Contabilidad..." & vbTab)
                Tot_Acum = Saldo_Contabilidad("FINAL", Me.DatosDir)
                If Tot_Acum < 0 Then
                    Salida.Append(vbTab)
                    Salida.Append(CStr(Tot_Acum))
                Else
                    Salida.Append(CStr(Tot_Acum) & vbTab)
                End If
                Salida.Append(vbCr)
            ' Same matching as report 1, but done silently first. Only the unmatched bank and
            ' ledger rows are then printed, followed by the balances that should agree once the
            ' differences are applied.
            Case 2
                Tot_Mas_Conta = 0
                Tot_Menos_Conta = 0
                Tot_Dif_Banco = 0
                Tot_Dif_Conta = 0
                For num_pos_bancos = 1 To Contador_Q43
                    Match_Q43(num_pos_bancos) = False
                    For num_pos_contabilidad = 1 To Contador_Contab
                        If Importe_Debe_Q43(num_pos_bancos) = Importe_Haber_Contabilidad(num_pos_contabilidad) And Importe_Debe_Q43(num_pos_bancos) <> 0 Then
                            If Proc_Contable(num_pos_contabilidad) = False Then
                                Proc_Contable(num_pos_contabilidad) = True
                                Match_Q43(num_pos_bancos) = True
                                Importe_Haber_Contabilidad_Dif_Cero = True
                                Exit For
                            End If
                        End If
                        If Importe_Haber_Q43(num_pos_bancos) = Importe_Debe_Contabilidad(num_pos_contabilidad) And Importe_Haber_Q43(num_pos_bancos) <> 0 Then
                            If Proc_Contable(num_pos_contabilidad) = False Then
                                Proc_Contable(num_pos_contabilidad) = True
                                Match_Q43(num_pos_bancos) = True
                                Importe_Haber_Contabilidad_Dif_Cero = True
                                Exit For
                            End If
                        End If
                    Next
                Next
                Salida.Append("*" & vbTab & "CC: " & Cuenta_Bancaria & vbTab & vbTab & vbTab & _
                vbTab & vbTab & vbTab & "Cuenta: " & Cuentas & " " & GetTituloCuenta(Cuentas) & vbCr)
                Salida.Append("_" & vbCr)
                For num_pos_bancos = 1 To Contador_Q43
                    If Match_Q43(num_pos_bancos) = False Then
                        Salida.Append(Fecha_Operacion_Q43(num_pos_bancos) & vbTab)
                        Salida.Append(Descripcion_Q43(num_pos_bancos) & vbTab)
                        Salida.Append(CStr(Importe_Debe_Q43(num_pos_bancos)) & vbTab)
                        Salida.Append(CStr(Importe_Haber_Q43(num_pos_bancos)) & vbTab)
                        If Importe_Debe_Q43(num_pos_bancos) <> 0 Then
                            Salida.Append(Coincidentes("DEBE", Importe_Debe_Q43(num_pos_bancos)) & vbTab)
                        Else
                            Salida.Append(Coincidentes("HABER", Importe_Haber_Q43(num_pos_bancos)) & vbTab)
                        End If
                        Salida.Append(vbCr)
                        Tot_Dif_Banco += Importe_Debe_Q43(num_pos_bancos)
                        Tot_Dif_Conta += Importe_Haber_Q43(num_pos_bancos)
                    End If
                Next
                For num_pos_contabilidad = 1 To Contador_Contab
                    If Proc_Contable(num_pos_contabilidad) = False Then
                        For I As Integer = 1 To 4
                            Salida.Append(vbTab)
                        Next
                        If Importe_Debe_Contabilidad(num_pos_contabilidad) <> 0 Then
                            Salida.Append(Coincidentes("DEBE", Importe_Debe_Contabilidad(num_pos_contabilidad)) & vbTab)
                        Else
                            Salida.Append(Coincidentes("HABER", Importe_Haber_Contabilidad(num_pos_contabilidad)) & vbTab)
                        End If
                        Salida.Append(Diario_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(Concepto_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(Contra_CC_Contable(num_pos_contabilidad) & vbTab)
                        Salida.Append(CStr(Importe_Debe_Contabilidad(num_pos_contabilidad)) & vbTab)
                        Salida.Append(Importe_Haber_Contabilidad(num_pos_contabilidad))
                        Tot_Mas_Conta += Importe_Debe_Contabilidad(num_pos_contabilidad)
                        Tot_Menos_Conta += Importe_Haber_Contabilidad(num_pos_contabilidad)
                        Salida.Append(vbCr)
                    End If
                Next
                If Tot_Mas_Conta <> 0 Or Tot_Menos_Conta <> 0 Or Importe_Haber_Contabilidad_Dif_Cero = True Then
                    For I As Integer = 1 To 9
                        Salida.Append(vbTab)
                    Next
                    Salida.Append(vbCr)
                    Salida.Append(vbTab)
                    If Importe_Haber_Contabilidad_Dif_Cero = True Then
                        Salida.Append("Diferencias Banco..." & vbTab)
                    Else
                        Salida.Append(vbTab)
                    End If
                    Salida.Append(CStr(Tot_Dif_Banco) & vbTab)
                    Salida.Append(CStr(Tot_Dif_Conta) & vbTab)
                    For I As Integer = 1 To 3
                        Salida.Append(vbTab)
                    Next
                    If Tot_Mas_Conta <> 0 Or Tot_Menos_Conta <> 0 Then
                        Salida.Append("Diferencias Cuenta Contable..." & vbTab)
                    Else
                        Salida.Append(vbTab)
                    End If
                    Salida.Append(CStr(Tot_Mas_Conta) & vbTab)
                    Salida.Append(Tot_Menos_Conta)
                    Salida.Append(vbCr)
                    Salida.Append(vbTab)
                    Salida.Append("Saldo Diferencias Banco..." & vbTab)

                    If Tot_Dif_Banco + Tot_Dif_Conta > 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Tot_Dif_Banco + Tot_Dif_Conta) & vbTab)
                        For I As Integer = 1 To 3
                            Salida.Append(vbTab)
                        Next
                    Else
                        Salida.Append(CStr(Tot_Dif_Banco + Tot_Dif_Conta) & vbTab)
                        For I As Integer = 1 To 4
                            Salida.Append(vbTab)
                        Next
                    End If

                    Salida.Append("Saldo Diferencias Cuenta Contable..." & vbTab)
                    Tot_Acum = Tot_Mas_Conta + Tot_Menos_Conta

                    If Tot_Acum < 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Tot_Acum))
                    Else
                        Salida.Append(CStr(Tot_Acum) & vbTab)
                    End If
                    Salida.Append(vbCr)
                    Salida.Append("_" & vbCr)
                    Salida.Append(vbTab)
                    Salida.Append("Saldo Final Banco..." & vbTab)

                    If Saldo_Final_Bancos > 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                        For I As Integer = 1 To 3
                            Salida.Append(vbTab)
                        Next
                    Else
                        Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                        For I As Integer = 1 To 4
                            Salida.Append(vbTab)
                        Next
                    End If

                    Salida.Append("Saldo Final Contabilidad..." & vbTab)
                    Ultimo_Saldo_Contable = Saldo_Contabilidad("FINAL", Me.DatosDir)

                    If Ultimo_Saldo_Contable < 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Ultimo_Saldo_Contable))
                    Else
                        Salida.Append(CStr(Ultimo_Saldo_Contable) & vbTab)
                    End If
                    Salida.Append(vbCr)
                    Salida.Append("_" & vbCr)
                    Salida.Append(vbTab)
                    Salida.Append("Cuadre Banco..." & vbTab)
                    ' Bank closing balance plus the net unmatched ledger amount. With a bank
                    ' balance of 850 and unmatched ledger rows netting 50, this gives 900.
                    Saldo_Final_Bancos = Saldo_Final_Bancos + Tot_Acum

                    If Saldo_Final_Bancos > 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                        For I As Integer = 1 To 3
                            Salida.Append(vbTab)
                        Next
                    Else
                        Salida.Append(CStr(Saldo_Final_Bancos) & vbTab)
                        For I As Integer = 1 To 4
                            Salida.Append(vbTab)
                        Next
                    End If

                    Salida.Append("Cuadre Contabilidad..." & vbTab)
                    ' Ledger closing balance plus the net unmatched bank amounts. When everything
                    ' is accounted for, this equals the bank figure above.
                    Tot_Acum = Ultimo_Saldo_Contable + (Tot_Dif_Banco + Tot_Dif_Conta)

                    If Tot_Acum < 0 Then
                        Salida.Append(vbTab)
                        Salida.Append(CStr(Tot_Acum))
                    Else
                        Salida.Append(CStr(Tot_Acum) & vbTab)
                    End If
                    Salida.Append(vbCr)
                End If
            ' Groups equal amounts on each side and counts them, then lists every amount whose
            ' count differs between the bank and the ledger.
            Case 3
                'Nuevo Informe
                Dim Suma_Debe_Contabilidad() As Integer
                Dim Suma_Haber_Contabilidad() As Integer
                Dim Suma_Importe_Debe_Contabilidad() As Double
                Dim Suma_Importe_Haber_Contabilidad() As Double
                Dim Suma_Debe_Q43() As Integer
                Dim Suma_Haber_Q43() As Integer
                Dim Suma_Importe_Debe_Q43() As Double
                Dim Suma_Importe_Haber_Q43() As Double
                ReDim Suma_Debe_Contabilidad(Contador_Contab)
                ReDim Suma_Haber_Contabilidad(Contador_Contab)
                ReDim Suma_Importe_Debe_Contabilidad(Contador_Contab)
                ReDim Suma_Importe_Haber_Contabilidad(Contador_Contab)
                ReDim Suma_Debe_Q43(Contador_Q43)
                ReDim Suma_Haber_Q43(Contador_Q43)
                ReDim Suma_Importe_Debe_Q43(Contador_Q43)
                ReDim Suma_Importe_Haber_Q43(Contador_Q43)
                ' The first unprocessed row of each amount collects the count of all rows with
                ' that amount and marks them processed, so later rows of the group count 0. For
                ' example, charges -50, -50 and -20 give counts 2, 0 and 1.
                For num_pos_bancos = 1 To Contador_Q43
                    Suma_Debe_Q43(num_pos_bancos) = 0
                    Suma_Haber_Q43(num_pos_bancos) = 0
                    For num_Q43 = 1 To Contador_Q43
                        'comparacion del importe de abono con los importes de debe
                        If Importe_Debe_Q43(num_pos_bancos) <> 0 And Procesado_Q43(num_Q43) = False Then
                            If Importe_Debe_Q43(num_pos_bancos) = Importe_Debe_Q43(num_Q43) Then
                                Suma_Debe_Q43(num_pos_bancos) += 1
                                Suma_Importe_Debe_Q43(num_pos_bancos) = Importe_Debe_Q43(num_pos_bancos)
                                Procesado_Q43(num_Q43) = True
                            End If
                        End If
                        'comparacion de los debes del q43 con los abonos
                        If Importe_Haber_Q43(num_pos_bancos) <> 0 And Procesado_Q43(num_Q43) = False Then
                            If Importe_Haber_Q43(num_pos_bancos) = Importe_Haber_Q43(num_Q43) Then
                                Suma_Haber_Q43(num_pos_bancos) += 1
                                Suma_Importe_Haber_Q43(num_pos_bancos) = Importe_Haber_Q43(num_pos_bancos)
                                Procesado_Q43(num_Q43) = True
                            End If
                        End If
                    Next
                    Procesado_Q43(num_pos_bancos) = True
                Next
                ' Same grouping for the ledger, using Proc_Contable, which is still all False here
                ' because reports 1 and 2 did not run.
                For num_pos_contabilidad = 1 To Contador_Contab
                    Suma_Debe_Contabilidad(num_pos_contabilidad) = 0
                    Suma_Haber_Contabilidad(num_pos_contabilidad) = 0
                    For num_contabilidad = 1 To Contador_Contab
                        If Importe_Debe_Contabilidad(num_pos_contabilidad) <> 0 And Proc_Contable(num_contabilidad) = False Then
                            If Importe_Debe_Contabilidad(num_pos_contabilidad) = Importe_Debe_Contabilidad(num_contabilidad) Then
                                Suma_Debe_Contabilidad(num_pos_contabilidad) += 1
                                Suma_Importe_Debe_Contabilidad(num_pos_contabilidad) = Importe_Debe_Contabilidad(num_pos_contabilidad)
                                Proc_Contable(num_contabilidad) = True
                            End If
                        End If
                        If Importe_Haber_Contabilidad(num_pos_contabilidad) <> 0 And Proc_Contable(num_contabilidad) = False Then
                            If Importe_Haber_Contabilidad(num_pos_contabilidad) = Importe_Haber_Contabilidad(num_contabilidad) Then
                                Suma_Haber_Contabilidad(num_pos_contabilidad) += 1
                                Suma_Importe_Haber_Contabilidad(num_pos_contabilidad) = Importe_Haber_Contabilidad(num_pos_contabilidad)
                                Proc_Contable(num_contabilidad) = True
                            End If
                        End If
                    Next
                    Proc_Contable(num_pos_contabilidad) = True
                Next

                Salida.Append("*" & vbTab & "CC: " & Cuenta_Bancaria & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & _
                "Cuenta: " & Cuentas & " " & GetTituloCuenta(Cuentas) & vbCr)
                Salida.Append("_" & vbCr)

                ' A bank charge group is printed when a ledger Haber group has the same amount but
                ' a different count. All bank rows and all ledger rows of that amount are then
                ' printed. For example, two bank charges of -50 against one ledger Haber of -50
                ' prints three rows; equal counts print nothing.
                For num_pos_bancos = 1 To Contador_Q43
                    If Suma_Debe_Q43(num_pos_bancos) > 0 Then
                        For num_pos_contabilidad = 1 To Contador_Contab
                            If Suma_Importe_Debe_Q43(num_pos_bancos) = Suma_Importe_Haber_Contabilidad(num_pos_contabilidad) And _
                                Suma_Debe_Q43(num_pos_bancos) <> Suma_Haber_Contabilidad(num_pos_contabilidad) Then
                                For I As Integer = 1 To Contador_Q43
                                    If Suma_Importe_Debe_Q43(num_pos_bancos) = Importe_Debe_Q43(I) Then
                                        Salida.Append(Fecha_Operacion_Q43(I) & vbTab)
                                        Salida.Append(Descripcion_Q43(I) & vbTab)
                                        Salida.Append(CStr(Importe_Debe_Q43(I)) & vbTab)
                                        For contador_clm = 1 To 6
                                            Salida.Append(" " & vbTab)
                                        Next
                                        Salida.Append(vbCr)
                                    End If
                                Next
                                For I As Integer = 1 To Contador_Contab
                                    If Suma_Importe_Debe_Q43(num_pos_bancos) = Importe_Haber_Contabilidad(I) Then
                                        For contador_clm = 1 To 5
                                            Salida.Append(" " & vbTab)
                                        Next
                                        Salida.Append(Diario_Contable(I) & vbTab)
                                        Salida.Append(Concepto_Contable(I) & vbTab)
                                        Salida.Append(Contra_CC_Contable(I) & vbTab)
                                        Salida.Append(" " & vbTab)
                                        Salida.Append(Importe_Haber_Contabilidad(I))
                                        Salida.Append(vbCr)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next

                ' Mirror of the previous loop, for bank credits against ledger Debe groups.
                For num_pos_bancos = 1 To Contador_Q43
                    If Suma_Haber_Q43(num_pos_bancos) > 0 Then
                        For num_pos_contabilidad = 1 To Contador_Contab
                            If Suma_Importe_Haber_Q43(num_pos_bancos) = Suma_Importe_Debe_Contabilidad(num_pos_contabilidad) And _
                                Suma_Haber_Q43(num_pos_bancos) <> Suma_Debe_Contabilidad(num_pos_contabilidad) Then
                                For I As Integer = 1 To Contador_Q43
                                    If Suma_Importe_Haber_Q43(num_pos_bancos) = Importe_Haber_Q43(I) Then
                                        Salida.Append(Fecha_Operacion_Q43(I) & vbTab)
                                        Salida.Append(Descripcion_Q43(I) & vbTab)
                                        Salida.Append(" " & vbTab)
                                        Salida.Append(CStr(Importe_Haber_Q43(I)) & vbTab)
                                        For contador_clm = 1 To 5
                                            Salida.Append(" " & vbTab)
                                        Next
                                        Salida.Append(vbCr)
                                    End If
                                Next
                                For I As Integer = 1 To Contador_Contab
                                    If Suma_Importe_Haber_Q43(num_pos_bancos) = Importe_Debe_Contabilidad(I) Then
                                        For contador_clm = 1 To 5
                                            Salida.Append(" " & vbTab)
                                        Next
                                        Salida.Append(Diario_Contable(I) & vbTab)
                                        Salida.Append(Concepto_Contable(I) & vbTab)
                                        Salida.Append(Contra_CC_Contable(I) & vbTab)
                                        Salida.Append(Importe_Debe_Contabilidad(I) & vbTab)
                                        Salida.Append(vbCr)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next

            ' Lists the bank file on its own, with no ledger comparison. Each row carries a
            ' running balance.
            Case 4 'Datos del Fichero
                Salida.Append("_CC: " & Cuenta_Bancaria & "  Archivo: " & Archivo & vbCr)
                Salida.Append(Dfecha & vbTab)
                Salida.Append("Saldo Apertura..." & vbTab)
                Salida.Append(vbTab)
                Salida.Append(vbTab)
                Salida.Append(CStr(Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos) & vbCr)
                Dim Tot_Debe_Haber As Double = Saldo_Inicial_Bancos - Tot_Db_Bancos + Tot_Hb_Bancos
                For num_pos_bancos = 1 To Contador_Q43
                    Salida.Append(Fecha_Operacion_Q43(num_pos_bancos) & vbTab)
                    Salida.Append(Descripcion_Q43(num_pos_bancos) & vbTab)
                    Salida.Append(CStr(Importe_Debe_Q43(num_pos_bancos)) & vbTab)
                    Salida.Append(CStr(Importe_Haber_Q43(num_pos_bancos)) & vbTab)
                    ' Charges are negative and credits positive, so adding both keeps the balance.
                    ' From an opening of 900, a -50 charge gives 850 and a later 20 credit gives
                    ' 870.
                    Tot_Debe_Haber = Tot_Debe_Haber + Importe_Debe_Q43(num_pos_bancos) + Importe_Haber_Q43(num_pos_bancos)
                    Salida.Append(CStr(Tot_Debe_Haber) & vbCr)
                Next
        End Select

        ' Report 4 is formatted by NSMenus.Present with its own titles and column formats. The
        ' other reports return the raw tab-separated text.
        If OpcDat1 = 4 Then
            Return NSMenus.Present("Datos del Archivo Q43", m.Empresa,
                                   CStr(mPar & Date.Today.ToShortDateString), _
                    "Fecha,Descripción,Cargos,Abonos,Saldo", _
                    Salida.ToString, "0,0,3,3,3", Me.ConfigDir, Me.User, "4", "00")
        Else
            Return Salida.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns the text unchanged unless it contains a character below code 32. In that case every
    ''' character at or below 32 becomes a space, so a tab between "AB" and "C" gives "AB C".
    ''' </summary>
    Public Function CleanUp(ByVal Des As String) As String
        Dim Co As Integer
        Dim CrLf As Boolean
        For I As Integer = 1 To Len(Des)
            Co = Asc(Mid(Des, I, 1))
            If Co < 32 Then
                CrLf = True
                Exit For
            End If
        Next
        If CrLf Then
            Dim Resultado As New System.Text.StringBuilder
            For I As Integer = 1 To Len(Des)
                Co = Asc(Mid(Des, I, 1))
                If Co > 32 Then
                    Resultado.Append(Mid(Des, I, 1))
                Else
                    Resultado.Append(" ")
                End If
            Next
            Return Resultado.ToString
        End If
        Return Des
    End Function

    ''' <summary>
    ''' Returns the larger of two counts: rows on one side with the given amount, and rows on the
    ''' other side with the mirrored amount. For "DEBE" it counts bank charges equal to the amount
    ''' and ledger Haber rows equal to it; other Tipo values use bank credits and ledger Debe. It
    ''' reads the arrays filled by Concilia.
    ''' </summary>
    Public Function Coincidentes(ByVal Tipo As String, ByVal Monto_Importe As Double) As Integer
        Dim A As Integer = 0
        Dim Cont_Deb_Q43 As Integer = 0
        Dim Cont_Hab_Q43 As Integer = 0
        Dim Cont_Deb_Contb As Integer = 0
        Dim Cont_Hab_Contb As Integer = 0

        If Tipo = "DEBE" Then
            For num_pos_bancos = 1 To Contador_Q43
                If Importe_Debe_Q43(num_pos_bancos) = Monto_Importe Then Cont_Deb_Q43 += 1
            Next
            For num_pos_contabilidad = 1 To Contador_Contab
                If Importe_Haber_Contabilidad(num_pos_contabilidad) = Monto_Importe Then Cont_Deb_Contb += 1
            Next
            If Cont_Deb_Contb > Cont_Deb_Q43 Then
                A = Cont_Deb_Contb
            Else
                A = Cont_Deb_Q43
            End If
        Else
            For num_pos_bancos = 1 To Contador_Q43
                If Importe_Haber_Q43(num_pos_bancos) = Monto_Importe Then Cont_Hab_Q43 += 1
            Next
            For num_pos_contabilidad = 1 To Contador_Contab
                If Importe_Debe_Contabilidad(num_pos_contabilidad) = Monto_Importe Then Cont_Hab_Contb += 1
            Next
            If Cont_Hab_Contb > Cont_Hab_Q43 Then
                A = Cont_Hab_Contb
            Else
                A = Cont_Hab_Q43
            End If
        End If


        Return A
    End Function

    ''' <summary>
    ''' Looks the account up in PLANC for the company in Empresa. Returns field 2 when the key is
    ''' found and "" otherwise.
    ''' </summary>
    Public Function GetTituloCuenta(ByVal Cuenta As String) As String
        Dim Devolver As String = ""
        Dim dbPlanc As New NSFileControl4.NSFile("", "", False)
        AlriRia.MainMenu.SharedSubs.OpenTable(dbPlanc, Empresa, "PLANC", Me.DatosDir)
        With dbPlanc
            .SeekKey(Cuenta)
            If .BookMark > 0 Then
                Devolver = .KField(2, 0)
            End If
            .CloseDB()
        End With
        Return Devolver
    End Function

    ''' <summary>
    ''' "FINAL" gives the account balance up to Hfecha; any other tipo gives the balance before
    ''' Dfecha. When the date is exactly the fiscal year's end or start, the totals stored in PLANC
    ''' are used. Otherwise field 6 of the EXTRA entries is summed through a filter.
    ''' </summary>
    Public Function Saldo_Contabilidad(ByVal tipo As String, ByVal DatosDir As String) As Double
        Dim k As New NSFileControl4.NSFile("", "", False)
        Dim Saldo_Inicial_Contabilidad As Double
        Dim Sa_Di As Double
        Dim I As Integer
        Dim filtro As String = ""

        If tipo = "FINAL" Then
            ' A plain string comparison, so the shortcut applies only when Hfecha is written
            ' exactly as GetFFin formats it.
            If Hfecha = GetFFin(DatosDir) Then
                Dim dbPlanc As New NSFileControl4.NSFile("", "", False)

                AlriRia.MainMenu.SharedSubs.OpenTable(dbPlanc, Empresa, "PLANC", Me.DatosDir)

                With dbPlanc
                    .SeekKey(Cuenta)
                    If .BookMark > 0 Then
                        ' Adds fields 12 and 13 for occurrences 0 through 12. A missing account
                        ' gives 0.
                        For I = 0 To 12 'Debe To Haber
                            Saldo_Inicial_Contabilidad = Saldo_Inicial_Contabilidad + cCDbl(.KField(12, I)) + cCDbl(.KField(13, I))
                        Next
                    Else
                        Saldo_Inicial_Contabilidad = 0
                    End If
                    .CloseDB()
                    Return Saldo_Inicial_Contabilidad
                End With
            Else
                filtro = "Cuenta = " & Cuenta & " and   Fecha <= " & Hfecha
            End If

        Else
            ' At the fiscal start only occurrence 0 of fields 12 and 13 is used.
            If Dfecha = GetFInicio(DatosDir) Then
                Dim dbPlanc As New NSFileControl4.NSFile("", "", False)
                AlriRia.MainMenu.SharedSubs.OpenTable(dbPlanc, Empresa, "PLANC", Me.DatosDir)
                With dbPlanc
                    .SeekKey(Cuenta)
                    If .BookMark > 0 Then
                        Saldo_Inicial_Contabilidad = cCDbl(.KField(12, 0)) + cCDbl(.KField(13, 0))
                    Else
                        Saldo_Inicial_Contabilidad = 0
                    End If
                    .CloseDB()
                    Return Saldo_Inicial_Contabilidad
                End With
            Else
                filtro = "Cuenta = " & Cuenta & " and   Fecha < " & Dfecha
            End If
        End If

        ' Sums field 6 over the filtered EXTRA rows. The filter uses strictly before Dfecha for
        ' the opening balance and up to and including Hfecha for the closing one.
        AlriRia.MainMenu.SharedSubs.OpenTable(k, Empresa, "EXTRA", Me.DatosDir)

        k.Filter(filtro, 0, 2000000000, "", "")
        Sa_Di = k.sum(k.GetKeyField(6))
        k.CloseDB()

        Return Sa_Di
    End Function

    ''' <summary>
    ''' Merges the statement in archivo2 into archivo1. The header is rebuilt to span both date
    ''' ranges, movement lines of archivo2 that already appear in archivo1 are dropped, and all
    ''' movements are sorted by date. The result is written back over archivo1. It always returns
    ''' "".
    ''' </summary>
    Public Function Unir_Q43(ByVal archivo1 As String, ByVal archivo2 As String) As String

        Dim fs As System.IO.FileStream
        Dim s As System.IO.StreamReader
        Dim Itm As String
        Dim Línea_Cabecera As String
        Dim I As Integer = 0
        Dim J As Integer = 0
        Dim Fecha_Ds_Banc_q1_Min As String
        Dim Fecha_Ds_Banc_q1_Max As String
        Dim Fecha_Ds_Banc_q2_Min As String
        Dim Fecha_Ds_Banc_q2_Max As String
        Dim Fecha_Max As String
        Dim Fecha_Min As String
        Dim Itm_Arr As String

        fs = New System.IO.FileStream(archivo1, IO.FileMode.Open)
        s = New System.IO.StreamReader(fs)
        Itm = s.ReadLine()
        Dim Saldo_Inicial_Bank As String
        Dim Sd_Ini_Bank As String = ""
        Dim Sd_Ini_Bank_2 As String = ""
        Dim Sd_Ini_Bank_Cab As String
        Dim Linea11 As String = ""
        Dim Linea12 As String = ""
        Dim xxx As Integer = 0
        Dim yyy As Integer = 0

        ' Like Concilia, the loop ends at end of file or at the first blank line.
        Do While Itm <> Nothing

            ' Keeps ten spare slots beyond the current line. The second file's lines are later
            ' stored in the same slots, starting again at index 0.
            ReDim Preserve Arreglo(xxx + 10)

            Arreglo(xxx).Linea1 = Itm

            If Left(Itm, 2) = "11" Then
                Linea11 = Itm
                Sd_Ini_Bank = Mid(Linea11, 34, 14)
            End If
            If Left(Itm, 2) = "22" Then
                Arreglo(xxx).Fecha1 = Mid(Itm, 15, 2) & "/" & Mid(Itm, 13, 2) & "/" & Mid(Itm, 11, 2)
            End If
            Itm = s.ReadLine
            xxx += 1
        Loop
        fs.Close()
        s.Close()
        ' Start and end dates of each header come from characters 21-26 and 27-32, with the same
        ' year-month-day layout used in Concilia.
        Fecha_Ds_Banc_q1_Min = Format(CDate(Mid(Linea11, 25, 2) & "/" & Mid(Linea11, 23, 2) & "/" & Mid(Linea11, 21, 2)), "d")
        Fecha_Ds_Banc_q1_Max = Format(CDate(Mid(Linea11, 31, 2) & "/" & Mid(Linea11, 29, 2) & "/" & Mid(Linea11, 27, 2)), "d")

        fs = New System.IO.FileStream(archivo2, IO.FileMode.Open)
        s = New System.IO.StreamReader(fs)
        Itm_Arr = s.ReadLine
        Do While Itm_Arr <> Nothing
            Arreglo(yyy).Pasa = True
            Arreglo(yyy).Linea2 = Itm_Arr
            If Left(Itm_Arr, 2) = "11" Then
                Linea12 = Itm_Arr
                Sd_Ini_Bank_2 = Mid(Linea12, 34, 14)
            End If

            If Left(Itm_Arr, 2) = "22" Then
                Arreglo(yyy).Fecha2 = Mid(Itm_Arr, 15, 2) & "/" & Mid(Itm_Arr, 13, 2) & "/" & Mid(Itm_Arr, 11, 2)
            End If
            If Left(Itm_Arr, 2) = "23" Then
            End If

            yyy += 1
            Itm_Arr = s.ReadLine
        Loop
        fs.Close()
        s.Close()
        Fecha_Ds_Banc_q2_Min = Format(CDate(Mid(Linea12, 25, 2) & "/" & Mid(Linea12, 23, 2) & "/" & Mid(Linea12, 21, 2)), "d")
        Fecha_Ds_Banc_q2_Max = Format(CDate(Mid(Linea12, 31, 2) & "/" & Mid(Linea12, 29, 2) & "/" & Mid(Linea12, 27, 2)), "d")

        ' The merged header takes its start date, balance sign (character 33) and 14-character
        ' balance from whichever file starts earlier.
        If CDate(Fecha_Ds_Banc_q1_Min) <= CDate(Fecha_Ds_Banc_q2_Min) Then
            Fecha_Min = Mid(Linea11, 21, 6)
            Sd_Ini_Bank_Cab = Sd_Ini_Bank
            Saldo_Inicial_Bank = Mid(Linea11, 33, 1)
        Else
            Fecha_Min = Mid(Linea12, 21, 6)
            Sd_Ini_Bank_Cab = Sd_Ini_Bank_2
            Saldo_Inicial_Bank = Mid(Linea12, 33, 1)
        End If

        ' The end date comes from whichever file ends later; on a tie the second file's date is
        ' used.
        If CDate(Fecha_Ds_Banc_q1_Max) <= CDate(Fecha_Ds_Banc_q2_Max) Then
            Fecha_Max = Mid(Linea12, 27, 6)
        Else
            Fecha_Max = Mid(Linea11, 27, 6)
        End If
        ' The first 20 characters and characters 48-77 are copied from the first file's header.
        Línea_Cabecera = Mid(Linea11, 1, 20) & Fecha_Min & Fecha_Max & Saldo_Inicial_Bank & Sd_Ini_Bank_Cab & Mid(Linea11, 48, 30)

        Dim K As Integer = 0
        ' A second-file line that equals, ignoring surrounding spaces, a movement line of the
        ' first file is flagged Pasa = False so it is not appended again. Index 0 of the second
        ' file is never compared.
        For I = 0 To xxx
            Dim Bus_Codigo_a As String = Arreglo(I).Linea1
            For J = 1 To yyy
                Dim Bus_Codigo_b As String = Arreglo(J).Linea2
                If Trim(Bus_Codigo_a) = Trim(Bus_Codigo_b) Then
                    If Left(Arreglo(I).Linea1, 2) = "22" Then
                        Arreglo(J).Pasa = False
                        K = Arreglo(J).Arr2
                    End If
                    If Left(Arreglo(J).Linea2, 2) = "23" Then
                        If Arreglo(J).Arr2 = K Then
                            Arreglo(J).Pasa = False
                        End If
                    End If
                End If
            Next
        Next

        ' Each first-file movement is copied into its own slot with its date. A complement line is
        ' stored on the slot just before it, so it stays paired with its movement through the
        ' sort.
        For I = 1 To xxx
            If Left(Arreglo(I).Linea1, 2) = "22" Or Left(Arreglo(I).Linea1, 2) = "23" Then
                If Left(Arreglo(I).Linea1, 2) = "22" Then
                    Arreglo(I).Linea3 = Arreglo(I).Linea1
                    Arreglo(I).Fecha3 = Arreglo(I).Fecha1
                    Arreglo(I).Arr1 = I
                End If
                If I < xxx Then
                    If Left(Arreglo(I).Linea1, 2) = "23" Then
                        Arreglo(I - 1).Linea33 = Arreglo(I).Linea1
                    End If
                End If
            End If
        Next

        For J = 1 To yyy
            If Arreglo(J).Pasa = True Then
                If Left(Arreglo(J).Linea2, 2) = "22" Or Left(Arreglo(J).Linea2, 2) = "23" Then
                    I += 1
                    If Left(Arreglo(J).Linea2, 2) = "22" Then
                        Arreglo(I).Linea3 = Arreglo(J).Linea2
                        Arreglo(I).Fecha3 = Arreglo(J).Fecha2
                    End If
                End If
                If J < I Then
                    If Arreglo(J - 1).Pasa = True Then
                        If Left(Arreglo(J).Linea2, 2) = "23" Then
                            Arreglo(I - 1).Linea33 = Arreglo(J).Linea2
                        End If
                    End If
                End If
            End If
        Next

        ' Written as UTF-8 into the first file's path; the merged header goes first.
        Dim Fis As IO.Stream = IO.File.OpenWrite(archivo1)
        Dim SaliEnerv As New IO.StreamWriter(Fis, System.Text.Encoding.UTF8)
        Dim AlertInfo As New Comparar_Fecha_Q43
        ' Slots that received no movement keep the default date and sort to the front. Only slots
        ' holding a "22" or "23" line are written out.
        System.Array.Sort(Arreglo, AlertInfo)
        SaliEnerv.WriteLine(Línea_Cabecera)
        For I = 1 To UBound(Arreglo)
            If Left(Arreglo(I).Linea3, 2) = "22" Then SaliEnerv.WriteLine(Arreglo(I).Linea3)
            If Left(Arreglo(I).Linea33, 2) = "23" Then SaliEnerv.WriteLine(Arreglo(I).Linea33)
        Next
        SaliEnerv.Close()
        ' Reallocates the array with the same bounds, so every slot returns to its default values
        ' before the next call.
        ReDim Arreglo(UBound(Arreglo))

        Return ""

    End Function

    ''' <summary>
    ''' Builds the first day of the opening month from GetTotal. A month value of "04" gives
    ''' "01/04/" plus the year. Because the test is a string comparison, an empty or "00" month
    ''' falls back to "01".
    ''' </summary>
    Public Function GetFInicio(ByVal DatosDir As String) As String
        Dim Ro As String = ""
        Dim Mes As String = GetTotal("Apertura", DatosDir, Empresa)
        If Mes >= "01" Then
            Ro = "01/" & Mes & "/" & GetTotal("Año", DatosDir, Empresa)
        Else
            Ro = "01/" & "01" & "/" & GetTotal("Año", DatosDir, Empresa)
        End If
        Return Ro
    End Function

    Public Function GetFFin(ByVal DatosDir As String) As String
        Dim mes As String
        Dim Année As String = GetTotal("Año", DatosDir, Empresa)
        Dim Ro, Un, Deux As String
        mes = GetTotal("Apertura", DatosDir, Empresa)
        ' For an opening month after "01", the end is the last day of the previous month in the
        ' following year. For example, "04" gives getlastday(3, year + 1) & "/03/" & (year + 1). A
        ' four-digit year keeps all four digits, because "00" sets only a minimum width.
        If mes > "01" Then
            Deux = Format(CInt(mes) - 1, "00")
            Un = Format(CInt(Année) + 1, "00")
            Ro = getlastday(CInt(Deux), CInt(Un)) & "/" & Deux & "/" & Un
        Else
            Ro = "31" & "/" & "12" & "/" & Année
        End If
        Return Ro
    End Function


End Class
