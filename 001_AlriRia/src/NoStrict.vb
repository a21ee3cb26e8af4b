' Creates and configures accounting companies in a data folder. It also reads an amortisation
' settings record and VAT-type records from binary files. All three CrearEmpresa overloads end in
' the eleven-/twelve-argument version, which picks a unique file name through GetGoodEmpName and a
' free two-digit company number through CheckAvailable and GetNextNum. It then writes the .nst
' header and either copies a model company's PLANC, DATOS and COSTO files or unpacks an embedded
' chart of accounts. EmpresaPruebas builds on that to make a test company: it adds random named
' third-party and bank accounts through NewNames and CrearCta, then posts generated invoices,
' payments and due-date effects as one tab-separated batch. File access uses the legacy numbered
' handles (FreeFile, FileOpen, FileGet, FilePut, FileClose).
Option Explicit On
Module NoStrict
    ''' <summary>
    ''' One generated third-party account, kept so invoice lines can look up the title and NIF by
    ''' account code through GetDatosCuentas.
    ''' </summary>
    Public Class DatosCuentas
        Public Cuenta As String
        Public Titulo As String
        Public NIF As String
    End Class

    ''' <summary>
    ''' Returns thirteen settings joined by tabs. Position 0 is the configuration mode, positions
    ''' 1–10 are the ConfigAmortX fields, 11 is the per-company element-type setting and 12 is the
    ''' code digit count.
    ''' </summary>
    Public Function GetConfigAmort(conDir As String, ConfigDir As String, comun As String) As String
        Dim sep As String = "00"  'Empresas separadas en config
        Dim arr(12) As String
        ' The mode chooses where the digit-count sidecar file lives. "0" uses the shared ConfigDir
        ' file; any other value uses the per-company file under conDir.
        arr(0) = MainMenu.SharedSubs.GlobalConfig("ConfiguracionAmortizacion", ConfigDir, sep) '0 la configuraracion antigua, 1 es la nueva 
        Dim Conf As ConfigAmortX = New ConfigAmortX
        ' The record itself always comes from conDir through GetConfigAmort1, whatever the mode
        ' says.
        Conf = GetConfigAmort1(conDir, ConfigDir, comun)
        arr(1) = Conf.CodigoAutomatico
        arr(2) = Conf.SumaAnterior
        arr(3) = Conf.Contabilizar
        arr(4) = Conf.CuentaActivo
        arr(5) = Conf.DatosCuentaActivo
        arr(6) = Conf.CuentaAmortizacion
        arr(7) = Conf.DatosCuentaAmortizacion
        arr(8) = Conf.CuentaGastos
        arr(9) = Conf.DatosCuentaGastos
        arr(10) = Conf.DigitosSubtotal
        arr(11) = MainMenu.SharedSubs.GlobalConfig("TipoElementoPorEmpresa", ConfigDir, sep)
        Dim cantDig As String = "10"
        ' The sidecar is the settings file with its extension swapped. For example, with mode "1",
        ' conDir "C:\D\" and comun "07", the path is "C:\D\amort07.CantDigitosCodigo".
        Dim f As String = System.IO.Path.ChangeExtension(IIf(arr(0) = "0", ConfigDir & "amort.nsf", conDir & "amort" & comun & ".nsf"), ".CantDigitosCodigo")
        If IO.File.Exists(f) Then
            cantDig = IO.File.ReadAllText(f).Trim()
        End If
        Dim nCant As Integer
        ' Anything non-numeric or outside 8–10 falls back to "10". So "9" is kept, while "12", ""
        ' or "abc" become "10".
        If Integer.TryParse(cantDig, nCant) = False OrElse nCant < 8 OrElse nCant > 10 Then
            cantDig = "10"
        End If
        arr(12) = cantDig
        Return Join(arr, vbTab)
    End Function
    ''' <summary>
    ''' Reads the whole ConfigAmortX record in one FileGet from the start of amort&lt;comun&gt;.nsf.
    ''' When that file does not exist, it returns the built-in defaults instead, so callers always
    ''' get a filled record.
    ''' </summary>
    Public Function GetConfigAmort1(conDir As String, ConfigDir As String, Optional comun As String = "") As ConfigAmortX
        Dim f As String = conDir & "amort" & comun & ".nsf"
        Dim Conf As ConfigAmortX = New ConfigAmortX
        If Not IO.File.Exists(f) Then
            Return defaultConfig()
        Else
            Dim a0 As Integer
            a0 = FreeFile()
            FileOpen(a0, f, OpenMode.Binary)
            FileGet(a0, Conf)
            FileClose(a0)
            Return Conf
        End If
    End Function

    ''' <summary>
    ''' Builds the defaults for a 10-digit account length. DatosCuentaActivo is 7 zeros, and each
    ''' "28BC" or "68BC" prefix is followed by 6 zeros, giving 10 characters each.
    ''' </summary>
    Private Function defaultConfig() As ConfigAmortX
        Dim conf As ConfigAmortX
        Dim cant = 10
        conf.CodigoAutomatico = 1
        conf.SumaAnterior = 0
        conf.Contabilizar = 0
        conf.CuentaActivo = 2
        Dim zeros = "0000000000"
        conf.DatosCuentaActivo = zeros.Substring(0, cant - 3)
        conf.CuentaAmortizacion = 0
        conf.DatosCuentaAmortizacion = "28BC" & zeros.Substring(0, cant - 4)
        conf.CuentaGastos = 0
        conf.DatosCuentaGastos = "68BC" & zeros.Substring(0, cant - 4)
        conf.DigitosSubtotal = 3
        Return conf
    End Function

    Function GetDescripcion(m As Menu, item As Integer) As String
        Return m.Items(item).Description
    End Function

    ''' <summary>
    ''' Looks up a VAT type in a random-access file whose records have the size of IV. It first
    ''' turns the code into a record number with ValTIVA. If that gives less than 1, it scans the
    ''' records for a matching rate instead. An out-of-range or unreadable record yields a "TIPO NO
    ''' EXISTE" result rather than an exception.
    ''' </summary>
    Public Function GetTipoIva(ByVal TIva As String, ByVal ConfigDir As String, Optional Empresacn As String = "", Optional Datosdir As String = "") As TipoIva
        Dim v As IV = Nothing
        Dim NFile As Integer
        Dim Fich As String
        Dim r As Integer
        Dim i As Integer
        Dim Ret As TipoIva = New TipoIva()
        v.Descripcion = ""
        TIva = TIva.ToUpper()
        Fich = LgVarios.ArchivoTiposdeiva(Empresacn, Datosdir, ConfigDir)
        NFile = FreeFile()
        ' A code followed by a space and text, such as "B3 GENERAL", is cut down to its
        ' two-character key, "B3".
        If InStr(TIva, " ") = 3 Then
            TIva = Left(TIva, 2)
        End If
        ' The record length comes from Len(v), so record numbers passed to FileGet count whole IV
        ' records.
        FileOpen(NFile, Fich, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.Shared, Len(v))
        ' buscar por descripcion
        r = ValTIVA(TIva)
        ' The scan compares each record's Imp with Val(TIva) and takes the first match within 300
        ' records. The matched record number then becomes the type code, formatted as two digits
        ' (record 4 gives "04").
        If r < 1 Then
            For i = 1 To 300
                Try
                    FileGet(NFile, v, i)
                Catch
                    ' Reading past the end of the file stops the scan at record 1, so an unmatched
                    ' rate falls back to the first record.
                    r = 1
                    TIva = Format(r, "00")
                    Exit For
                End Try
                If v.Imp = Val(TIva) Then
                    r = i
                    TIva = Format(r, "00")
                    Exit For
                End If
            Next
        End If
        Try
            ' If record r would end beyond the file length (record size × r > LOF), the type is
            ' reported as missing without a read.
            If Len(v) * r > LOF(NFile) Then
                v.Descripcion = "TIPO NO EXISTE"
                v.Imp = 0
                v.Recargo = 0
                v.ClaveOp = ""
                v.ClaveOp2 = ""
            Else
                FileGet(NFile, v, r)
            End If
        Catch ex As Exception
            v.Descripcion = "TIPO NO EXISTE"
            v.Imp = 0
            v.Recargo = 0
            v.ClaveOp = ""
            v.ClaveOp2 = ""
        End Try
        FileClose(NFile)
        Ret.Descripcion = v.Descripcion
        Ret.Iva = v.Imp
        Ret.Recargo = v.Recargo
        Ret.ClaveOp = v.ClaveOp
        Ret.ClaveOp2 = v.ClaveOp2
        ' Tipo returns the normalised code, which the scan may have rewritten to the record
        ' number.
        Ret.Tipo = TIva
        Return Ret
    End Function


    ''' <summary>
    ''' Maps a code to a record number. Two-character codes starting with a letter map to 100 +
    ''' letter offset × 10 + digit: "A5" gives 105 and "C2" gives 122. Any other code goes through
    ''' Val, so "21" gives 21 and a non-numeric code gives 0.
    ''' </summary>
    Function ValTIVA(ByVal Des As String) As Integer
        Dim TipoIva As Integer
        If Len(Des) <> 2 Then
            ValTIVA = Val(Des)
        ElseIf Asc(Left(Des, 1)) < 65 Then
            ValTIVA = Val(Des)
        Else
            TipoIva = 100 + (Asc(Left(Des, 1)) - 65) * 10 + Val(Right(Des, 1))
            ValTIVA = TipoIva
        End If
    End Function

    ''' <summary>
    ''' Returns the next free company number, or a string starting with "ERROR" when numbers 01–99
    ''' are all taken. CrearEmpresa checks for that prefix.
    ''' </summary>
    Public Function CheckAvailable(EmpName As String, DatosDir As String) As String
        Dim Num As String = GetNextNum(DatosDir)
        If Num = "" Then
            Return "ERROR: No hay espacio para mas empresas en la carpeta."
        End If
        Return Num
    End Function

    ''' <summary>
    ''' Tries numbers 01 to 99 in order and returns the first one that no file in the folder uses.
    ''' It returns "" when all 99 are used.
    ''' </summary>
    Public Function GetNextNum(DatosDir As String, Optional DIRECTORIO As String = "") As String
        Dim temp As String = ""
        Dim Dato As String, Dato1 As String, existe As Boolean, i As Short, Directory As String
        If DIRECTORIO = "" Then Directory = DatosDir Else Directory = DIRECTORIO

        existe = False
        For i = 1 To 99
            Dato1 = Right("0" & i, 2)
            If Len(Directory) = 3 Then
                ' The pattern matches any five-character name followed by the number and any
                ' extension. For example, "?????07.*" matches PLANC07.NSD, so 07 counts as taken.
                Dato = Directory & "?????" & Dato1 & ".*"
            Else
                Dato = Directory & "?????" & Dato1 & ".*"
            End If
            If Len(Dir(Dato)) = 0 Then
                temp = Dato1
                existe = True
                Exit For
            End If
        Next i
        If Not existe Then temp = ""
        Return temp
    End Function

    ''' <summary>
    ''' Parses a "/"-separated option string into the arguments for the full CrearEmpresa. The first
    ''' letter of each item selects the slot. A letter that is missing leaves its slot as Nothing,
    ''' and any other first letter is ignored.
    ''' </summary>
    Function CrearEmpresa(FileName As String, Valores As String, Empresa As String, DatosDir As String, CommonDir As String) As String
        Dim aValores(0 To 6), datos(), Caracter As String, I As Integer
        datos = Split(Valores, "/")
        For I = 0 To UBound(datos)
            Caracter = UCase(Left(datos(I), 1))
            Select Case Caracter
                Case "A"
                    ' Values start at character 3, skipping the key letter and one separator. For
                    ' example, "A=24/N=12345/Z=02" yields year "24", Nivel "12345" and plan "02".
                    aValores(0) = Mid(datos(I), 3, 2)
                Case "N"
                    aValores(1) = Mid(datos(I), 3, 5)
                Case "X"
                    aValores(2) = Mid(datos(I), 3, 4)
                Case "M"
                    aValores(3) = Val(Mid(datos(I), 3, 1))
                Case "P"
                    aValores(4) = Mid(datos(I), 3, 2)
                Case "Z"
                    aValores(5) = Mid(datos(I), 3, 2)
                Case "I"
                    aValores(6) = Mid(datos(I), 3, 1)
            End Select
        Next
        ' Slot order here is year (A), opening (P), IvaIgic (I), plan (Z), Nivel (N), Aux (X),
        ' MonedaBase (M).
        Return CrearEmpresa(FileName, aValores(0), aValores(4), aValores(6), aValores(5), Empresa, aValores(1), aValores(2), aValores(3), DatosDir, CommonDir)
    End Function

    ''' <summary>
    ''' Pads the number to 8 digits and appends the first character from code 65 up to 128 that
    ''' CheckDig accepts. If none is accepted, the 8 digits are returned alone. For example, 7
    ''' becomes "00000007" plus that letter.
    ''' </summary>
    Function CreateNif(num As Integer) As String
        Dim Basico As String
        Dim i As Integer
        Basico = Format(num, "00000000")
        For i = 65 To 128
            If CheckDig(Basico & Chr(i)) Then
                Return Basico & Chr(i)
            End If
        Next
        Return Basico
    End Function

    ''' <summary>
    ''' Linear search that returns the first entry with an equal account code, or Nothing when none
    ''' matches.
    ''' </summary>
    Function GetDatosCuentas(Cuenta As String, Cuentas As List(Of DatosCuentas)) As DatosCuentas
        For Each C In Cuentas
            If C.Cuenta = Cuenta Then
                Return C
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates a test company and fills it with generated data. The values read are year (0),
    ''' VAT/IGIC type (1), type text "XX…=pct" (2), plan (3) and invoice count (4). The whole batch
    ''' is posted at once, and the function returns the company name or the posting error text.
    ''' </summary>
    Function EmpresaPruebas(m As Menu, DatosDir As String, CommonDir As String, ConfigDir As String) As String
        ' The plan index is shifted down by one, so a menu value of 0 becomes -1, which makes
        ' CrearEmpresa copy from the company m.Empresa.
        Dim Ult As String = CInt(m.GetValue(3)) - 1
        Dim empresa As String = CrearEmpresa("Empresa de Pruebas", m.GetValue(0), "01", m.GetValue(1), Ult, m.Empresa, "12345", "0010", "0", DatosDir, CommonDir)
        If empresa.StartsWith("ERROR") Then
            Return empresa
        End If
        Dim Plan As NSFileControl4.NSFile
        Plan = New NSFileControl4.NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(Plan, empresa, "PLANC", DatosDir)
        Dim Buf As String = ""
        Dim I As Integer
        Dim cadenas() = {"43", "40", "41"}
        Dim maxCuentas() = {200, 10, 10}
        Dim m2 As Integer = 0
        Dim Nombre As String = ""
        Dim Cuentas As List(Of DatosCuentas) = New List(Of DatosCuentas)
        ' Creates 200 accounts under prefix 43, 10 under 40 and 10 under 41. Each gets a random
        ' name and a NIF built from a counter that runs 1–220 across all three groups. Each name
        ' gets both a ...00000nnn and a ...10000nnn account, and only the first is remembered in
        ' Cuentas.
        For k = 0 To 2
            I = 0
            For Each item In NewNames(maxCuentas(k))
                Buf = item
                I += 1
                m2 += 1
                Nombre = CreateNif(m2)
                ' Builds a 10-digit code from prefix, five zeros and a three-digit sequence. For
                ' example, the 5th client becomes "4300000005", with twin "4310000005".
                Dim Cta As String = cadenas(k) & "00000" & Format(I, "000")
                CrearCta(Plan, Cta, Buf, "0", Nombre)
                CrearCta(Plan, cadenas(k) & "10000" & Format(I, "000"), Buf, "0", Nombre)
                Dim C As DatosCuentas = New DatosCuentas
                C.Cuenta = Cta
                C.Titulo = Buf
                C.NIF = Nombre
                Cuentas.Add(C)
            Next
        Next
        Dim bancos() As String = {"BBVA", "CENTRAL HISPANO", "LA CAIXA", "CAJA MADRID", "SANTANDER", "CAJA RURAL", "POPULAR", "BANESTO", "BARCLAYS", "BANKINTER", "ING"}
        ' Only the first ten bank names are used, giving accounts 5720000000–5720000009. PTAJEIVA
        ' later picks one of them at random.
        For I = 0 To 9
            CrearCta(Plan, "572000000" & I, bancos(I), "0")
        Next
        CrearCta(Plan, "4720000001", "IVA SOPORTADO", "0")
        CrearCta(Plan, "4770000001", "IVA REPERCUTIDO", "0")
        CrearCta(Plan, "7000000001", "VENTAS", "0")
        CrearCta(Plan, "6000000001", "COMPRAS", "0")
        Plan.CloseDB()
        Dim DIA As Integer = 1
        Dim MES1 As Integer = 0
        Dim NUMFRAS As Integer = m.GetValue(4)
        ' The day advances once every NUMFRAS \ 360 invoices, with a minimum of 1. For example,
        ' 1000 invoices give a step of 2, spreading them across the year. With a step of 1 the
        ' first invoice is already dated day 2.
        Dim DIAA As Integer = NUMFRAS \ 360
        If DIAA < 1 Then DIAA = 1
        Dim MES As Integer = 1
        Dim DIA1 As String = ""
        Dim MES2 As String = ""
        Dim FECHA As String = ""
        Dim ANO As String = m.GetValue(0)
        Dim CONTADOR As String = ""
        Dim BI As Double = 0.0
        Dim IVA As Double = 0.0
        Dim TOTAL As Double = 0.0
        Dim ANT As Integer = 0
        Dim CLAVEAPUN2 As String = ""
        Dim fpago As String = ""
        Dim CUENTACLI As String = ""
        Dim REFAPUN As String = ""
        Dim REFFRA As String = ""
        Dim REF2 As String = ""
        Dim CUENTAEFE As String = ""
        Dim CUENTAIVA As String = ""
        Dim PTAJEIVA As Object = ""
        Dim Concepto As Object = ""
        Dim EMPRESAS As String = ""
        Dim porcentajeEfect As Double = 0.0
        Dim IvaIgic As String = m.GetValue(2)
        EMPRESAS = IvaIgic.Substring(0, 2)
        ' The rate is the text after "=" divided by 100. For example, "01=21" gives EMPRESAS "01"
        ' and porcentajeEfect 0.21.
        porcentajeEfect = IvaIgic.Substring(IvaIgic.IndexOf("=") + 1) * 0.01
        Dim cTipoFact As String = IIf(m.GetValue(0) = "0", "R", "C")
        Dim FactSb As New System.Text.StringBuilder
        For I = 1 To NUMFRAS
            If I Mod DIAA = 0 Then
                DIA += 1
            End If
            MES1 = MES
            ' The month rolls over when the day passes its month's length, with February fixed at
            ' 28 days. December rolls back to January of the same year.
            Select Case MES
                Case 2
                    If (DIA > 28) Then
                        DIA = 1
                        MES += 1
                    End If
                Case 1, 3, 5, 7, 8, 10, 12
                    If (DIA > 31) Then
                        DIA = 1
                        MES += 1
                    End If
                Case 4, 6, 9, 11
                    If (DIA > 30) Then
                        DIA = 1
                        MES += 1
                    End If
            End Select
            If MES = 13 Then MES = 1
            If MES = 0 Then MES = 1
            MES1 = MES
            MES2 = MES.ToString
            If MES2.Length = 1 Then MES2 = "0" & MES2
            DIA1 = DIA.ToString
            If DIA1.Length = 1 Then DIA1 = "0" & DIA1

            FECHA = DIA1 & "/" & MES2 & "/" & ANO
            ANT += 1
            ' The entry counter wraps to 1 after 999999 and is zero-padded to six digits, so 42
            ' becomes "000042".
            If ANT > 999999 Then ANT = 1
            CONTADOR = Right("000000" & LTrim(Str(ANT)), 6)
            Dim aleatorio As Double
            ' Builds a random amount from the GetRnd bytes as decimal text. Element 0 is never
            ' filled by GetRnd, so the text starts with "0". For example, 0,17,5,42 gives
            ' "017542", which is cut to "01754" and becomes 17.54.
            Do
                Dim alea As String = ""
                Dim bytesRnd = GetRnd(4)
                For b = 0 To 3
                    alea &= bytesRnd(b)
                Next
                If alea.Length > 5 Then alea = alea.Substring(0, 5)
                aleatorio = CDbl(alea) * 0.01
            Loop Until aleatorio < 10000 And aleatorio > 0
            ' BI holds the tax amount (net × rate), and TOTAL is net plus tax, both passed through
            ' RoundD at 2 decimals.
            BI = RoundD(aleatorio * porcentajeEfect, 2)
            TOTAL = RoundD((aleatorio + BI), 2)
            ' The client suffix is 1–99, padded to three digits. For example, Rnd 0.42 gives "042"
            ' and account "4300000042". That is always one of the first 99 clients created above,
            ' so the lookup below finds it.
            CLAVEAPUN2 = Int(Rnd() * 100)
            If CLAVEAPUN2 = "0" Then CLAVEAPUN2 = "1"
            CLAVEAPUN2 = Right("00" & LTrim(Str(CLAVEAPUN2)), 3)
            fpago = "1"
            CUENTACLI = "4300000" + CLAVEAPUN2
            CUENTAEFE = "4310000" + CLAVEAPUN2
            REFAPUN = "Factura No. " & Str(I)
            REFFRA = "Fra." & Str(I) & " " & CUENTACLI
            REF2 = "Pago Fra." & Str(I) & " " & CUENTACLI
            Concepto = "Pago Fra." & Str(I)

            PTAJEIVA = "57200000" & Right("0" & LTrim(Str(Int(Rnd() * 10))), 2)
            CUENTAIVA = "4770000001"
            Dim cc = GetDatosCuentas(CUENTACLI, Cuentas)
            ' Each invoice posts a client debit for TOTAL, a sales credit for the net amount, a
            ' tax credit and an @IVA01 register line. The whole batch is sent to GrabaContaSec in
            ' one go.
            FactSb.Append(CUENTACLI & vbTab & FECHA & vbTab & CONTADOR & vbTab & REFAPUN & vbTab & 1 & vbTab & TOTAL & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
            FactSb.Append("7000000001" & vbTab & FECHA & vbTab & CONTADOR & vbTab & REFFRA & vbTab & 2 & vbTab & -aleatorio & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
            FactSb.Append(CUENTAIVA & vbTab & FECHA & vbTab & CONTADOR & vbTab & REFFRA & vbTab & 2 & vbTab & -BI & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
            FactSb.Append("@IVA01" & vbTab & CUENTACLI & vbTab & cc.Titulo & vbTab & cc.NIF & vbTab & I & vbTab & aleatorio & vbTab & EMPRESAS & vbTab & CONTADOR & vbTab & "00" & vbTab & CUENTAIVA & vbTab & cTipoFact & vbTab & FECHA & vbTab & "0" & vbTab & porcentajeEfect * 100 & vbTab & "0" & vbTab & 0 & vbTab & FECHA & vbTab & I & vbCrLf)
            ' Every third invoice is settled by bill of exchange under its own entry number. The
            ' client is credited against the 431 twin account, and three @EFECT due dates split
            ' the total.
            If I Mod 3 = 0 Then
                ANT += 1
                If ANT > 999999 Then ANT = 1
                CONTADOR = Right("000000" & LTrim(Str(ANT)), 6)
                FactSb.Append(CUENTAEFE & vbTab & FECHA & vbTab & CONTADOR & vbTab & REF2 & vbTab & 1 & vbTab & TOTAL & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
                FactSb.Append(CUENTACLI & vbTab & FECHA & vbTab & CONTADOR & vbTab & Concepto & vbTab & 2 & vbTab & -TOTAL & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
                ' The first two instalments are the whole-unit third, and the last takes the
                ' remainder. For example, TOTAL 21.22 gives 7, 7 and 7.22.
                BI = RoundD(Int((TOTAL / 3)), 2)
                IVA = RoundD((TOTAL - (BI * 2)), 2)
                Dim Arr = {BI, BI, IVA}
                ' Day, month and year are read back from the dd/mm/yy positions of FECHA to start
                ' the due-date sequence.
                Dim ANO2 As Integer = Mid(FECHA, 1, 2)
                Dim MES6 As Integer = Mid(FECHA, 4, 2)
                Dim A3 As Integer = Mid(FECHA, 7, 2)
                For j = 1 To 3
                    ' Due dates fall on the same day in each of the next three months, rolling
                    ' into the next year after December. In February the day is capped at 28,
                    ' in 30-day months at 30, and the cap stays for the later months.
                    MES6 = MES6 + 1
                    If MES6 = 13 Then
                        MES6 = 1
                        A3 += 1
                    End If
                    If MES6 = 2 And ANO2 > 28 Then ANO2 = 28
                    If (MES6 = 4 Or MES6 = 6 Or MES6 = 9 Or MES6 = 11) And ANO2 > 30 Then ANO2 = 30
                    Dim DIA6 As String = Format(ANO2, "00") & "/" & Format(MES6, "00") & "/" & Format(A3, "00")
                    FactSb.Append("@EFECT" & vbTab & DIA6 & vbTab & CUENTAEFE & vbTab & cc.Titulo & vbTab & "01" & vbTab & vbTab & Arr(j - 1) & vbTab & "0" & vbTab & FECHA & vbTab & CONTADOR & vbCrLf)
                Next
            Else
                ' The other invoices are paid from a random bank account within the same entry
                ' number.
                FactSb.Append(PTAJEIVA & vbTab & FECHA & vbTab & CONTADOR & vbTab & Concepto & vbTab & 1 & vbTab & TOTAL & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
                FactSb.Append(CUENTACLI & vbTab & FECHA & vbTab & CONTADOR & vbTab & Concepto & vbTab & 2 & vbTab & -TOTAL & vbTab & fpago & vbTab & MES1 & vbTab & I & vbCrLf)
            End If
        Next
        Dim GW As WSGrabarAsiento = New WSGrabarAsiento(ConfigDir, DatosDir, empresa, False)
        Dim res = GW.GrabaContaSec(FactSb.ToString, False, False, "", "")
        If res.Contains("ERROR") Then
            Return res
        Else
            Return empresa
        End If
    End Function

    ''' <summary>
    ''' Appends one chart-of-accounts record, setting code (field 1), title (field 2), level (field
    ''' 3) and NIF (field 14).
    ''' </summary>
    Public Sub CrearCta(Plan As NSFileControl4.NSFile, Cuenta As String, Titulo As String, Optional Nivel As String = "0", Optional NIF As String = "")
        Plan.AddNew()
        Plan.KField(1, 0) = Cuenta
        Plan.KField(2, 0) = Titulo
        Plan.KField(3, 0) = Nivel
        Plan.KField(14, 0) = NIF
        Plan.Update()
    End Sub

    ''' <summary>
    ''' Returns an array with bytes+1 elements. Only indices 1..bytes are filled, each with a random
    ''' value from 1 to Max, and index 0 stays 0.
    ''' </summary>
    Private Function GetRnd(bytes As Integer, Optional Max As Integer = 62) As Byte()
        Dim Ret(bytes) As Byte
        Dim B(100) As Byte
        Dim RndGen = New System.Security.Cryptography.RNGCryptoServiceProvider
        Dim I, j As Integer
        ' Out-of-range bytes are discarded and fresh batches of 100 are drawn until enough values
        ' are kept. j carries over between batches.
        Do
            RndGen.GetBytes(B)
            For I = 1 To 100
                If B(I) >= 1 AndAlso B(I) <= CByte(Max) Then
                    j += 1
                    Ret(j) = B(I)
                    If j = bytes Then Exit For
                End If
            Next
        Loop While j <> bytes
        Return Ret
    End Function

    ''' <summary>
    ''' Builds each name from a first name and two surnames chosen with values 1–30. Index 0 of each
    ''' 31-entry list is therefore never picked.
    ''' </summary>
    Public Function NewNames(Numero As Integer) As Collection
        Dim apellido = getApellidos()
        Dim nombre = getNombres()
        Dim names As Collection = New Collection
        Dim n1 As Byte()
        For I = 1 To Numero
            n1 = GetRnd(4, 30)
            names.Add(nombre(n1(1)) & " " & apellido(n1(2)) & " " & apellido(n1(3)))
        Next
        Return names
    End Function

    Public Function getApellidos() As String()
        Return {"Perez", "Rodriguez", "Gomez", "Gonzalez", "Ramirez", "Alfonso", "Alvarez", "Benitez", "Suarez", "Guerra", "Herrera", "Diaz", "Hernandez", "Gutierrez", "Cabrera", "Cortéz", "Córdoba", "Perez", "Garcia", "Albertos", "Ruiz", "Guillén", "Acosta", "Reyes", "Bueno", "Palacios", "Avero", "Castro", "Herrera", "Palacios", "Rodriguez"}
    End Function

    Public Function getNombres() As String()
        Return {"Juan", "Alberto", "Benito", "Carlos", "Domingo", "Eduardo", "Francisco", "Gonzalo", "Hipolito", "Ignacio", "Javier", "Lorenzo", "Manuel", "Norberto", "Orlando", "Pedro", "Raul", "Samuel", "Timoteo", "Ubaldo", "Vicente", "Wilfredo", "Xavier", "Yonatan", "Zenobio", "Juan Carlos", "Jose Manuel", "Juan Alberto", "Juan Pedro", "Jose Maria", "Simon"}
    End Function

    ''' <summary>
    ''' Creates a company from menu values: name (0), opening (1), year (2), VAT/IGIC (3) and plan
    ''' (4). The menu option chooses the regimen. The plan value is shifted down by one, so 0 means
    ''' copy from m.Empresa.
    ''' </summary>
    Public Function CrearEmpresa(m As Menu, DatosDir As String, CommonDir As String) As String
        Dim Ult As String = CInt(m.GetValue(4)) - 1
        Dim ElRegimen = "NO_APLICA"
        Dim opc = m.GetOption()
        Select Case opc
            Case 1
                ElRegimen = "SII"
            Case 2
                ElRegimen = "VERIFACTU"
            Case 3
                ElRegimen = "NOVERIFACTU"
            Case 4
                ElRegimen = "AUTONOMOS"
            Case Else
                ElRegimen = "NO_APLICA"
        End Select
        ' The opening value is normalised to two digits, so "1" becomes "01".
        Return CrearEmpresa(m.GetValue(0).Trim(), m.GetValue(2), Format(Val(m.GetValue(1)), "00"), m.GetValue(3), Ult, m.Empresa, "12345", "0010", "0", DatosDir, CommonDir, ElRegimen)
    End Function

    ''' <summary>
    ''' Returns the name unchanged if its .nst file is free. Otherwise it adds "~n" with the
    ''' smallest free n: if Demo and Demo~1 exist, it returns "Demo~2".
    ''' </summary>
    Public Function GetGoodEmpName(DatosDir As String, fileName As String) As String
        If Not IO.File.Exists(DatosDir & fileName & ".nst") Then
            Return fileName
        End If
        Dim i = 0
        Do
            i += 1
        Loop While IO.File.Exists(DatosDir & fileName & "~" & i & ".nst")
        Return fileName & "~" & i
    End Function

    ''' <summary>
    ''' Creates the company header file DatosDir&lt;name&gt;.nst and its tables. PlanContable -1
    ''' with a model copies the model's files; other values load the embedded plan of that number.
    ''' The return value is the final name, or text starting with "ERROR".
    ''' </summary>
    Public Function CrearEmpresa(FileName As String, Año As String, Apertura As String, IvaIgic As String, PlanContable As String, EmpresaModelo As String, Nivel As String, Aux As String, MonedaBase As String, DatosDir As String, CommonDir As String, Optional Elregimen As String = "") As String
        FileName = GetGoodEmpName(DatosDir, FileName)
        If IO.File.Exists(DatosDir & FileName & ".nst") Then Return "ERROR:El nombre de empresa ya existe"
        Dim Datos As XTotal = Nothing
        Dim XX As Tot2 = Nothing
        Dim DatosComun As XTotal = Nothing
        Dim Comun As String = ""
        Dim ret As Integer = CInt(Val(PlanContable))
        ' With a model, its header record seeds Datos. Its number (Comun) locates the model's data
        ' files, and its .nst is copied as the starting file.
        If ret = -1 AndAlso Not EmpresaModelo = "" Then
            Dim Fichero As Integer
            Fichero = FreeFile()
            FileOpen(Fichero, DatosDir & EmpresaModelo & ".nst", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
            FileGet(Fichero, DatosComun, 1)
            Comun = DatosComun.Comun
            FileClose(Fichero)
            Datos = DatosComun
            FileCopy(DatosDir & EmpresaModelo & ".nst", DatosDir & FileName & ".nst")
        End If
        ' These resets are applied in both paths, so values copied from the model are cleared
        ' here.
        Datos.AcreedorPresu = 0
        Datos.ACTUALIZADO = ""
        Datos.Analitica = 0
        Datos.ArchivoMonedaBase = MonedaBase 'Euro=0, MonedaBase=1
        Datos.AUTOMATICO = ""
        Datos.aux = ""
        Datos.Canal = 0
        Datos.CanalActivo = ""
        Datos.CanalAlfa = 0
        Datos.CarteraUltimaPenultima = 0
        Datos.CLAVE4 = ""
        Datos.Comun = ""
        Datos.Contador1 = 0
        Datos.Contador2 = 0
        Datos.Contador3 = 0
        Datos.ContadorAnalitica = ""
        Datos.CuentaCanal = ""
        Datos.DIARIO_COLOR = 0
        Datos.EFECTOS1 = "401"
        Datos.EFECTOS2 = "431"
        Datos.FechaLimite = ""
        Datos.MinutosDesdeUltimaCopia = 0
        Datos.MostrarEmpresas = 0
        Datos.nivel = ""
        Datos.NuevaAmort = 0
        Datos.NULL3 = ""
        Datos.NUM_DIARIO = 0
        Datos.PresupuestoAnalitico = 0
        Datos.Referencia = 0
        ' The company number is allocated only after the header is prepared. It is stored in
        ' Comun, and it forms the data file names, such as PLANC07.NSD.
        Dim SS As String = CheckAvailable(FileName, DatosDir)
        If SS.StartsWith("ERROR") Then
            Return SS
        End If
        Datos.Comun = SS
        Datos.nivel = Nivel
        Datos.aux = Aux
        Datos.Año = Año
        Dim S = Apertura
        Datos.mes = S
        Datos.Apertura = S
        Datos.IvaIgic = IvaIgic
        Datos.apuntes = 0
        Datos.PAGINAS = 0
        Datos.CARGOSA = 0#
        Datos.ABONOSA = 0#
        Datos.CARGOSD = 0#
        Datos.ABONOSD = 0#
        Datos.BORRADOR = "0"
        Datos.LINEAS = "66"
        Datos.COMPRIMIDO = "15"
        Datos.CHECK = "0"
        Datos.PASSWORD1 = "    "
        Datos.PASSWORD2 = "    "
        Datos.AUTOMATICO = "0'"
        Datos.AVISOS = "0"
        Datos.DOCUMENTO = "000000"
        Dim a1 As Integer
        a1 = FreeFile()
        If Not System.IO.Directory.Exists(DatosDir) Then System.IO.Directory.CreateDirectory(DatosDir)
        ' The header goes at byte 1 and the Tot2 block at byte 513. Both writes go into the same
        ' handle, which is opened with LockReadWrite.
        FileOpen(a1, DatosDir & FileName & ".nst", OpenMode.Binary, OpenAccess.Write, OpenShare.LockReadWrite)
        FilePut(a1, Datos, 1)
        XX.capital_social = 0.0
        XX.CP = ""
        XX.direccion = ""
        XX.nif = ""
        XX.poblacion = ""
        XX.Provincia = ""
        XX.Ref = ""
        FilePut(a1, XX, 513)

        If ret = -1 Then
            If Not EmpresaModelo = "" Then
                Try
                    Dim d As String
                    d = "PLANC"
                    ' Copies the model's chart, data and cost files, in both .NSD and .nsc form,
                    ' from the model number to the new number.
                    FileCopy(DatosDir & d & Comun & ".NSD", DatosDir & d & SS & ".NSD")
                    FileCopy(DatosDir & d & Comun & ".nsc", DatosDir & d & SS & ".nsc")
                    d = "DATOS"
                    FileCopy(DatosDir & d & Comun & ".NSD", DatosDir & d & SS & ".NSD")
                    FileCopy(DatosDir & d & Comun & ".nsc", DatosDir & d & SS & ".nsc")
                    d = "COSTO"
                    FileCopy(DatosDir & d & Comun & ".NSD", DatosDir & d & SS & ".NSD")
                    FileCopy(DatosDir & d & Comun & ".nsc", DatosDir & d & SS & ".nsc")
                    If Err.Number <> 0 Then
                        Err.Raise(50000, , Err.Description)
                    End If
                    ' The model's level and auxiliary settings are restored after the earlier
                    ' reset, and the opening totals are zeroed before the header is rewritten.
                    Datos.nivel = (DatosComun.nivel)
                    Datos.aux = (DatosComun.aux)
                    Datos.CARGOSA = (0.0#)
                    Datos.ABONOSA = (0.0#)
                    FilePut(a1, Datos, 1)
                    FileClose(a1)
                    ' ZERO_IT runs on the copied chart after the header handle is closed.
                    ZERO_IT(FileName, DatosDir, "PLANC")
                Catch ex As Exception
                    ' FileClose with no arguments closes every open numbered file, including the
                    ' header handle.
                    FileClose()
                    Return "ERROR: Al crear nueva empresa: " & ex.ToString
                End Try
            End If
        Else
            Dim Files As String = Format(ret, "00")
            ' The handle is released before PutTotal works on the same .nst path, because it was
            ' opened with LockReadWrite.
            FileClose(a1)
            Dim B1 As Byte(), B2 As Byte()
            ' The plan number picks an embedded resource pair. For example, plan 2 loads
            ' "planc02.NSd" and "planc02.NSc".
            B1 = MainMenu.SharedSubs.LoadBinaryResource("planc" + Files + ".NSd")
            B2 = MainMenu.SharedSubs.LoadBinaryResource("planc" + Files + ".NSc")
            System.IO.File.WriteAllBytes(DatosDir & "PLANC" & SS & ".NSD", B1)
            System.IO.File.WriteAllBytes(DatosDir & "PLANC" & SS & ".nsc", B2)
            Dim Parametros() As String
            ' IvaIgic "0" uses the 472/477 VAT accounts. Any other value uses 4727/4777, and the
            ' remaining four settings are the same.
            If IvaIgic = "0" Then
                Parametros = {"472", "400,410", "600", "477", "430", "700"}
            Else
                Parametros = {"4727", "400,410", "600", "4777", "430", "700"}
            End If
            For I As Integer = 0 To UBound(Parametros)
                PutTotal("IVA" & (I + 1), Parametros(I), DatosDir & FileName & ".nst")
            Next
            PutTotal("EFECTOS1", "401", DatosDir & FileName & ".nst")
            PutTotal("EFECTOS2", "431", DatosDir & FileName & ".nst")
            PutTotal("PRESUDEUDOR", "6", DatosDir & FileName & ".nst")
            PutTotal("PRESUACREEDOR", "7", DatosDir & FileName & ".nst")
            PutTotal("NIVELESCOSTO", "1234510", DatosDir & FileName & ".nst")
        End If
        FileClose(a1)
        ' Each of the ten tables, EXTRA through RET01, is opened once under the new name and
        ' closed again.
        Dim NSF As NSFileControl4.NSFile = New NSFileControl4.NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "EXTRA", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "PLANC", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "DATOS", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "EFECT", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "PRESU", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "ANALI", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "COSTO", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "IVA01", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "PLANA", DatosDir)
        NSF.CloseDB()
        MainMenu.SharedSubs.OpenTable(NSF, FileName, "RET01", DatosDir)
        NSF.CloseDB()
        ' The regimen setting is written only when one was passed and the year value is 26 or
        ' more. EmpresaPruebas passes none.
        If Elregimen.Trim <> "" And Val(Año) >= 26 Then
            If Trim(Elregimen) = "" Then Elregimen = "NO_APLICA"
            PUT_TOTAL("REGIMEN", Elregimen, DatosDir & FileName & ".nst")
        End If
        Return FileName
    End Function

    ''' <summary>
    ''' Walks every record of the table and sets fields 12 and 13 to "0" in all 15 slots (0–14). It
    ''' always returns "".
    ''' </summary>
    Function ZERO_IT(ByVal FileName As String, DatosDir As String, Optional ByVal Arch As String = "PLANC") As String
        Dim NSF As NSFileControl4.NSFile = New NSFileControl4.NSFile("", "", False)
        MainMenu.SharedSubs.OpenTable(NSF, FileName, Arch, DatosDir)
        NSF.MoveFirst()
        While Not NSF.Eof
            NSF.Edit()
            For C = 0 To 14
                NSF.KField(12, C) = "0"
                NSF.KField(13, C) = "0"
            Next
            NSF.Update()
            NSF.MoveNext(True)
        End While
        NSF.CloseDB()
        Return ""
    End Function
    ''' <summary>
    ''' Dumps a table as tab-separated text. The header line is built from the key-field mapping,
    ''' followed by one line per record with fields 1..FieldCount. The table is closed when done.
    ''' </summary>
    Function LoadNSF(NSF As NSFileControl4.NSFile) As String
        Dim SB As New System.Text.StringBuilder()
        Const N_CAMPOS As Integer = 99
        Dim VECTOR(0 To N_CAMPOS) As Integer, i As Integer
        With NSF
            For i = 1 To N_CAMPOS
                ' Builds the inverse map: VECTOR(field number) holds the key index i whose
                ' GetKeyField returned that field. Positions with no key index stay 0.
                VECTOR(.GetKeyField(i)) = i
            Next
            For i = 1 To NSF.FieldCount
                SB.Append(VECTOR(i) & Chr(9)) 'nombre del campo clave i
            Next
            SB.Append(vbCrLf)  '0d - chr$(13) + chr$(10)
            .MoveFirst()
            Do While Not .Eof
                For i = 1 To NSF.FieldCount
                    SB.Append(NSF.Fields(i) & Chr(9))
                Next
                SB.Append(vbCrLf)
                .MoveNext(True)
            Loop
            .CloseDB()
            NSF = Nothing
        End With
        Return SB.ToString()
    End Function
End Module
