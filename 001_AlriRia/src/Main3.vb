' Reads TIPO elements from an XML reader into records and writes them to iva03.nsf as fixed-size
' binary records: a 25-character description and two Single values. Main5 supplies number
' conversions that accept either "." or "," as the decimal mark, and a month-length lookup.
Imports System.Web
Imports System.Text
Imports System.Drawing
Imports System.Security.Cryptography
Imports NSFileControl4
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Data
Imports System.Xml.XPath

Module Main3

    Public Function Notas(ByVal m As Menu) As String
        Stop
        Return ""
    End Function


#Region "TiposIva"
    Private Class TiposIva
        Public Num As String
        Public Des As String
        Public IVA As String
        Public RE As String
    End Class

    ''' <summary>
    ''' Attribute names are matched case-insensitively; TIPO elements without attributes and all
    ''' other elements are skipped. Returns "" on success or the error description.
    ''' </summary>
    Public Function GrabarTiposIva(RDR As XmlTextReader, ByVal ConfigDir As String) As String
        Dim VTIs As New Collection
        Dim J As Integer

        While RDR.Read()
            RDR.MoveToContent()
            Select Case RDR.NodeType
                Case XmlNodeType.Element
                    Dim E As String = UCase(RDR.Name)
                    Select Case E
                        Case "TIPO"
                            If RDR.HasAttributes Then   ' tiene Atributos?
                                Dim texto As String
                                Dim VTI As New TiposIva
                                For J = 0 To RDR.AttributeCount - 1
                                    RDR.MoveToAttribute(J)
                                    texto = UCase(RDR.Name)
                                    Select Case texto
                                        Case "NUM" : VTI.Num = RDR.Value
                                        Case "DES" : VTI.Des = RDR.Value
                                        Case "IVA" : VTI.IVA = RDR.Value
                                        Case "RE" : VTI.RE = RDR.Value
                                    End Select
                                Next
                                VTIs.Add(VTI)
                            End If
                    End Select
            End Select
        End While
        Dim iva03 As String = ConfigDir & "iva03.nsf"
        Dim b() As Byte
        Dim Coding As Encoding = Encoding.Default
        ReDim b(25)    ' como byte  
        Dim SIva As Single
        Dim SRIva As Single
        ' FileMode.Open requires iva03.nsf to exist; records overwrite it from byte 0 and, once
        ' all are written, the file is cut after the last one.
        Dim fs As New IO.FileStream(iva03, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim bw As New IO.BinaryWriter(fs)
        J = 0
        Dim VTI2 As New TiposIva
        For Each VTI2 In VTIs
            Try
                ' The description is padded to 25 characters, so with a single-byte encoding each
                ' record is 25 + 4 + 4 = 33 bytes. A description over 25 characters makes Space
                ' fail, ending the write at that record.
                b = Coding.GetBytes(VTI2.Des & Space(25 - Len(VTI2.Des)))
                SIva = cCSng(VTI2.IVA)
                SRIva = cCSng(VTI2.RE)
                bw.Write(b)
                bw.Write(SIva)
                bw.Write(SRIva)
            Catch ex As Exception
                fs.Close()
                Return Err.Description
            End Try
        Next
        ' Cuts off leftover records from a longer earlier file.
        fs.SetLength(fs.Position)
        fs.Close()
        Return ""
    End Function
#End Region

End Module



Public Module Main5
#Region "Convert"
    ''' <summary>
    ''' When both marks appear, the first one is taken as the thousands separator: "1.234,56" and
    ''' "1,234.56" both become "1234,56"; a lone dot becomes a comma. Blank, Nothing or non-numeric
    ''' text gives 0.
    ''' </summary>
    Function cCDbl(ByVal Valor As String) As Double
        If IsNothing(Valor) Then Return 0.0
        Valor = Valor.Trim
        If Len(Valor) = 0 Then Return 0.0
        Dim I1 As Integer = Valor.IndexOf(",")
        Dim I2 As Integer = Valor.IndexOf(".")
        If (I2 <> -1) And (I1 <> -1) Then
            If I2 < I1 Then
                Valor = Valor.Replace(".", "")
            Else
                Valor = Valor.Replace(",", "")
                Valor = Valor.Replace(".", ",")
            End If
        ElseIf I2 > -1 Then
            Valor = Valor.Replace(".", ",")
        End If
        If Not IsNumeric(Valor) Then Return 0.0
        Return CDbl(Valor)
    End Function

    ''' <summary>
    ''' Replaces the first "." with the current decimal separator before the implicit conversion;
    ''' empty or unconvertible text gives 0.
    ''' </summary>
    Public Function cCSng(ByVal Valor As String) As Single  ' Convertir al numero de los decimales
        If Len(Valor) = 0 Then Return 0.0
        If InStr(Valor, ".") Then Mid(Valor, InStr(Valor, "."), 1) = DecimalSep() ' por si acaso entra mal el - decimal
        Try
            cCSng = Valor
        Catch ex As Exception
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' Formats 1.1 under the current culture and takes its second character, e.g. "1,1" gives ",".
    ''' </summary>
    Public Function DecimalSep() As String
        Return Mid(1.1, 2, 1)
    End Function
#End Region


    ''' <summary>
    ''' Leap years follow the Gregorian rule: 2000 gives "29", 1900 gives "28". Months outside 1–12
    ''' give "".
    ''' </summary>
    Function getlastday(ByVal mes As Integer, ByVal año As Integer) As String
        Select Case mes
            Case 1, 3, 5, 7, 8, 10, 12
                getlastday = "31"
            Case 4, 6, 9, 11
                getlastday = "30"
            Case 2
                If año Mod 400 = 0 Then
                    getlastday = "29"
                ElseIf año Mod 100 = 0 Then
                    getlastday = "28"
                ElseIf año Mod 4 = 0 Then
                    getlastday = "29"
                Else
                    getlastday = "28"
                End If
            Case Else
                getlastday = ""
        End Select
    End Function

End Module
