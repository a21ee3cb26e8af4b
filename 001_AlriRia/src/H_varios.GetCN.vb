' Turns a spreadsheet formula that may contain CN(...) calls into a value by swapping each call
' for a figure read from per-company record files, then returns the bare number, the rewritten
' formula, or its evaluated result. GetCN first normalises the text and records where every CN(
' starts. For each call it splits the arguments, resolves any cell references through the
' worksheet, and checks the company (1 to 9), the mode (0 to 6) and a period range. Account and
' cost records are summed over fields 12 and 13 per period, and budget records over field 3. Modes
' 5 and 6 yield a description text or the company workbook name instead, and any failure returns a
' message beginning with ERROR: in place of a value.
Imports NSFileControl4

Partial Class H_varios

    ''' <summary>
    ''' EmpresaExcel, Abierto, Planc, Costo, Presu, Extra and Anali are all indexed by the company
    ''' number 1 to 9. If Abierto is False for a company, that company's files are not read and the
    ''' formula text is emptied.
    ''' </summary>
    Function GetCN(ByVal Libro As Syncfusion.XlsIO.IWorkbook, ByVal Hoja As Syncfusion.XlsIO.IWorksheet, ByVal Formula As String, ByVal EmpresaExcel() As String, ByVal Abierto() As Boolean, ByVal Planc() As NSFile, ByVal Costo() As NSFile, ByVal Presu() As NSFile, ByVal Extra() As NSFile, ByVal Anali() As NSFile) As String
        Dim N1, N2, N3 As String
        Dim Modo As Integer
        Dim tot3, tot9, Saldo As Double
        Dim esCN As Boolean = False
        Dim UnosSoloValores As Boolean = False
        Dim TotalS As String = ""
        Dim ArrModo() As String
        Dim i As Integer = 0
        Dim Empre As Integer
        Dim SoloValores As Boolean = False
        ' Holds the zero-based start of each CN( found, from index 1 upward. Slot 0 is never
        ' filled, so PosError ends up as the number of calls.
        Dim Posicion(0) As Integer
        Dim PosInicial As Integer = 0
        Dim v As String = ""
        Dim FinDeFormula As Boolean = False
        ' Every rounded total and the final Evaluate use this many decimal places.
        Dim Decimales As Integer = 2
        Dim PosError As Integer

        Dim Formulita As String = Formula
        ' A formula wrapped in braces loses them, along with every "[1]!" prefix, before any
        ' parsing.
        If Formulita.StartsWith("{") And Formulita.EndsWith("}") Then
            Formulita = Formulita.Substring(1, Formulita.Length - 2)
            Formulita = Formulita.Replace("[1]!", "")
        End If
        If Formulita.Contains("{") Then
            Formulita = FixLLaves(Formulita)
        End If
        ' The leading = is removed so that the offsets in Posicion and the later Mid comparisons
        ' refer to the formula body.
        If Formulita.StartsWith("=") Then
            Formulita = Formulita.Substring(1)
        End If
        Formula = Formulita
        ' Case-insensitive search that advances one character past each hit. For example,
        ' "CN(100)+CN(200)" gives Posicion(1)=0, Posicion(2)=8 and PosError=2. Any text ending in
        ' CN( also counts as a call.
        Do
            PosInicial = Formula.ToUpper.IndexOf("CN(", PosInicial)
            If PosInicial < 0 Then Exit Do
            PosError += 1
            ReDim Preserve Posicion(PosError)
            Posicion(PosError) = PosInicial
            PosInicial += 1
        Loop
        Dim Resultados(PosError) As Double

        ' With no CN call, control goes to the last Else branch, which only evaluates plain
        ' arithmetic.
        If PosError > 0 Then
            tot3 = 0
            tot9 = 0
            Saldo = 0
            For i1 As Integer = 1 To PosError
                esCN = True
                Dim UsarEmpresa As Boolean = True
                Dim UsarTipoDato As Boolean = True
                Dim UsarFecha As Boolean = True

                ' Mid is 1-based while Posicion is 0-based, so Posicion+1 starts at the C.
                ' ClosingParens gives the length up to the matching ")", so v is the whole call
                ' text, such as CN(100,2,0).
                v = Mid(Mid(Formula, Posicion(i1) + 1), 1, ClosingParens(Mid(Formula, Posicion(i1) + 1), 1)).Trim
                ' Drops the leading "CN(" and the final ")" and splits at commas or semicolons, so
                ' either list separator is accepted. A comma inside an argument would also split
                ' it.
                ArrModo = v.Substring(3, v.Length - 4).Split(","c, ";"c)
                N1 = ArrModo(0).Trim
                If Left(N1, 1) = Chr(34) Then N1 = Mid(N1, 2, Len(N1) - 2)
                ' Defaults for missing arguments: company 1, mode 0, period range "0" to "12", and
                ' the account file Planc.
                Empre = 1 : Modo = 0 : N2 = "0" : N3 = "12" : Dim TipoDato As String = "Planc"
                ' The argument count decides which optional arguments are read. With 4, 5 or 7
                ' arguments UsarEmpresa keeps its initial True. With 6, the first character of the
                ' sixth argument picks budget or cost. With 8, the analysis file is used, and a
                ' blank account comes from the eighth argument. Split always yields at least one
                ' element, so Case Else means more than eight.
                Select Case CStr(ArrModo.Length)
                    Case "1"
                        UsarEmpresa = False : UsarTipoDato = False : UsarFecha = False
                    Case "2"
                        UsarEmpresa = True : UsarTipoDato = False : UsarFecha = False
                    Case "3"
                        UsarEmpresa = True : UsarTipoDato = True : UsarFecha = False
                    Case "4"
                        UsarTipoDato = True : UsarFecha = True
                    Case "5"
                        UsarTipoDato = True : UsarFecha = True
                    Case "6"
                        UsarEmpresa = True : UsarTipoDato = True : UsarFecha = True
                        If Left(ArrModo(5), 1) = "6" Then TipoDato = "Presu"
                        If Left(ArrModo(5), 1) = "8" Then TipoDato = "Costo"
                    Case "7"
                        UsarTipoDato = True : UsarFecha = True
                        TipoDato = "Extra"
                    Case "8"
                        UsarEmpresa = True : UsarTipoDato = True : UsarFecha = True
                        TipoDato = "Anali"
                        If Trim(N1) = "" Then N1 = ArrModo(7).Replace(Chr(34), "")
                    Case Else
                        GetCN = "ERROR: No se puede evaluar la fórmula :" + v
                        Exit Function
                End Select
                ' A non-numeric account is treated as a cell address. An empty cell becomes
                ' "xxxxx", which then matches no record key.
                If Not IsNumeric(N1) Then
                    If Len(Trim(Hoja.Range(N1).Value)) = 0 Then
                        N1 = "xxxxx"
                    Else
                        N1 = Hoja.Range(N1).Value
                    End If
                End If

                If UsarEmpresa Then
                    ' The company is either a literal 1 to 9 or a cell that ResolveFormula turns
                    ' into a number, where 0 means no company was found.
                    If IsNumeric(ArrModo(1)) Then
                        Empre = ArrModo(1)
                        If Empre < 1 Or Empre > 9 Then
                            GetCN = "ERROR: Empresa  debe estar entre 1 y 9  (" + Trim(Empre) + ")  Fórmula :" + v
                            Exit Function
                        End If
                        ' TotalS, the value GetTotal2 returns for "Apertura", later replaces a
                        ' start period of 0. It also decides whether a reversed period range is
                        ' allowed.
                        TotalS = GetTotal2("Apertura", EmpresaExcel(Empre))
                    Else
                        Empre = ResolveFormula(ArrModo(1), Hoja)
                        Select Case Empre
                            Case 0
                                GetCN = "ERROR: No hay empresa en :" + ArrModo(1) + "   Fórmula :" + v
                                Exit Function
                            Case 1 To 9
                                TotalS = GetTotal2("Apertura", EmpresaExcel(Empre))
                            Case Else
                                GetCN = "ERROR: La Empresa debe estar entre 1 y 9 en la Celda " + ArrModo(1) + "   Fórmula :" + v
                                Exit Function
                        End Select
                    End If
                End If
                If UsarTipoDato Then
                    esCN = True
                    If IsNumeric(ArrModo(2)) Then
                        Modo = ArrModo(2)
                        If Modo < 0 Or Modo > 6 Then
                            GetCN = "ERROR: El valor debe estar entre 0 y 6 (" + Trim(Modo) + ")  Fórmula :" + v
                            Exit Function
                        End If
                        ' Literal mode 6 puts the company workbook's file name, without folder and
                        ' extension, in place of the call. For example, "D:\datos\ventas.xls"
                        ' becomes "ventas". The whole text then passes through ResolveDatos and
                        ' ResolveStringIf, and UnosSoloValores makes the end of the function
                        ' return it unevaluated.
                        If Modo = 6 Then
                            SoloValores = False
                            UnosSoloValores = True
                            esCN = False
                            Dim resultado As String = EmpresaExcel(Empre)
                            resultado = resultado.Substring(resultado.LastIndexOf("\") + 1)
                            resultado = resultado.Substring(0, resultado.LastIndexOf("."))
                            Formulita = Formulita.Replace(v, resultado)
                            Formulita = ResolveDatos(Libro, Formulita)
                            Formulita = ResolveStringIf(Formulita)
                        End If
                        ' Mode 5 discards the formula and returns field 2, trimmed, of the record
                        ' keyed by the account. Extra shares the account file and Anali shares the
                        ' cost file. The result is empty if the key is not found or the company is
                        ' closed.
                        If Modo = 5 Then
                            SoloValores = False
                            esCN = False
                            Formulita = ""
                            If Abierto(Empre) Then
                                Select Case TipoDato
                                    Case "Planc", "Extra"
                                        If Planc(Empre).SeekKey(N1) > 0 Then
                                            Formulita = Trim(Planc(Empre).KField(2))
                                        End If
                                    Case "Costo", "Anali"
                                        If Costo(Empre).SeekKey(N1) > 0 Then
                                            Formulita = Trim(Costo(Empre).KField(2))
                                        End If
                                    Case "Presu"
                                        If Presu(Empre).SeekKey(N1) > 0 Then
                                            Formulita = Trim(Presu(Empre).KField(2))
                                        End If
                                End Select
                            End If
                        End If
                    Else
                        ' A mode given as a cell address must hold a number from 0 to 6. A blank
                        ' cell, or one holding only a non-breaking space, is an error.
                        If Trim(Hoja.Range(ArrModo(2)).Text) = ChrW(160) Or Trim(Hoja.Range(ArrModo(2)).Text) = Nothing Then
                            Modo = 0
                            GetCN = "ERROR: No hay Valores :" + ArrModo(2) + "   Fórmula :" + v
                            Exit Function
                        Else
                            If IsNumeric(Hoja.Range(ArrModo(2)).Value) Then
                                If CInt(Hoja.Range(ArrModo(2)).Value) < 0 Or CInt(Hoja.Range(ArrModo(2)).Value) > 6 Then
                                    GetCN = "ERROR: El valor debe estar entre 0 y 6 en la Celda " + ArrModo(2) + "   Fórmula :" + v
                                    Exit Function
                                Else
                                    Modo = CInt(Hoja.Range(ArrModo(2)).Value)
                                    ' Same description lookup as the literal mode 5 above, but
                                    ' reading the mode from the cell.
                                    If CInt(Hoja.Range(ArrModo(2)).Value) = 5 Then
                                        esCN = False
                                        Formulita = ""
                                        If Abierto(Empre) Then
                                            Select Case TipoDato
                                                Case "Planc", "Extra"
                                                    If Planc(Empre).SeekKey(N1) > 0 Then
                                                        Formulita = Trim(Planc(Empre).KField(2))
                                                    End If
                                                Case "Costo", "Anali"
                                                    If Costo(Empre).SeekKey(N1) > 0 Then
                                                        Formulita = Trim(Costo(Empre).KField(2))
                                                    End If
                                                Case "Presu"
                                                    If Presu(Empre).SeekKey(N1) > 0 Then
                                                        Formulita = Trim(Presu(Empre).KField(2))
                                                    End If
                                            End Select
                                        End If
                                    End If
                                    ' Mode 6 from a cell returns the full EmpresaExcel entry
                                    ' without trimming the path, and unlike the literal form it
                                    ' does not set UnosSoloValores.
                                    If CInt(Hoja.Range(ArrModo(2)).Value) = 6 Then
                                        esCN = False
                                        Formulita = EmpresaExcel(Empre)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                If UsarFecha Then
                    ' With 4 arguments, one period serves as both start and end. With 5, they are
                    ' start and end. With 6 to 8, arguments four and five are used, and blanks
                    ' become "0" and "12". Non-numeric entries are read as the cell's displayed
                    ' text.
                    If ArrModo.Length = 4 Then
                        N2 = ArrModo(3)
                        N3 = N2
                        If Not IsNumeric(N2) Then

                            N2 = Hoja.Range(N2).DisplayText
                            N3 = N2
                        End If
                    Else
                        If ArrModo.Length = 5 Then
                            N2 = ArrModo(3)
                            N3 = ArrModo(4)
                            If Not IsNumeric(ArrModo(3)) Then
                                N2 = Hoja.Range(ArrModo(3)).DisplayText
                            End If
                            If Not IsNumeric(N3) Then
                                N3 = Hoja.Range(N3).DisplayText
                            End If
                        Else
                            If ArrModo(3) = "" Then
                                N2 = "0"
                            Else
                                If IsNumeric(ArrModo(3)) Then
                                    N2 = ArrModo(3)
                                Else
                                    N2 = Hoja.Range(ArrModo(3)).DisplayText
                                End If
                            End If
                            If ArrModo(4) = "" Then
                                N3 = "12"
                            Else
                                If IsNumeric(ArrModo(4)) Then
                                    N3 = ArrModo(4)
                                Else
                                    N3 = Hoja.Range(ArrModo(4)).DisplayText
                                End If
                            End If
                        End If
                    End If
                    If Len(N2) = 0 Then
                        GetCN = "ERROR:  en consulta de fechas " + ArrModo(3) + " sin datos Fórmula :" + v
                        Exit Function
                    End If
                    If Len(N3) = 0 Then
                        GetCN = "ERROR:  en consulta de fechas " + ArrModo(4) + " sin datos Fórmula :" + v
                        Exit Function
                    End If
                    ' Displayed text that is not numeric falls back to period 01 for the start and
                    ' 8 for the end.
                    If Not (IsNumeric(N2)) Then N2 = "01"
                    If Not (IsNumeric(N3)) Then N3 = "8"
                    ' A reversed range is rejected only when TotalS is "01". Otherwise it is later
                    ' summed as wrapping past period 12 back to 1.
                    If CInt(N2) > CInt(N3) AndAlso TotalS = "01" Then
                        GetCN = "ERROR:  en consulta de fechas    Fórmula :" + v
                        Exit Function
                    End If
                End If

                ' A closed company empties Formulita completely, discarding the substitutions
                ' already made for earlier calls.
                If Not Abierto(Empre) Then
                    Formulita = ""
                Else
                    ' esCN is False for modes 5 and 6, so neither totals nor substitution happen
                    ' for them.
                    If esCN Then
                        If TotalS = "" Then
                            TotalS = GetTotal2("Apertura", EmpresaExcel(Empre))
                        End If
                        SoloValores = False
                        Dim Fichero As New NSFile("", "")
                        Dim enContinuidad As Boolean = False
                        Dim usaContinuidad As Boolean = False

                        ' The budget file (Presu) is handled in the Else branch further down.
                        If TipoDato = "Planc" Or TipoDato = "Costo" Or TipoDato = "Extra" Or TipoDato = "Anali" Then
                            Tot3 = 0
                            Tot9 = 0
                            Saldo = 0
                            If TipoDato = "Planc" Then
                                Fichero = Planc(Empre)
                                usaContinuidad = True
                            ElseIf TipoDato = "Costo" Then
                                Fichero = Costo(Empre)
                                usaContinuidad = True
                            ElseIf TipoDato = "Extra" Then
                                ' Extra totals, and Anali totals for a non-blank account, come
                                ' from CalculoCanal or CalculoCentroCosto with the full argument
                                ' list, and skip the period loop. Empre is set to 1 after the
                                ' Extra call.
                                Tot3 = CalculoCanal(Extra(Empre), ArrModo)
                                Empre = 1
                                usaContinuidad = False
                            Else
                                If ArrModo(0).Trim <> "" Then
                                    Tot3 = CalculoCentroCosto(Anali(Empre), ArrModo)
                                    usaContinuidad = False
                                Else
                                    N1 = ArrModo(7).Replace(Chr(34), "")
                                    Fichero = Costo(Empre)
                                    usaContinuidad = True
                                End If
                            End If
                            If usaContinuidad Then
                                ' The record counts only if the seek leaves a positive bookmark
                                ' and its trimmed key field equals the account exactly. Otherwise
                                ' Tot3 stays 0.
                                Fichero.SeekKey(N1)
                                If Fichero.BookMark > 0 Then
                                    enContinuidad = False
                                    If Trim(Fichero.KField(1)) = Trim(N1) Then
                                        ' These checks compare text, so only the exact text "0"
                                        ' means period zero.
                                        If N2 = "" Then N2 = "0"
                                        ' A range of 0 to 0 returns only the index-0 values of
                                        ' fields 12 and 13. A nonzero start with an end of "0"
                                        ' returns 0.
                                        If N2 = "0" And N3 = "0" Then
                                            Tot3 = Tot3 + (RoundD(CDbl(Fichero.KField(12, 0)) + CDbl(Fichero.KField(13, 0)), Decimales))
                                            enContinuidad = True
                                        End If
                                        If N2 <> "0" And N3 = "0" Then
                                            Tot3 = 0
                                            enContinuidad = True
                                        End If
                                        ' Example: N2 "0", N3 "3", TotalS "04". Index 0 is added,
                                        ' N2 becomes "04", which is greater than 3, and TotalS is
                                        ' not "01". So indexes 4 to 12 and then 1 to 3 are also
                                        ' added.
                                        If Not enContinuidad Then
                                            If N2 = "0" Then
                                                ' Tot3 accumulates field 12 plus field 13, Tot9
                                                ' field 12 only, and Saldo field 13 only, for each
                                                ' period index.
                                                Tot3 = Tot3 + (CDbl(Fichero.KField(12, 0)) + CDbl(Fichero.KField(13, 0)))
                                                Tot9 = Tot9 + CDbl(Fichero.KField(12, 0))
                                                Saldo = Saldo + CDbl(Fichero.KField(13, 0))
                                                N2 = TotalS
                                            End If
                                            If CInt(N2) = CInt(N3) Then
                                                For i = CInt(N2) To CInt(N2)
                                                    Tot3 = Tot3 + (CDbl(Fichero.KField(12, i)) + CDbl(Fichero.KField(13, i)))
                                                    Tot9 = Tot9 + CDbl(Fichero.KField(12, i))
                                                    Saldo = Saldo + CDbl(Fichero.KField(13, i))
                                                Next
                                            End If
                                            ' Wrapping range: from the start period to 12, then
                                            ' from 1 to the end period.
                                            If CInt(N2) > CInt(N3) And TotalS <> "01" Then
                                                For i = CInt(N2) To 12
                                                    Tot3 = Tot3 + (CDbl(Fichero.KField(12, i)) + CDbl(Fichero.KField(13, i)))
                                                    Tot9 = Tot9 + CDbl(Fichero.KField(12, i))
                                                    Saldo = Saldo + CDbl(Fichero.KField(13, i))
                                                Next
                                                For i = 1 To CInt(N3)
                                                    Tot3 = Tot3 + (CDbl(Fichero.KField(12, i)) + CDbl(Fichero.KField(13, i)))
                                                    Tot9 = Tot9 + CDbl(Fichero.KField(12, i))
                                                    Saldo = Saldo + CDbl(Fichero.KField(13, i))
                                                Next
                                            End If
                                            If CInt(N2) < CInt(N3) Then
                                                For i = CInt(N2) To CInt(N3)
                                                    Tot3 = Tot3 + (CDbl(Fichero.KField(12, i)) + CDbl(Fichero.KField(13, i)))
                                                    Tot9 = Tot9 + CDbl(Fichero.KField(12, i))
                                                    Saldo = Saldo + CDbl(Fichero.KField(13, i))
                                                Next
                                            End If
                                        End If
                                        Tot3 = RoundD(Tot3, Decimales)
                                        Tot9 = RoundD(Tot9, Decimales)
                                        Saldo = RoundD(Saldo, Decimales)

                                        ' The mode picks the result. 0 is the combined total, 1 is
                                        ' the field-12 sum, and 2 is the negated field-13 sum. 3
                                        ' keeps only a positive total, and 4 turns a negative
                                        ' total positive and a positive one to 0. For example,
                                        ' Tot3 = -150 gives 0 in mode 3 and 150 in mode 4.
                                        If Modo = 1 Then Tot3 = Tot9
                                        If Modo = 2 Then Tot3 = Saldo : Tot3 = -Tot3
                                        If Modo = 3 Then If Tot3 < 0 Then Tot3 = 0
                                        If Modo = 4 Then
                                            If Tot3 > 0 Then
                                                Tot3 = 0
                                            Else
                                                Tot3 = -Tot3
                                            End If
                                        End If
                                    End If
                                    Fichero.MoveNext(True)
                                End If

                            End If
                            Resultados(i1) = Tot3
                            SoloValores = False
                            ' VB evaluates AndAlso before Or, so the single-call test only guards
                            ' the first comparison. Either match makes the function return the
                            ' bare number.
                            If PosError = 1 AndAlso Mid(Formula, 2, Len(Formula)) = v Or Mid(Formula, 3, Len(Formula)) = v Then SoloValores = True
                            ' Every occurrence of this call text is replaced by the rounded
                            ' number. Then every "." in the whole formula becomes ",".
                            Formulita = Formulita.Replace(v, RoundD(Tot3, Decimales))
                            Formulita = Formulita.Replace(".", ",")
                        Else
                            ' For budget records, a period of 0 becomes TotalS, and 13 or 14 is
                            ' clamped (end to 12, start to 01). The whole file is scanned, and
                            ' every record whose key matches adds its field-3 values. Periods map
                            ' to zero-based indexes, so 3 to 5 reads indexes 2, 3 and 4.
                            If Modo = 0 Then ' SALDO ACUMULADO
                                Tot3 = 0 : Tot9 = 0 : Saldo = 0
                                SoloValores = False
                                If N2 = "0" Then N2 = TotalS
                                If N3 = "0" Then N3 = TotalS
                                If N3 = "13" Or N3 = "14" Then N3 = "12"
                                If N2 = "13" Or N2 = "14" Then N2 = "01"
                                Presu(Empre).MoveFirst()
                                Do While Not Presu(Empre).Eof
                                    If Trim(Presu(Empre).KField(1)) = Trim(N1) Then
                                        If CInt(N2) = CInt(N3) Or CInt(N2) < CInt(N3) Then
                                            For i = CInt(N2) - 1 To CInt(N3) - 1
                                                Tot3 = Tot3 + CDbl(Presu(Empre).KField(3, i))
                                            Next
                                        End If
                                        If CInt(N2) > CInt(N3) And TotalS <> "01" Then
                                            For i = CInt(N2) - 1 To 11
                                                Tot3 = Tot3 + CDbl(Presu(Empre).KField(3, i))
                                            Next
                                            For i = 0 To CInt(N3) - 1
                                                Tot3 = Tot3 + CDbl(Presu(Empre).KField(3, i))
                                            Next
                                        End If
                                    End If
                                    Presu(Empre).MoveNext(True)
                                Loop


                            Else
                                ' Budget records give 0 for every mode other than 0.
                                Tot3 = 0
                            End If
                            If PosError = 1 AndAlso Mid(Formula, 2, Len(Formula)) = v Then SoloValores = True
                            If Not SoloValores Then
                                Formulita = Formulita.Replace(v, RoundD(Tot3, Decimales))
                                Formulita = Formulita.Replace(".", ",")
                            End If

                        End If
                    End If
                End If
            Next
            ' Only the mode of the last processed call decides this early return.
            If Modo = 5 Or Modo = 6 Then
                GetCN = Formulita
                Exit Function
            End If

            ' Returns the last call's total as text, formatted with the current culture's decimal
            ' separator.
            If SoloValores And Not FinDeFormula Then
                Try
                    GetCN = CStr(Tot3)
                Catch ex As Exception
                    GetCN = "Error en fórmula"
                End Try
                Exit Function
            End If
            If Not FinDeFormula And Not SoloValores Then
                Try


                    ' When a comma appears before the first call's starting offset, the commas in
                    ' that leading part become "+".
                    If InStr(Formulita, ",") > 0 And Posicion(1) > InStr(Formulita, ",") Then
                        Formulita = Formulita.Substring(0, Posicion(1)).Replace(",", "+") + Formulita.Substring(Posicion(1))
                    End If

                    ' A literal mode 6 anywhere in the formula returns the substituted text
                    ' without evaluation.
                    If UnosSoloValores Then
                        GetCN = Formulita.ToString()
                        Exit Function
                    End If
                    ' Text is evaluated only when it contains +, *, / or an opening parenthesis.
                    ' HojaCalc is set to the worksheet before ReemplazaFormula and Evaluate run.
                    If Formulita.IndexOf("+") > -1 Or Formulita.IndexOf("*") > -1 Or Formulita.IndexOf("/") > -1 Or Formulita.IndexOf("(") > -1 Then
                        HojaCalc = Hoja
                        If InStr(Formulita.ToString, "!") Then
                            Formulita = ReemplazaFormula(Formulita, Libro)
                        End If

                        ' Rewrites "-(" as "-+(" before ReEval and Evaluate receive the text.
                        Formulita = Formulita.Replace("-(", "-+(")

                        GetCN = Evaluate(ReEval(Formulita.ToString(), Hoja), Decimales, False, True)
                        Exit Function
                    End If
                    GetCN = Formulita
                    Exit Function


                Catch ex As Exception
                    ' Any exception during rewriting or evaluation yields this fixed message
                    ' instead of a value.
                    GetCN = "Error en fórmula"
                End Try
                Exit Function
            End If

        Else


            ' Without CN calls, arithmetic is evaluated directly. An exception is swallowed, and
            ' the unchanged text is returned at the end.
            If Formulita.IndexOf("+") > -1 Or Formulita.IndexOf("*") > -1 Or Formulita.IndexOf("/") > -1 Then
                Try
                    HojaCalc = Hoja

                    GetCN = Evaluate(Formulita.ToString(), Decimales, False, True)
                    Exit Function
                Catch

                End Try
            Else
                ' Only text that still begins with "=", and not with "=SUM", after the earlier
                ' strip is evaluated here.
                If Not Formulita.StartsWith("=SUM") Then
                    If Formulita.StartsWith("=") Then
                        Try
                            HojaCalc = Hoja

                            Formulita = Evaluate(Formulita, Decimales, False, True)
                        Catch

                        End Try
                    End If
                End If
            End If
        End If
        ' Reached for formulas without CN that were not evaluated, and returns the normalised
        ' text.
        GetCN = Formulita

    End Function

End Class
