' Keeps a table of up to 300 tax-type rows in a binary file of fixed 33-byte records and converts
' it to and from a text grid. Each record holds a 21-byte text, two 2-byte codes and two Singles,
' with text in code page 1252. ClipTiposIva reads the file into CR-separated rows of tab-separated
' fields, one row per code from GetTIVA, and pads the grid to 300 rows. PutTiposIva takes either
' such a grid or one edited row joined with "@~", merges it with the listing from ClipTiposIva,
' and rewrites the file from its start. EjecutaFunction routes pipe-separated commands to these
' two.
Imports System.Text
Imports System.Net
Public Class WsIvaIgic
    Private M As Menu
    Private IVA1 As String = ""
    Private Extra1 As String = ""
    Private Empresa As String
    Private ConfigDir As String
    Private Opcion() As String
    Private DatosDir As String = ""
    Private Editandoiva As Boolean = False
    Public Sub New(M1 As Menu, ByVal DatosDir1 As String, Empresa1 As String)
        M = M1
        Setup("", DatosDir1, "", Empresa1)
    End Sub
    Public Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1)
    End Sub
    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, Opcion1 As String, Empresa1 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|")
        Empresa = Empresa1
    End Sub
    ''' <summary>
    ''' Splits the request on "|": the first part, in any case, chooses the command and the second
    ''' part is passed on. Both known commands therefore need a second part, and data containing "|"
    ''' is cut there; unknown commands return an empty string.
    ''' </summary>
    Public Function EjecutaFunction(ByVal lafunction As String) As String
        Dim Partes() As String
        Dim Cmd As String
        Partes = lafunction.Split("|")
        Cmd = Partes(0).ToUpper
        Select Case Cmd
            Case "EDITARLOSTIPOSIVA"
                ' A second part of "X" asks ClipTiposIva for the extra "@~" edit field on used
                ' rows.
                Return ClipTiposIva(Me.Empresa, Partes(1))
            Case "GRABARLOSTIPOSIVA"
                Return PutTiposIva(Partes(1))
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Returns "OK" or "ERROR: " plus the error text. The file must already exist because it is
    ''' opened with FileMode.Open, and writing starts at offset 0, so each row overwrites the record
    ''' at the same position.
    ''' </summary>
    Public Function PutTiposIva(ByVal data As String) As String
        Dim Archivo As String
        Dim Enter As String
        Dim i As Integer = 0
        Enter = vbCr
        Archivo = ArchivoTiposdeiva(Empresa, DatosDir, ConfigDir)
        Dim rclip As String = ClipTiposIva(Empresa)
        Dim partes() As String
        Dim partes2() As String
        Dim partes3() As String
        Dim NuevoRegistro As Boolean = False
        'primero averugamos si es un nuevo registro o un registro antiguo
        If InStr(data, "@~") <> 0 Then
            If InStr(rclip, Enter) = 0 Then
                Enter = vbLf
            End If
            partes = Split(rclip, Enter)
            NuevoRegistro = True
        Else
            partes = Split(data, Enter)
            NuevoRegistro = False
        End If
        Dim Tx As String
        Dim NumEnBytes As UInt16
        Dim cta As Byte
        Dim Cp As System.Text.Encoding
        Cp = System.Text.Encoding.GetEncoding(1252)
        Dim B1(21) As Byte, B2(2) As Byte, B3(2) As Byte
        Dim r, s As Single
        Dim FS As New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim WR As New IO.BinaryWriter(FS)
        Dim P1, P3, P2 As String
        Dim Start As Integer = 299
        'Empezamos el proceso de grabar
        For i = UBound(partes) To 0 Step -1
            If partes(i).Trim <> "" Then
                'si comparamos la cuenta y el digito de control y existe
                'actualizamos el registro, si no, añadimos uno nuevo al final
                partes2 = Split(partes(i), vbTab)
                If partes2(1).Trim <> "" OrElse (NuevoRegistro AndAlso Trim(partes2(0)) = Trim(Split(data, "@~")(0))) Then
                    Start = i
                    Exit For
                End If
            End If
        Next
        partes3 = Split(data, "@~")
        For i = 0 To Start
            'separamos los campos
            partes2 = Split(partes(i), vbTab)
            ' The edited row replaces the listing row with the same code, and its two codes are
            ' cut to their first two characters to fit their 2-byte slots.
            If Trim(partes3(0)) = Trim(partes2(0)) And NuevoRegistro Then
                P1 = WebUtility.HtmlDecode(partes3(1)).Trim
                P2 = WebUtility.HtmlDecode(Mid(partes3(4), 1, 2)).Trim
                P3 = WebUtility.HtmlDecode(Mid(partes3(5), 1, 2)).Trim
                r = cCSng(WebUtility.HtmlDecode(partes3(2)).Trim)
                s = cCSng(WebUtility.HtmlDecode(partes3(3)).Trim)
            Else
                P1 = WebUtility.HtmlDecode(partes2(1)).Trim
                P2 = WebUtility.HtmlDecode(partes2(4)).Trim
                P3 = WebUtility.HtmlDecode(partes2(5)).Trim
                r = cCSng(WebUtility.HtmlDecode(partes2(2)).Trim)
                s = cCSng(WebUtility.HtmlDecode(partes2(3)).Trim)
            End If
            ' Each text is padded with spaces to its slot width; a longer text gives Space a
            ' negative count, which lands in the Catch and returns the error text. The field 5
            ' code is written before the field 4 code because ClipTiposIva reads them in that
            ' order.
            Try
                B1 = Cp.GetBytes(P1 + Space(21 - Len(P1)))
                B3 = Cp.GetBytes(P2 + Space(2 - Len(P2)))
                B2 = Cp.GetBytes(P3 + Space(2 - Len(P3)))
                WR.Write(B1)
                WR.Write(B2)
                WR.Write(B3)
                WR.Write(r)
                WR.Write(s)
            Catch
                FS.Close()
                Return "ERROR: " + Err.Description
            End Try
        Next
        ' Cuts the file at the last written record, dropping any records left beyond it by an
        ' earlier, longer save.
        FS.SetLength(FS.Position)
        FS.Close()
        Return "OK"
    End Function
    ''' <summary>
    ''' Reads at most 300 records; a record whose text starts with a zero byte counts as unused and
    ''' is shown with empty fields and zero amounts. Columns are code, text, the two Singles
    ''' formatted, then the second and first 2-byte codes. With ParaEditar "X", used rows also get a
    ''' seventh, "@~"-joined field in the form PutTiposIva accepts as an edited row.
    ''' </summary>
    Public Function ClipTiposIva(ByVal Empresacn As String, Optional ParaEditar As String = "") As String
        Dim linea As String
        Dim Archivo As String
        Dim cta As String, nci As String, tiv As String
        Dim CI1 As Single, CR1 As Single
        Dim Cp As System.Text.Encoding
        Dim retorno As New StringBuilder()
        Cp = System.Text.Encoding.GetEncoding(1252)
        Dim NumRegistro As Integer = 0
        Archivo = ArchivoTiposdeiva(Empresacn, DatosDir, ConfigDir)
        Dim FS As New IO.FileStream(Archivo, IO.FileMode.OpenOrCreate, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim RD As New IO.BinaryReader(FS)
        Dim s As String = ""
        Dim bytes() As Byte
        Do
            Try
                ' End of file is tested before counting, so NumRegistro equals the records read; a
                ' read that throws also ends the loop.
                If FS.Position = FS.Length Then Exit Do
                NumRegistro += 1
                If NumRegistro > 300 Then Exit Do
                bytes = RD.ReadBytes(21)
                cta = Cp.GetString(bytes)
                If cta.Length > 0 Then
                    If Asc(cta) = 0 Then
                        cta = ""
                    End If
                End If
                bytes = RD.ReadBytes(2)
                nci = Cp.GetString(bytes)
                bytes = RD.ReadBytes(2)
                tiv = Cp.GetString(bytes)
                CI1 = RD.ReadSingle()
                CR1 = RD.ReadSingle()
            Catch
                Exit Do
            End Try
            If NumRegistro > 1 Then retorno.Append(Chr(13))

            s = GetTIVA(NumRegistro)
            Dim Ficha As String = ""
            If ParaEditar = "X" Then Ficha = (vbTab + s + "@~" + cta.Trim + "@~" + NSFormat(CI1, "###,###,##0.00") + "@~" + NSFormat(CR1, "###,###,##0.00") + "@~" + Trim(tiv) + "@~" + Trim(nci))
            If Len(Trim(cta)) > 0 Then
                retorno.Append(s + vbTab + cta.Trim + vbTab + NSFormat(CI1, "###,###,##0.00") + vbTab + NSFormat(CR1, "###,###,##0.00") + vbTab + Trim(tiv) + vbTab + Trim(nci) + Ficha)

            Else
                retorno.Append(s + vbTab + vbTab + NSFormat(0, "###,###,##0.00") + vbTab + NSFormat(0, "###,###,##0.00") + vbTab + vbTab)
            End If
        Loop
        FS.Close()
        If retorno.Length > 0 Then retorno.Append(Chr(13))
        ' Pads with empty rows up to code 300; after 300 records NumRegistro is 301 and this loop
        ' does not run.
        For i As Integer = NumRegistro + 1 To 300
            retorno.Append(GetTIVA(i) + vbTab + vbTab + NSFormat(0, "###,###,##0.00") + vbTab + NSFormat(0, "###,###,##0.00") + vbTab + vbTab + Chr(13))
        Next
        Return retorno.ToString()
    End Function
    ''' <summary>
    ''' Below 100 the code is two digits ("07 "); from 100 it is a letter counted from A plus the
    ''' last digit. For example, 115 gives 15\10 = 1 → "B" and 15 Mod 10 = 5 → "B5 ", and 300 gives
    ''' "U0 ".
    ''' </summary>
    Public Function GetTIVA(ByVal NumVal As Integer) As String
        Dim s As String
        If NumVal < 100 Then
            s = Format(NumVal, "00")
        Else
            s = Chr((NumVal - 100) \ 10 + 65) & ((NumVal - 100) Mod 10)
        End If
        s = s & " "
        Return s
    End Function
End Class
