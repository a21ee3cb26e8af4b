Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public Class NSFile

    Public Function Filter(ByVal Parameters As String, Optional ByVal StartPos As Integer = 0, Optional ByVal MaxRecords As Integer = 2000000000) As Boolean

        ' Function checks for a filter string in Paramaters, if one
        ' exists, it processes the filter string, and generates the
        ' indexes within the database to conform to the string.

        Dim vals1 As New ArrayList
        Dim TempVar As New ArrayList
        Dim K, J, Val1 As Integer

        m_StartPos = StartPos
        m_MaxRegs = MaxRecords
        FilterCount = 0
        FilterCount1 = 0
        FilterCount2 = 0
        Erro = 0

        If Parameters = "" Then
            m_FilterOn = False
            Filter = False
            Exit Function
        End If

        Parameters = UCase(Parameters)

        If Left(Parameters, 3) = "ABS" Then
            Absolute = True
            Parameters = CleanAbs(Parameters)
        End If

        If HasParens(Parameters) Then
            TempVar = DoParens(Parameters)
            m_FilterOn = True
        Else
            TempVar = FilterProcess(Parameters, vals1, K)
            m_FilterOn = True
        End If

        J = 0
        ReDim Nregs(TempVar.Count)
        For Each Val1 In TempVar
            J += 1
            Nregs(J) = Val1
        Next

        If J > 0 Then
            FilterCount = 1
            NREG = Nregs(1)
            Erro = 0
            Filter = True
        Else
            Erro = 15
            NREG = 0
        End If

        Absolute = False

    End Function

    Private Function CleanAbs(ByVal Params As String) As String
        Dim i As Integer
        i = InStr(Params.ToUpper, "ABS")
        If i > 0 Then
            Dim J As Integer
            Dim D As Integer = 0
            For J = i + 3 To Len(Params)
                If Mid(Params, J, 1) = "(" Then D += 1
                If Mid(Params, J, 1) = ")" Then D -= 1
                If D = 0 Then Exit For
            Next
            Params = Left(Params, J - 1) & Mid(Params, J + 1)
            Params = UCase(Left(Params, i - 1) & Mid(Params, i + 4))
        End If
        If InStr(Params.ToUpper, "ABS") > 0 Then
            Params = CleanAbs(Params)
        End If
        Return Params
    End Function

    Private Function GetFieldNo(ByVal FieldN As String) As Integer

        ' Function returns the field number of the field associated
        ' with a field ID string

        Dim Index As Integer
        Dim Result As Boolean

        If FieldN = "*" Then
            GetFieldNo = 0
            Result = True

        ElseIf FieldN = "*+" Then
            GetFieldNo = -1
            Result = True


        ElseIf Not IsNumeric(FieldN) Then

            FieldN = UCase(FieldN)

            For Index = 1 To TP
                If FieldN = FieldNames(Index) Then
                    GetFieldNo = Index
                    Result = True
                    Exit For
                End If
            Next
        End If

        If Result = False Then
            Err.Raise(50234, , "Campo " & FieldN & " no existe")
        End If

    End Function

    Private Function HasParens(ByVal TempVar As String) As Boolean

        ' Function returns True if string contains parenthetical
        ' statements

        Dim Temp1 As String = ""
        Dim Temp2 As String = ""
        Dim LPP As Integer

        If InStr(TempVar, "(") = 0 Then
            Exit Function
        End If

        If InStr(TempVar, ")") = 0 Then
            Exit Function
        End If

        ' first char position of Condition String without "AND" or "OR"

        LPP = InStr(3, TempVar, "(") - 1

        If LPP < 0 Then
            HasParens = True
            Exit Function
        End If

        Temp1 = Trim(Left(TempVar, LPP))
        Temp2 = Right(Temp1, 3)
        If Not Right(Trim(Temp2), 3) = "AND" Then
            If Not Right(Trim(Temp2), 2) = "OR" Then Exit Function
        End If
        HasParens = True
    End Function

    Public Function Kripto(ByVal Texto As String) As String
        Dim I, J, K, L, Suma As Integer
        Dim Cripto(,) As Integer

        Dim Rand() As Byte
        Dim X0 As Boolean = True
        Dim Raro As Boolean = False
        Dim PunteroSid As String

        If Texto = "" Then
            Kripto = ""
            Exit Function
        End If
        Texto = Trim(Texto)

        ReDim Cripto(Len(Texto), 1)
        Rand = GetRnd(1)
        PunteroSid = GetLetter(Rand(1))

        If Rand(1) Mod 2 = 0 Then Raro = True

        Rand = GetRnd(Len(Texto))
        J = 0
        For I = 1 To Len(Texto)
            J += 1
            If J > 60 Then J = 1
            K = GetAscVal(Mid(Texto, I, 1))

            If K = 0 Then
                Cripto(I, 1) = 0
                Cripto(I, 0) = 0
            Else
                Do
                    L = Rand(I)
                    Suma = K + L + J
                    If Suma < 124 Then Exit Do
                    If Rand(I) = 0 Then
                        ' no desplazamiento
                        L = 0
                        Suma = 0
                        Exit Do
                    Else
                        Rand(I) = CByte(Rand(I) - 1)
                    End If
                Loop
                If Suma > 62 Then Suma = Suma - 62
                Cripto(I, 1) = L
                Cripto(I, 0) = Suma

            End If

        Next

        Dim SalidaOT As String
        Dim SalidaSid As String
        SalidaOT = ""
        SalidaSid = ""

        For I = 1 To Len(Texto)
            Raro = Not Raro
            If Cripto(I, 1) = 0 And Cripto(I, 0) = 0 Then
                SalidaOT = SalidaOT & Mid(Texto, I, 1)
                SalidaSid = Mid(Texto, I, 1) & SalidaSid
            Else
                If Raro = False Then
                    SalidaOT = SalidaOT & GetLetter(Cripto(I, 1))
                    SalidaSid = GetLetter(Cripto(I, 0)) & SalidaSid
                Else
                    If Raro = X0 Then
                        SalidaOT = SalidaOT & GetLetter(Cripto(I, 0))
                        SalidaSid = GetLetter(Cripto(I, 1)) & SalidaSid
                    End If
                End If
            End If
        Next

        Return SalidaSid & PunteroSid & SalidaOT

    End Function


    Public Function UnKripto(ByVal Texto As String) As String

        Dim Sidentrada As String
        Dim Carsentrada As String
        Dim PunteroSid As String
        Dim Cripto(,) As Integer
        Dim SalidaOT As String
        Dim Salida As String
        Dim I As Integer
        Dim Coloca As Boolean = False
        Dim AscV As Integer
        Dim Rp As Integer


        Salida = ""
        If Len(Trim(Texto)) = 0 Then
            UnKripto = ""
            Exit Function
        End If
        If Asc(Texto) = 0 Then
            UnKripto = ""
            Exit Function
        End If

        Dim Ls As Integer

        Ls = Len(Texto) \ 2

        PunteroSid = Mid(Texto, Ls + 1, 1)
        Sidentrada = Mid(Texto, 1, Ls)
        Carsentrada = Mid(Texto, Ls + 2)

        If GetAscVal(PunteroSid) Mod 2 = 0 Then
            Coloca = True
        End If

        ReDim Cripto(Ls, 1)

        For I = 1 To Ls
            Coloca = Not Coloca
            Select Case Coloca
                Case True
                    Cripto(I, 0) = GetAscVal(Mid(Carsentrada, I, 1))

                    Cripto(I, 1) = GetAscVal(Mid(Sidentrada, Ls - (I - 1), 1))

                Case False
                    Cripto(I, 1) = GetAscVal(Mid(Carsentrada, I, 1))
                    Cripto(I, 0) = GetAscVal(Mid(Sidentrada, Ls - (I - 1), 1))
            End Select
            If Cripto(I, 0) = 0 And Cripto(I, 1) = 0 Then
                SalidaOT = SalidaOT + Mid(Carsentrada, I, 1)
            End If
        Next


        Dim J As Integer
        Rp = 0
        J = 0
        For I = 1 To Ls
            J += 1
            If J > 60 Then J = 1
            If Cripto(I, 0) = 0 And Cripto(I, 1) = 0 Then
                Rp += 1
                Salida = Salida & Mid(SalidaOT, Rp, 1)
            Else
                AscV = Cripto(I, 0) - Cripto(I, 1) - J
                If AscV < 1 Then AscV = AscV + 62

                Salida = Salida + GetLetter(AscV)

            End If
        Next
        UnKripto = Salida

    End Function

    Private Function GetLetter(ByVal AscVal As Integer) As String
        Dim A As Integer

        Select Case AscVal
            Case 1 To ClNum
                A = AscVal + 47
            Case 11 To 36
                A = AscVal + 54
            Case 37 To 62
                A = AscVal + 60
            Case 63
                A = 42

        End Select
        Return CStr(Chr(A))
    End Function

    Private Function GetAscVal(ByVal Letra As String) As Integer
        If Letra.Length = 0 Then
            GetAscVal = 0
            Exit Function
        End If
        Dim K As Integer
        K = Asc(Letra)

        Select Case K
            Case 42
                GetAscVal = 63
            Case 48 To 57
                GetAscVal = K - 47
            Case 65 To 90
                GetAscVal = K - 54
            Case 97 To 122
                GetAscVal = K - 60
            Case Else
                GetAscVal = 0

        End Select

    End Function

    Private Function GetRnd(ByVal bytes As Integer) As Byte()
        Dim i, J As Integer
        Dim rngCsp As New RNGCryptoServiceProvider()
        Dim arraybytes(bytes) As Byte
        Dim A(1000) As Byte

        Do
            rngCsp.GetBytes(A)
            For i = 1 To 1000
                Select Case A(i)
                    Case 1 To 62
                        J += 1
                        arraybytes(J) = A(i)
                        If J = bytes Then Exit Do
                End Select
            Next
            If J = bytes Then Exit Do
        Loop

        Return arraybytes
    End Function

    Private Sub DebugPrint(ByVal NumRecs As Integer, ByVal Data_Key_Lgth As Integer, ByVal pcounter As Integer)
        Dim I As Integer

        For I = 0 To NumRecs - 1

        Next I

    End Sub

    Private Sub SR(ByVal FileNum As Integer)
    End Sub


    Private Structure Main_header
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> <VBFixedString(1)> Dim indexes As String
        Dim page_size As Short
        Dim nreg_counter As Integer
        Dim del_nreg_counter As Integer
        Dim del_page_offset As Integer
    End Structure

    Public Delegate Sub ProgressEventHandler(ByVal Percentage As Integer)

    Private Structure SHFILEOPSTRUCT

        Public hwnd As Integer
        Public wFunc As Integer
        Public pFrom As String
        Public pTo As String
        Public fFlags As Integer
        Public fAnyOperationsAborted As Boolean
        Public hNameMappings As Integer
        Public lpszProgressTitle As String

    End Structure


    Public Enum SeekEnum
        adseekfirsteq = &H1
        adSeekLastEQ = &H2
        adSeekAfterEQ = &H4
        adSeekAfter = &H8
        adSeekBeforeEQ = &H10
        adSeekBefore = &H20
    End Enum

    Private Structure index_header
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> <VBFixedString(1)> Dim index_lgth As String
        Dim first_page As Integer
    End Structure

End Class
