Option Explicit On

Imports System.Text

Partial Public Class NSFile
    Implements IDisposable

    Private Function HasParens(TempVar As String) As Boolean
        If InStr(TempVar, "(") = 0 Then Exit Function
        If InStr(TempVar, ")") = 0 Then Exit Function
        Dim N As Integer = InStr(3, TempVar, "(") - 1
        If N < 0 Then
            Return True
        End If

        Dim S As String = Right(Trim(Left(TempVar, N)), 3)
        If Right(Trim(S), 3).ToUpper = "AND" Then Return True
        If Right(Trim(S), 2).ToUpper = "OR" Then Return True
        Return False
    End Function

    ' Encriptacion de textos
#Region "CRYPT"
    Public Function Kripto(ByVal Texto As String) As String

        Dim CorrectPassword As Boolean = True

        'CRYPTARA UNA CADENA DE TEXTO TIPICAMENTE CLAVES
        Dim I As Integer
        Dim Ii As Integer
        Dim Ff As Integer
        Dim Vl As Integer
        Dim Polar As Boolean = False
        If Texto = "" Then Return ""

        Texto = Trim(Texto)
        Dim V(Len(Texto), 1) As Integer

        Dim Rutbyte() As Byte = NsFileHelpers.GetRnd(1)
        Dim Char1 As String
        Char1 = GetLetter(Rutbyte(1))
        If Rutbyte(1) Mod 2 = 0 Then Polar = True

        Dim RndI() As Byte = NsFileHelpers.GetRnd(Len(Texto))
        Dim Rn As Integer = 0
        Dim Wd As String
        Dim Wf As String

        For I = 1 To Len(Texto)
            Rn += 1
            If Rn > 60 Then Rn = 1
            Ii = GetAscVal(Mid(Texto, I, 1))
            If Ii = 0 Then V(I, 1) = 0 : V(I, 0) = 0 : Continue For

            Do
                Ff = RndI(I)
                Vl = Ii + Ff + Rn
                If Vl < 124 Then Exit Do 'Menor que "|"
                If RndI(I) = 0 Then Ff = 0 : Vl = 0 : Exit Do
                RndI(I) -= 1
            Loop

            If Vl > 62 Then Vl -= 62
            V(I, 1) = Ff
            V(I, 0) = Vl
        Next

        Wd = ""
        Wf = ""

        For I = 1 To Len(Texto)
            Polar = Not Polar

            If V(I, 1) = 0 And V(I, 0) = 0 Then
                Wd += Mid(Texto, I, 1)
                Wf = Mid(Texto, I, 1) & Wf
            Else
                If Polar = False Then
                    Wd = Wd & GetLetter(V(I, 1))
                    Wf = GetLetter(V(I, 0)) & Wf
                Else
                    If Polar = CorrectPassword Then
                        Wd = Wd & GetLetter(V(I, 0))
                        Wf = GetLetter(V(I, 1)) & Wf
                    End If
                End If
            End If
        Next

        Return Wf & Char1 & Wd
    End Function

    Public Function UnKripto(ByVal Texto As String) As String
        Dim Cad As String = ""
        Dim I As Integer
        Dim A As Integer
        Dim Letra As String
        Dim F, Pp As String
        Dim Polar As Boolean = False

        If Len(Trim(Texto)) = 0 Then Return ""
        If Asc(Texto) = 0 Then Return ""

        A = Len(Texto) \ 2
        Letra = Mid(Texto, A + 1, 1)
        F = Mid(Texto, 1, A)
        Pp = Mid(Texto, A + 2)
        If GetAscVal(Letra) Mod 2 = 0 Then Polar = True

        Dim V(A, 1) As Integer
        Dim Ww As Integer
        Dim Vo As String = ""
        Dim Rn As Integer
        Dim Rn2 As Integer

        For I = 1 To A
            Polar = Not Polar
            Select Case Polar
                Case True
                    V(I, 0) = GetAscVal(Mid(Pp, I, 1))
                    V(I, 1) = GetAscVal(Mid(F, A - (I - 1), 1))
                Case False
                    V(I, 1) = GetAscVal(Mid(Pp, I, 1))
                    V(I, 0) = GetAscVal(Mid(F, A - (I - 1), 1))
            End Select
            If V(I, 0) = 0 And V(I, 1) = 0 Then Vo = Vo & Mid(Pp, I, 1)
        Next

        Ww = 0
        Rn2 = 0

        For I = 1 To A
            Rn2 += 1
            If Rn2 > 60 Then Rn2 = 1

            If V(I, 0) = 0 And V(I, 1) = 0 Then
                Ww += 1
                Cad += Mid(Vo, Ww, 1)
                Continue For
            End If

            Rn = V(I, 0) - V(I, 1) - Rn2
            If Rn < 1 Then Rn += 62
            Cad += GetLetter(Rn)
        Next

        Return Cad
    End Function


    Private Function GetLetter(ByVal AscVal As Integer) As String
        Dim A As Integer
        Select Case AscVal
            Case 1 To 10 : A = AscVal + 47
            Case 11 To 36 : A = AscVal + 54
            Case 37 To 62 : A = AscVal + 60
            Case 63 : A = 42
        End Select

        Return Chr(A)
    End Function

    Private Function GetAscVal(ByVal Letra As String) As Integer
        If Letra.Length = 0 Then Return 0
        Dim A As Integer = Asc(Letra)
        Select Case A
            Case 42 : Return 63
            Case 48 To 57 : Return A - 47
            Case 65 To 90 : Return A - 54
            Case 97 To 122 : Return A - 60
        End Select

        Return 0
    End Function
