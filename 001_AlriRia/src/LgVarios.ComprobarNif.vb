Imports System.Runtime.InteropServices
Imports System.Text
Imports Newtonsoft.Json
Imports Syncfusion.XlsIO
Imports System.Web.Script.Serialization
Imports NSFileControl4
Imports AlriRia.LibPublica3.BasicasSQL
Imports AlriRia.MainMenu.SharedSubs
Imports System.Web
Imports System.Runtime.Serialization.Json
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports Infragistics.Excel
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Reflection
Imports AlriRia.Auditoria
Imports System.Xml.Serialization
Imports AlriRia.Instrucciones.InstruccionConsejo
Imports AlriRia.Instrucciones.InstruccionesClass
Imports NSFileControl4.LibNSFileControlGlobal
Imports System.Web.Services.Description
Imports System.Text.Json.Nodes
Imports System.Web.UI
Imports System.Globalization.CultureInfo

Partial Module LgVarios

    Public Function direccion(ByVal DIRE As String) As String
        'Separar la dirección en tipo de via y la calle
        Tipovia = ""
        DIRE = QUITAR_ACENTOS(DIRE)
        ' Longer prefixes are tested first so a short form does not consume a longer word.
        ' URBANIZACION must win over URB, and CTRA. over CTRA, or the dot would be left in the
        ' street.
        Select Case Left(DIRE, 12)
            Case "URBANIZACION" : Tipovia = "URB" : Return Mid(DIRE, 13)
        End Select
        Select Case Left(DIRE, 8)
            Case "TRAVESIA"
                Tipovia = "TRVA" : Return Mid(DIRE, 9)
            Case "POLIGONO"
                Tipovia = "POLIG" : Return Mid(DIRE, 9)
        End Select
        Select Case Left(DIRE, 6)
            Case "CAMINO"
                Tipovia = "CMNO" : Return Mid(DIRE, 7)
            Case "POLIG."
                Tipovia = "POLIG" : Return Mid(DIRE, 7)
            Case "PARQUE"
                Tipovia = "PQUE" : Return Mid(DIRE, 7)
            Case "RONDA " : Tipovia = "RONDA" : Return Mid(DIRE, 7)
        End Select
        Select Case Left(DIRE, 5)
            Case "AVDA.", "AVDA,"
                Tipovia = "AVDA" : Return Mid(DIRE, 6)
            Case "CTRA.", "CRTA."
                Tipovia = "CTRA" : Return Mid(DIRE, 6)
            Case "CMNO."
                Tipovia = "CMNO" : Return Mid(DIRE, 6)
            Case "CALLE"
                Tipovia = "CALLE" : Return Mid(DIRE, 6)
            Case "PASEO"
                Tipovia = "PASEO" : Return Mid(DIRE, 6)
            Case "PLAZA"
                Tipovia = "PLAZA" : Return Mid(DIRE, 6)
            Case "PQUE."
                Tipovia = "PQUE" : Return Mid(DIRE, 6)
            Case "URBA."
                Tipovia = "URB" : Return Mid(DIRE, 6)
        End Select
        Select Case Left(DIRE, 4)
            Case "CTRA", "CRTA"
                Tipovia = "CTRA" : Return Mid(DIRE, 5)
            Case "CMNO"
                Tipovia = "CMNO" : Return Mid(DIRE, 5)
            Case "URB."
                Tipovia = "URB" : Return Mid(DIRE, 5)
            Case "AVD.", "AVDA"
                Tipovia = "AVDA" : Return Mid(DIRE, 5)
            Case "POL.", "P.I."
                Tipovia = "POLIG" : Return Mid(DIRE, 5)
        End Select
        Select Case Left(DIRE, 3)
            Case "AV ", "AV.", "AVD"
                Tipovia = "AVDA" : Return Mid(DIRE, 4)
            Case "CL ", "CL,", "C/."
                Tipovia = "CALLE" : Return Mid(DIRE, 4)
            Case "UR.", "URB"
                Tipovia = "URB" : Return Mid(DIRE, 4)
            Case "PZ."
                Tipovia = "PLAZA" : Return Mid(DIRE, 4)
            Case "CR."
                Tipovia = "CTRA" : Return Mid(DIRE, 4)
            Case "P.I"
                Tipovia = "POLIG" : Return Mid(DIRE, 4)
        End Select
        Select Case Left(DIRE, 2)
            Case "C/"
                Tipovia = "CALLE" : Return Mid(DIRE, 3)
            Case "PZ"
                Tipovia = "PLAZA" : Return Mid(DIRE, 3)
        End Select
        ' When no prefix matches, the type defaults to CALLE and the whole address is returned.
        ' The remainders returned above keep any leading space, so CALLE MAYOR gives " MAYOR".
        Tipovia = "CALLE"
        Return DIRE
    End Function
    Public Function m_ComprobarNif(ByVal Nif As String) As [Boolean]
        Dim LAVAL As Integer
        Dim RL As Boolean
        Nif = m_CleanNIF(Nif)
        RL = False
        'Valores Nif superior a 8 caracteres
        If Len(Nif) < 8 Then Return False
        ' The ES prefix is dropped so Spanish numbers are validated by their check character.
        If Left(Nif, 2) = "ES" Then Nif = Mid(Nif, 3)
        Select Case Left(Nif, 2)
            'Para poder tener más precisión en la validación de los
            'NIFs de la UE te tengo que indicar
            'intracomunitarios (en sustitución de las siglas EX
            'utilizadas actualmente)
            '(Bélgica) BE0123 ó BE-123 ó BE/123
            '(Alemania) DE+ 0123456789
            '(Países Bajos) NL 0123456789B01
            '(Reino Unido) GBA1234567 ó GBA12345678
            '(Irlanda) IRA1234567B
            Case "AT", "BE", "BG", "CY", "CZ", "DE", "DK", _
                "EE", "EL", "FI", "FR", "GB", "HU", _
                "IE", "IT", "LT", "LU", "LV", "MT", "NL", "PL", _
                "PT", "RO", "SE", "SI", "SK", "EU"
                ' Other EU country prefixes are accepted on the prefix alone, with no check digit
                ' validated.
                RL = True
            Case Else
                If Left(Nif, 2) = "ES" Then Nif = Mid(Nif, 3)
                ' The first character decides the scheme: 48-57 is a digit (DNI), 88-90 is X, Y or
                ' Z, and 65-87 is A to W.
                LAVAL = Asc(Left(Nif, 1))
                If LAVAL >= 48 And LAVAL <= 57 Then 'Es un números (Dni)
                    ' A DNI must be exactly 9 characters after cleaning, or RL stays False.
                    If Len(Nif) = 9 Then
                        RL = CheckDig(Nif)

                    End If
                ElseIf LAVAL = 88 Or LAVAL = 89 Or LAVAL = 90 Then 'Es una X ó Y ó Z
                    'Los NIF de extranjeros son sustituidos por Z[1-9]{7}D de forma
                    'obligatoria, y de forma optativa son sustituidos por X[1-9]{7}D e
                    'Y[1-9]{7}D. Los valores Z se estrenaron en 2008.
                    RL = CheckDig(Asc(Left(Nif, 1)) - 88 & Mid(Nif, 2))
                    ' The call above maps X, Y and Z to 0, 1 and 2, so Y1234567X is checked as
                    ' 11234567X. If that fails, the letter is retried as 0.
                    If RL = False Then
                        RL = CheckDig("0" + Mid(Nif, 2))
                    End If
                ElseIf LAVAL >= 65 And LAVAL <= 87 Then 'Es una letra que va de la A hasta la W
                    'Con numero (Cif cliente.)
                    RL = CalculaCIF(Nif)
                    If RL = False Then
                        'Con seguida de  los caracteres generales
                        Select Case Left(Nif, 1)
                            ' R, W and N codes that fail the normal check are retried as Q, which
                            ' accepts the letter form of the control character.
                            Case "R", "W", "N"
                                'Marcamos el caracter especial
                                Mid(Nif, 1, 1) = "Q"
                                RL = CalculaCIF(Nif)
                        End Select
                    End If
                End If
        End Select
        Return RL
    End Function
    Private Function m_CleanNIF(ByVal Nif As String) As String
        Dim Cadena As String = ""
        Dim LAVAL As Integer
        Dim i As Integer
        Nif = UCase(Trim(Nif))
        For i = 1 To Len(Nif)
            LAVAL = Asc(Mid(Nif, i, 1))
            ' And binds before Or, so this keeps only ASCII digits and A to Z. Spaces, hyphens,
            ' slashes and accented letters are removed.
            If LAVAL >= 48 And LAVAL <= 57 Or LAVAL >= 65 And _
                LAVAL <= 90 Then Cadena = Cadena + Mid(Nif, i, 1)
        Next i
        Return Cadena
    End Function
    Public Function CalculaCIF(ByVal StrVal As String) As Boolean
        ' Any conversion error, such as a letter in the middle digits, ends in False through
        ' ErrorTratar.
        On Error GoTo ErrorTratar

        ' Limpiar NIF de posibles guiones
        Dim Nif As String = Replace(StrVal, "-", "")

        ' Comprobar que el código tiene 9 dígitos
        If Len(Nif) < 9 Then
            Return False
        Else

            Dim Control As String ' Caracter de control
            Dim CodControl As String ' Código de control obtenido
            Dim CifCalc As String ' Código de control calculado
            Dim Temp As String ' Variable temporal
            Dim Parcial As Double ' Suma parcial de dígitos pares
            Dim Suma As Long ' Total de la suma de dígitos
            Dim i As Integer ' Variable contador
            ' Calcula LA primera parte validada por el control
            ' resultante de sumar los dígitos pares
            ' ahora suma los digitos pares
            Control = Mid(Nif, 1, 1)
            CodControl = Mid(Nif, Len(Nif), 1)
            ' Temp holds the characters between the first and the last. For a 9-character code
            ' that is the 7 middle digits.
            Temp = Mid(Nif, 2, Len(Nif) - 2)
            ' Suma de dígitos pares
            For i = 2 To Len(Temp)
                Parcial = Parcial + CInt(Mid(Temp, i, 1))
                ' Together with Next, this manual increment makes the loop step by 2. Here it
                ' reads positions 2, 4 and 6 of Temp.
                i = i + 1
            Next i
            ' Multiplica por 2 los dígitos impares
            Dim vPar() As String
            ' There are five slots, but only four are filled and summed below: positions 1, 3, 5
            ' and 7 of Temp, each doubled.
            ReDim vPar(4)
            Dim P As Long
            Dim Par As Double, Impar As Double
            ' Bucle para multiplicar por 2
            ' cada dígito impar del NIF
            ' para calcular la suma de los
            ' dígitos de cada resultado
            i = 0
            P = 0
            For i = 1 To Len(Temp)
                Par = CInt(Mid(Temp, i, 1)) * 2
                vPar(P) = Par
                P = P + 1
                i = i + 1
            Next i
            For P = 0 To UBound(vPar) - 1
                Temp = vPar(P)
                ' A two-digit product adds its digits, so 7*2=14 counts as 1+4=5. Par is reset to
                ' 0 for one-digit products.
                Impar = Int(Mid(Temp, 1, 1))
                ' Calcular la suma de los dígitos
                If Len(Temp) = 2 Then
                    Par = Int(Mid(vPar(P), 2, 1))
                End If
                If Len(Temp) = 1 Then
                    Par = 0
                End If
                Impar = Impar + Par
                ' Suma parcial
                Suma = Suma + Impar
            Next P


            ' Calcular dígito de control
            Temp = Str(Suma + Parcial)
            ' Str gives a leading space, so only the last character, the units digit of the total,
            ' is kept. For middle digits 1234567: even 2+4+6=12, odd 2+6+1+5=14, total 26, so 6 is
            ' kept and CifCalc is 4.
            Temp = Right(Temp, 1)
            CifCalc = 10 - CInt(Temp)
            ' Si cif calculado = 10 , cif = 0
            If CInt(CifCalc) = 10 Then CifCalc = 0

            ' Si es cif de empresa del estado o privada
            Dim vLetras() As String
            ReDim vLetras(26) ' Array de letras
            ' Rellenar array con las letras
            For i = 1 To UBound(vLetras)
                vLetras(i) = Chr(64 + i) ' Rellenar letras
            Next i
            ' ************************************************
            ' * Las sociedades anónimas, cooperativas de crédito, fundaciones de competencia estatal
            ' *  , Agrupaciones de Interes económico, uniones temporales de empresas...
            ' *  , en el caso de Las Sociedades limitadas laboratorales y las asociaciones del estado,
            ' *  el dígito de control debe estar en orden numérico.
            ' * Para las empresas de constitución anterior a 1991, para sociedades
            ' *  que no tienen acceso al duplicado de NIF a través de la AEAT,
            ' *  debe comprobarse dígito de control numérico y en orden alfabético.

            ' *  Es decir, entran en esta svalidacíon las letras:
            ' *  S: Sociedades Anónimas Laborales del Estado (contruir el dígito alfanuméricol)
            ' *  P: NIF provisional de sociedades que aún no han sido inscritas en el registro.
            ' *  A excepcion de las sociedades limitadas laboratorales y las asociaciones del estado.
            ' ************************************************
            If UCase(Control) = "S" Or UCase(Control) = "P" And Asc(CodControl) > 64 Then
                ' Calcula dígito de control numérico o letra
                ' La letra es el numero 10 - dígito en
                ' orden alfabético.
                ' Ej: el 8 = h
                If Chr(CInt(64 + (10 - Val(Temp)))) = CodControl Then
                    ' This branch is reached for S always, and for P only when the last character
                    ' is a letter, since And binds before Or. The expected letter is Chr(64 + 10 -
                    ' units digit), so 6 gives D.
                    Return True
                Else
                    Return False
                End If
            End If
            If UCase(Control) = "Q" Then
                If Asc(CodControl) = CInt(CifCalc) + 64 Then
                    Return True
                Else
                    ' Por si acaso obtenemos numero en vez de letra
                    ' Aunque haya entrado con la segunda opcion
                    ' A = 0 ... J = 9
                    If Chr(CInt(64 + (10 - Val(Temp)))) = CodControl Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
            ' Si quieres comprobar que sea exclusivamente el
            ' caracter alfabético o el numérico del control
            ' comenta la línea siguiente y si no compara
            ' que pueda ser uno u otro
            If CodControl = CifCalc Then
                ' All other first letters, and P with a digit at the end, must end in the numeric
                ' control digit.
                Return True
            Else
                Return False
            End If

        End If
