' Reads a company's activity headings for one year from NSFile data files, and maps the operation
' key of an issued invoice to a two-character type code. LeerEpigrafesdelaEmpresa fills a
' caller-supplied array, placing each heading at the slot given by its row's field 45. It reports
' the active heading and the count through ByRef arguments. TipoOperacionEmitidas is a lookup on
' the first key, where the cash-client flag decides between R5 and the R1–R4 codes for the D, S
' and K keys. Neither routine raises errors to the caller; a failure ends in default values.
Imports System.Security.Cryptography
Imports System.Web

Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Xml.XPath

Imports System.Net.Mail


Imports Infragistics
Imports Infragistics.Excel
Imports System.IO.Compression
Imports System.Web.Mail

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization


Partial Module LgVarios

    Sub LeerEpigrafesdelaEmpresa(ByRef elactivo As String, ByRef CantidadEp As Integer, ByVal Datosdir As String, ByVal Empresacn As String, ByVal Nifactivo As String, ByVal Globaldatadir As String, ByRef Epigrafesemp() As String, ByVal Elaño As String)

        Dim DatCg00File As New NSFileControl4.NSFile("", "", False)
        Dim DatGl00File As New NSFileControl4.NSFile("", "", False)
        ' The array is reallocated to 1001 empty slots before any check, so callers get a cleared
        ' array even when the routine exits early.
        ReDim Epigrafesemp(1000)

        Try

            ' A blank NIF, a blank directory or a NUL character in the NIF ends the call with
            ' elactivo empty and CantidadEp untouched, and the Finally block still runs.
            If Trim(Nifactivo) = "" Then
                elactivo = ""
                Exit Sub
            End If

            If Trim(Globaldatadir) = "" Then
                elactivo = ""
                Exit Sub
            End If


            If InStr(Nifactivo, vbNullChar) Then
                elactivo = ""
                Exit Sub
            End If

            DatCg00File.OpenFile(Globaldatadir & "DATCG00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
            DatCg00File.MoveFirst()

            DatGl00File.OpenFile(Globaldatadir & "DATGL00.nsd", System.Reflection.Assembly.GetExecutingAssembly)
            DatGl00File.MoveFirst()


            Dim LosEpigalmacen As Integer


            LosEpigalmacen = 0

            ' The year is built by prefixing "20", so Elaño is expected as two digits: "24"
            ' filters on año = 2024.
            DatCg00File.Filter("TIPO LINEA = ACTIVIDAD And NIF =" & Trim(Nifactivo) & " And año =20" & Elaño, 0, 2000000000)
            DatCg00File.MoveFirst()
            If DatCg00File.RecordCount <> 0 Then
                Do While Not DatCg00File.Eof()
                    If Trim(DatCg00File.KField(2)) <> "" Then
                        ' Field 45 is the slot index, and a value outside 0–1000 throws, is caught
                        ' and leaves CantidadEp unchanged. A later row with the same index
                        ' overwrites the earlier heading, yet both rows are counted.
                        Epigrafesemp(DatCg00File.KField(45)) = Trim(DatCg00File.KField(2))
                        ' Field 46 equal to "1" marks the active heading, and if several rows
                        ' carry it, the last one read wins.
                        If DatCg00File.KField(46) = "1" Then
                            elactivo = DatCg00File.KField(45)
                        End If
                        LosEpigalmacen = LosEpigalmacen + 1
                    End If
                    DatCg00File.MoveNext()
                Loop
            End If
            CantidadEp = LosEpigalmacen

        Catch ex As Exception
            ' Errors are swallowed, and the outputs keep whatever was written before the failure.
            Exit Sub
        Finally
            DatCg00File.CloseDB()

            DatGl00File.CloseDB()

        End Try
    End Sub

    Public Function TipoOperacionEmitidas(ByVal CLAVEOPERACION1 As String, ByVal CLAVEOPERACION2 As String, ByVal EsClienteContado As Boolean) As String

        TipoOperacionEmitidas = ""
        Try

            Select Case CLAVEOPERACION1
                Case "", " ", "0", "C", "E", "ED", "EJ", "ER", "F", "G", "H", "I", "IA", "IB", "II", "IE", "L", "LP", "M", "N", "OA", "OB", "OI", "OE", "OT", "P", "Q", "QA", "R", "RD", "RG", "S", "T", "U", "V", "W", "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8", "Y", "Y1"
                    TipoOperacionEmitidas = "F1"
                Case "A"
                    TipoOperacionEmitidas = "F4"
                Case "B", "O"
                    TipoOperacionEmitidas = "F3"
                Case "D", "DA", "DB", "DI", "DE", "DR", "D1", "D2", "D3", "D4", "D5", "K", "KS", "S1", "S2", "S3", "S4", "S5"
                    ' For a cash client every key in this group gives R5. Otherwise the digit
                    ' picks the code: "D1" gives R1, but "D1" with EsClienteContado True gives R5.
                    If EsClienteContado = True Then
                        TipoOperacionEmitidas = "R5"
                    Else
                        Select Case CLAVEOPERACION1
                            Case "D5", "S5"
                                TipoOperacionEmitidas = "R5"
                            Case "D1", "S1"
                                TipoOperacionEmitidas = "R1"
                            Case "D2", "S2"
                                TipoOperacionEmitidas = "R2"
                            Case "D3", "S3"
                                TipoOperacionEmitidas = "R3"
                            Case "D", "DA", "DB", "DI", "DE", "DR", "D4", "K", "KS", "S4"
                                TipoOperacionEmitidas = "R4"
                        End Select
                    End If
                Case "J"
                    TipoOperacionEmitidas = "F2"
                Case "JB"
                    TipoOperacionEmitidas = "F3"
                Case "JR"
                    TipoOperacionEmitidas = "R5"
                ' NI leaves the result empty, and it is the only key that returns an empty string.
                Case "NI"
                Case Else
                    ' Unlisted keys default to F1, as does any exception.
                    TipoOperacionEmitidas = "F1"
            End Select

        Catch ex As Exception
            TipoOperacionEmitidas = "F1"
        End Try

    End Function

End Module