#End Region
    Private Sub DebugPrint(ByVal NumRecs As Integer, ByVal Data_Key_Lgth As Integer, ByVal pcounter As Integer)

        Dim FirstMatchNumber As Integer
        FirstMatchNumber = NumRecs - 1
        For recnum As Integer = 0 To FirstMatchNumber
        Next
    End Sub

    Private Function FilterFrom(ByVal Parametros As String, ByVal ID As String) As ArrayList
        Dim salida As New ArrayList()
        Dim ubicacion As String() = GetParams(Parametros, 0)
        Dim ubicacion2 As String() = GetParams(Parametros, Parametros.IndexOf(")") + 1)
        Dim Campos As Integer() = GetFields(ubicacion)
        Dim ki As Integer = m_IsPrimaryIndex(Campos(0))
        If ki = 0 Then Err.Raise(50226, , "Formato es: From (campo1 = aaa AND campo2 = bbb) to (campo1 = ccc and campo2 = ddd) - solo se adminten campos indexados y en el orden de la tabla")
        Dim Indice_Jason As New Boolean
        Dim StrValor1() As Byte
        Dim StrValor As Byte()
        Dim ValorL As Integer

        Indice_Jason = True
        If ki = 0 Then Indice_Jason = False
        For i As Integer = 0 To Campos.GetUpperBound(0)
            If M_IsIndex(Campos(i)) = False Then Indice_Jason = False
        Next


        If Indice_Jason = False Then
            Return Nothing
        End If
        StrValor1 = Encod.GetBytes(GetValue(ubicacion, Campos))
        ReDim Preserve StrValor1(index_size(ki))
        StrValor = Encod.GetBytes(GetValue(ubicacion2, Campos))
        ValorL = StrValor.Length
        ReDim Preserve StrValor(index_size(ki))
        For i As Integer = ValorL To ValorL + (index_size(ki) - ValorL)
            StrValor(i) = 255
        Next
        NREG = search_generic(ki, StrValor1)

        Select Case ErroIdx
            Case 0, 13 'OK
            Case Else
                NREG = get_next(StrValor1, StrValor)
        End Select

        Do Until NREG <= 0
            If ID.Length > 0 Then
                salida.Add(NREG)
            Else
                If AddRegs(salida, NREG) = False Then Exit Do
            End If

            NREG = get_next(StrValor1, StrValor)
        Loop

        Return salida
    End Function


    Private Function GetParams(ByVal Parametros As String, ByVal Start As Integer) As String()

        Dim InitPos As Integer = Parametros.IndexOf("(", Start)
        Dim EndPos As Integer = Parametros.IndexOf(")", Start)
        If InitPos = -1 Or EndPos = -1 Then Err.Raise(50226, , "Formato es From (campo = xxx) to (campo = yyy)")

        Return Parametros.Substring(InitPos + 1, EndPos - (InitPos + 1)).Replace("AND", "|").Split(CType("|", Char))

    End Function

    Private Function GetFields(ByVal Params As String()) As Integer()

        Dim Fields(Params.GetUpperBound(0)) As Integer
        For i As Integer = 0 To Params.GetUpperBound(0)
            Fields(i) = GetFieldNo(Params(i).Substring(0, Params(i).IndexOf("=") - 1).Trim())
        Next
        Return Fields

    End Function

    Private Function GetValue(ByVal Params As String(), ByVal Fields As Integer()) As String
        Dim Salida As String = ""
        For i As Integer = 0 To Params.GetUpperBound(0)
            If Params(i).Contains("=") = False Then Err.Raise(50226, , "Formato es From (campo = xxx) to (campo = yyy)")
            Select Case Me.D(Fields(i))
                Case 5 ' FECHAS
                    Salida += CorFecha(Params(i).Substring(Params(i).IndexOf("=") + 1).Trim)
                Case Else
                    Salida += Params(i).Substring(Params(i).IndexOf("=") + 1).Trim().PadRight(CC(Fields(i)))
            End Select
        Next
        Return Salida
    End Function

    Private Function Test() As String
        Stop
        Dim S As String = KeyFStream.Name
        Dim T As String = ""
        Dim L As String = KeyFStream.Name.Substring(S.Length - 11, 5)
        Dim fs As New IO.FileStream(T, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim fos As New IO.FileStream(S, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim br As New IO.BinaryReader(fs)
        Dim bo As New IO.BinaryReader(fos)
        br.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        bo.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        Dim rs As Byte
        Dim os As Byte
        Dim Dif As Integer
        Dim Bk As Integer
        For i As Integer = 1 To fs.Length
            rs = br.ReadByte
            If i <= fos.Length Then
                os = bo.ReadByte
            Else
                os = 255
            End If
            If rs <> os Then
                If Bk = 0 Then Bk = i
                Dif += 1
            End If
        Next
        fs.Close()

        Stop
        Return ""
    End Function

    '/////////////////////////////////////////////////////////
    'SALVA JSON EN DB
    '/////////////////////////////////////////////////////////
    Public Function PutNSFJson(ByVal JsonText As String) As String
        Dim info As New NSInfo
        Return PutNSFJson(info.Set_JSON(JsonText))
    End Function

    Public Function PutNSFJson(ByVal Info As NSInfo) As String
        'RECORRER LOS REGISTROS Y GRABARLOS O ACTUALIZARLOS
        Dim originalkeylock As Boolean = m_LockOn
        Dim OpenFileHere As Boolean = False
        Dim Index As Integer
        Try
            If IsOpened = False Then
                If Info.TableDir > "" Then
                    OpenFile(Info.File, Info.TableDir)
                    OpenFileHere = True
                Else
                    Return "ERROR: FILE NOT OPEN"
                End If
            End If
            LockKeyFile()
            Index = GetIndexField(Info.Fields)
            Try
                Dim _delete As New List(Of Integer)
                For Each rec As NSInfo.Record In Info.Records
                    Select Case rec.Operation
                        Case NSInfo.Operation.Edit
                            If rec.RecordNumber > 0 Then
                                M_EditedIFields = False
                                BookMark = rec.RecordNumber
                                Dim RecFieldNumber As New List(Of Integer)
                                If NREG > 0 Then
                                    'Copiar campos que cambiaron
                                    For i As Integer = 0 To Info.Fields.Count - 1
                                        If IsNothing(rec.Values(i)) Then rec.Values(i) = ""
                                        If IsNumeric(Info.Fields(i).ToString) Then
                                            If (rec.Values(i).ToString.Trim <> Fields(CInt(Info.Fields(i).ToString)).Trim) Then RecFieldNumber.Add(i) 'Cambio
                                        End If
                                    Next
                                    If RecFieldNumber.Count > 0 Then
                                        Me.Edit(False)
                                        For Each fn As Integer In RecFieldNumber
                                            Dim fid As Integer = CInt(Info.Fields(fn).ToString)
                                            M_Fields(fid) = rec.Values(fn).ToString
                                            If M_IsIndex(fid) Then M_EditedIFields = True
                                            M_FieldEdited(fid) = True
                                            M_EditedFields.Add(fid)
                                        Next
                                        Me.Update()
                                    End If
                                End If
                            End If

                        Case NSInfo.Operation.AddNew, NSInfo.Operation.AddNewUnique
                            Dim _addnew As Boolean = True

                            If rec.Operation = NSInfo.Operation.AddNewUnique Then
                                If Index > -1 Then
                                    If SeekKey(rec.Values(Index), NSFile.SeekEnum.adseekfirsteq) > 0 Then
                                        _addnew = False
                                    End If
                                End If
                            End If

                            If _addnew Then
                                Me.AddNew()
                                Dim empt() As Byte = Nothing
                                Dim move As Boolean = True
                                If rec.RecordNumber > 0 Then 'Clonando registro
                                    If Me.M_FieldsB.Count < 1 Then
                                        M_FieldsB.Add(empt)
                                        move = False
                                        For i As Integer = 1 To TP
                                            Select Case D(i)
                                                Case 62 'NME_RTF
                                                    M_FieldsB.Add(GetMemoB(rec.RecordNumber, i, True))
                                                Case 74, 75 'image
                                                    M_FieldsB.Add(GetImagenB(rec.RecordNumber, i))
                                                Case Else
                                                    M_FieldsB.Add(GetBinaryData(rec.RecordNumber, i))
                                            End Select

                                        Next
                                    End If
                                End If
                                If move Then
                                    For i As Integer = 0 To TP
                                        Me.M_FieldsB.Add(empt)
                                    Next
                                End If
                                For i As Integer = 0 To Info.Fields.Count - 1
                                    If IsNumeric(Info.Fields(i)) Then
                                        Dim addField As Integer = CInt(Info.Fields(i))
                                        M_FieldsB(addField) = CorrectType(addField, rec.Values(i).ToString.PadRight(CC(addField)), False)
                                    End If
                                Next
                                Me.Update()

                            End If

                        Case NSInfo.Operation.Delete
                            If rec.RecordNumber > 0 Then _delete.Add(rec.RecordNumber)

                    End Select
                Next
                If _delete.Count > 0 Then
                    m_FilterOn = True
                    ReDim Nregs(_delete.Count)
                    Dim i As Integer = 0
                    For Each n As Integer In _delete
                        i += 1
                        Nregs(i) = CInt(n)
                    Next
                    Delete(-1, False)
                End If
            Catch ex As Exception
                Return ex.Message
            Finally
                If originalkeylock = False Then UnlockKeyFile()
                If OpenFileHere Then
                    CloseDB()
                End If
            End Try
            Return "OK"
        Finally
            If originalkeylock = False Then
                If m_LockOn Then UnlockKeyFile()
            End If
        End Try
    End Function

    'DEVUELVE EL CONSECUTIVO DEL PRIMER INDEX DE LAS PROPIEDADES PRIMARYINDEX= TRUE
    Private Function GetFirstIndex() As Integer
        Dim ki As Integer
        For ki = 1 To m_IsPrimaryIndex.GetUpperBound(0)
            If m_IsPrimaryIndex(ki) = 1 Then Return ki
        Next
        Return 0
    End Function

    'DEVUELVE EL CONSECUTIVO DEL CAMPO CORRESPONDIENTE AL PRIMER INDICE CON PRIMARYINDEX = TRUE
    Private Function GetIndexField(ByVal Fields As List(Of Object)) As Integer
        Dim FirstIndexNo As Integer = GetFirstIndex()

        If FirstIndexNo = 0 Then Return -1
        For i As Integer = 0 To Fields.Count - 1
            If IsNumeric(Fields(i)) Then
                If CInt(Fields(i)) = FirstIndexNo Then Return i
            End If
        Next
        Return -1
    End Function

    Private Function RoundF(ByVal Value As Double, ByVal Field As Integer) As Double
        If Double.IsNaN(Value) Then Return 0
        If Value.ToString.Contains("E") Then Value = Math.Round(Value, 10)
        Select Case Me.D(Field)
            Case 3, 7
                Return RoundD(Value, 2)
            Case Is >= 80
                Return RoundD(Value, D(Field) - 80)
            Case Else
                Return 0
        End Select

    End Function

    Function RoundD(ByVal Valor As Double, Optional NumDecimals As Integer = 2) As Double
        Dim aux As Double
        If Valor < 0 Then
            aux = -Valor * CType(10 ^ NumDecimals, Double)
            Return -(Int(aux + 0.5000001) / (10 ^ NumDecimals))

        Else
            aux = Valor * CType(10 ^ NumDecimals, Double)
            Return Int(aux + 0.5000001) / (10 ^ NumDecimals)
        End If
    End Function

    Private Function TableEnlacesJson() As String
        Dim js As New System.Text.StringBuilder()
        js.Append("[")
        Dim First As Boolean = True
        For Each lnk As Enlace In Enlaces
            If First = False Then js.Append(",") Else First = False

            js.Append("{")
            js.Append("""Number"":" & lnk.Number.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
            js.Append("""Table"":" & JsonText(lnk.Table) & ",")
            js.Append("""TableName"":" & JsonText(lnk.TableName) & ",")
            js.Append("""RemoteIndex"":" & lnk.RemoteIndex.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
            js.Append("""Parent"":" & lnk.Parent.ToString.ToLowerInvariant & ",")
            js.Append("""Description"":" & JsonText(EnlaceDescription(lnk)) & ",")
            js.Append("""EnlaceFields"":[")
            For i As Integer = 0 To lnk.LocalFields.Count - 1
                If i > 0 Then js.Append(",")
                Dim LocalField As Integer = lnk.LocalFields(i)
                Dim RemoteField As Integer = 0
                If i < lnk.RemoteFields.Count Then RemoteField = lnk.RemoteFields(i)
                js.Append("{")
                js.Append("""LocalFieldPosition"":" & LocalField.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                js.Append("""LocalFieldName"":" & JsonText(IndexFieldName(LocalField)) & ",")
                js.Append("""RemoteFieldPosition"":" & RemoteField.ToString(Globalization.CultureInfo.InvariantCulture))
                js.Append("}")
            Next
            js.Append("]}")

        Next
        js.Append("]")
        Return js.ToString
    End Function

    Private Function EnlaceDescription(ByVal Link As Enlace) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To Link.LocalFields.Count - 1
            If i > 0 Then sb.Append(" + ")
            Dim LocalField As Integer = Link.LocalFields(i)
            Dim RemoteField As Integer = 0
            If i < Link.RemoteFields.Count Then RemoteField = Link.RemoteFields(i)
            sb.Append(IndexFieldName(LocalField))
            sb.Append(" -> ")
            If Link.TableName > "" Then
                sb.Append(Link.TableName)
            Else
                sb.Append(Link.Table)
            End If
            sb.Append(".")
            sb.Append(RemoteField.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return sb.ToString
    End Function

    Private Function TableIndexesJson() As String

        Dim js As New System.Text.StringBuilder
        js.Append("[")
        Dim First As Boolean = True
        For j As Integer = 1 To NuCla
            If CMCLAVEN(j) > 0 Then
                If First = False Then js.Append(",") Else First = False

                js.Append("{")
                js.Append("""Index"":" & j.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                js.Append("""KeyLength"":" & IndexKeyLength(j).ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                js.Append("""Description"":" & JsonText(IndexDescription(j)) & ",")
                js.Append("""IndexFields"":[")
                For i As Integer = 1 To CMCLAVEN(j)
                    If i > 1 Then js.Append(",")
                    Dim FieldPos As Integer = C1(j, i)
                    js.Append("{")
                    js.Append("""FieldPosition"":" & FieldPos.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                    js.Append("""FieldName"":" & JsonText(IndexFieldName(FieldPos)) & ",")
                    js.Append("""StartPosition"":" & C2(j, i).ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                    js.Append("""Length"":" & C3(j, i).ToString(Globalization.CultureInfo.InvariantCulture))
                    js.Append("}")
                Next
                js.Append("]}")
            End If
        Next
        js.Append("]")
        Return js.ToString
    End Function

    Private Function IndexDescription(ByVal Index As Integer) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 1 To CMCLAVEN(Index)
            If i > 1 Then sb.Append(" + ")
            Dim FieldPos As Integer = C1(Index, i)
            sb.Append(IndexFieldName(FieldPos))
            sb.Append("(")
            sb.Append(C2(Index, i).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.Append(",")
            sb.Append(C3(Index, i).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.Append(")")
        Next
        Return sb.ToString
    End Function

    Private Function IndexFieldName(ByVal FieldPosition As Integer) As String
        If FieldPosition >= 0 AndAlso FieldPosition <= TP Then
            Return FieldNames(FieldPosition)
        End If
        Return ""
    End Function

    Private Function IndexKeyLength(ByVal Index As Integer) As Integer
        Dim lght As Integer = 0
        For i As Integer = 1 To CMCLAVEN(Index)
            lght += C3(Index, i)
        Next
        Return lght
    End Function

    Private Shared Function FieldTypeDetails(ByVal FieldType As Integer) As String
        Dim TypeName As String = System.Enum.GetName(GetType(NSVars), FieldType)
        If IsNothing(TypeName) Then
            Return FieldType.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return FieldType.ToString(Globalization.CultureInfo.InvariantCulture) & "-" & TypeName
    End Function

    Private Shared Function JsonText(ByVal Value As String) As String
        If IsNothing(Value) Then Value = ""
        Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
        ser.MaxJsonLength = Int32.MaxValue
        Return ser.Serialize(Value)
    End Function

    Private Function ArrayToJson(ByVal a() As Object) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To a.GetUpperBound(0)
            If i > 0 Then sb.Append(",")
            If IsNumeric(a(i)) Then
                sb.Append(a(i).ToString)
            Else
                sb.Append("""" & a(i).ToString & """")
            End If
        Next
        Return sb.ToString
    End Function

    Private Function ArrayToJson(ByVal V() As String, ByVal a() As Object) As String
        If V(0) = Nothing Then V(0) = ""
        Dim b(a.GetUpperBound(0)) As Object
        For i As Integer = 0 To a.GetUpperBound(0)
            If IsNumeric(a(i)) Then
                b(i) = V(CInt(a(i)))
            Else
                b(i) = "0"
            End If
        Next
        Return ArrayToJson(b)
    End Function

    Private Function ArrayToJson(ByVal V() As Integer, ByVal a() As Object) As String
        Dim c() As String = Array.ConvertAll(Of Integer, String)(V, Function(x As Integer) x.ToString)
        Return ArrayToJson(c, a)
    End Function

    'Adicional campos extras a la informacion inicial
    Public Function GetNSFJsonInfo(ByVal ParamArray Field() As Object) As NSInfo
        Return GetNSFJsonInfo(False, False, Field)
    End Function

    Private Function GetNSFJsonInfo(ByVal AddBookMark As Boolean, ByVal AddUnderline As Boolean, ByVal ParamArray Field() As Object) As NSInfo

        Return GetNSFJsonInfo(AddBookMark, AddUnderline, True, Field)
    End Function


End Class