Salir:
        Exit Function
ErrorTratar:
        CalculaCIF = False
        Resume Salir
    End Function
    Public Function CheckDig(ByVal Nif As String) As Boolean
        'verificar el dni deben dar dos niveles
        ' primero comprobar valor entre 0 y
        ' 99999999  En realidad debera ser menor a 50.000.000
        ' Comprobación del NIF español:
        ' - 8 dígitos + Letra (D.N.I.)
        ' - Extranjeros: X – 0 – 3 dígitos + 1 dígito + Letra
        On Error Resume Next
        ' Values above this bound are rejected before the CLng conversion below.
        If Val(Nif) > 2147483648.0# Then Return False
        ' Val reads only the leading digits, so 12345678Z is taken as 12345678.
        Dim Modu As Long
        Dim Resto As Long
        'la hay, comprobar dígito de control
        Modu = CLng(Val(Nif))
        ' Para saber que numero  que resulta de multiplicar
        ' el modulo por 23
        Resto = CLng((Modu - Int(Modu / 23) * 23))
        ' La letra del NIF esta en la ultima
        ' posicion del NIF.
        '  *********************************************************************
        'Debemos comprobar que Resto  empieza a con el numero introducido en el set de 23,
        ' no que coincide la letra si la letra coincide devolver true;
        '  **********************************************************************
        If Right(Nif, 1) = Mid("TRWAGMYFPDXBNJZSQVHLCKET", Resto + 1, 1) Then
            ' The remainder is 0 to 22 and Mid is 1-based. For 12345678 the remainder is 14, which
            ' selects the 15th letter, Z.
            Return True
        Else
            Return False
        End If
    End Function
    Public Function ReadTableInfo(ByVal StrVal As String, ByVal LaEmpresa As String, ByVal datosdir As String) As String
        'vaMos a cargar una tabla para exportala
        '  #USR.DBF#datcom001,datcom002,datcom003.....#
        'cuantas columnas estan marcadas con 1?
        Dim ArchivoOpen As New NSFile("", "", False)
        ' Part 0 is the table name and part 1 is a comma list of column flags. This runs before
        ' the Try, so a value with no "#" raises to the caller.
        Dim Contralista = Split(StrVal, "#", , Constants.vbBinaryCompare)
        Dim vColList = Split(Contralista(1), ",", , Constants.vbBinaryCompare)
        Dim i As Integer = 0
        Dim rstr As New System.Text.StringBuilder
        'abro tabla
        AlriRia.MainMenu.SharedSubs.OpenTable(ArchivoOpen, LaEmpresa, Contralista(0), datosdir)

        Try
            'en la posicion 0 del primer " en 1 del segundo " en 2 del terce " en 3 del demas
            For i = 0 To vColList.Length - 1
                If vColList(i) = "1" Then
                    ' The header has one "0," per selected column and ends with "|".
                    rstr.Append("0,")
                End If
            Next
            rstr.Append("|")
            ArchivoOpen.MoveFirst()
            If ArchivoOpen.RecordCount <> 0 Then
                Do Until ArchivoOpen.Eof
                    For i = 0 To vColList.Length - 1
                        If vColList(i) = "1" Then
                            ' The flag at index i selects field number i+1. Each value is followed
                            ' by a tab, including the last one in the row.
                            rstr.Append(ArchivoOpen.Fields(ArchivoOpen.FieldName(i + 1)) & vbTab)
                        End If
                    Next
                    rstr.Append(vbNewLine)
                    ArchivoOpen.MoveNext(True)
                Loop
            End If
        Catch ex As Exception
            Throw
        Finally
            ' The table is always closed. Any error while reading is passed on to the caller.
            ArchivoOpen.CloseDB()
        End Try
        Return (rstr.ToString)
    End Function

End Module
