' Maps a pair of operation keys and a cash-customer flag to a short result code using one nested
' Select Case, with no shared state or side effects. The first key picks a family (F1 to F4, R1 to
' R5 or AJ). In the two F1 groups, a matching second key replaces F1 with an R code; elsewhere the
' second key is ignored.
Imports Newtonsoft.Json
Imports NSFileControl4
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Script.Serialization
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports System.Xml.XPath

Partial Public Class CNSII

    ''' <summary>
    ''' Select Case takes the first list that matches, so the order of the cases matters only if one
    ''' key appears in two lists.
    ''' </summary>
    Public Function AsignarTipoFraEmitidas(ByVal CLAVEOPERACION1 As String, ByVal CLAVEOPERACION2 As String, ByVal EsClienteContado As Boolean) As String
        Dim Resultado As String = ""

        ' In Visual Basic, Nothing compares equal to "", so a missing first key lands in the first
        ' group and starts as F1.
        Select Case CLAVEOPERACION1
            Case "", " ", "0", "C", "E", "EI", "ED", "EJ", "ER", "F", "G", "H", "IA", "IB", "II", "IE", "L", "LP", "M", "N", "P", "PI", "PS", "Q", "QA", "R", "RD", "RG", "S", "T", "U", "V", "W", "X0", "X1", "X2", "X4", "X5", "X6", "X7", "X8", "Y", "Y1", "OP", "ON"
                Resultado = "F1"
                ' A second key outside these lists leaves F1 in place: "C" with "S2" gives R2,
                ' while "C" with "X" stays F1.
                Select Case CLAVEOPERACION2
                    Case "D5", "S5"
                        Resultado = "R5"
                    Case "D1", "S1"
                        Resultado = "R1"
                    Case "D2", "S2"
                        Resultado = "R2"
                    Case "D3", "S3"
                        Resultado = "R3"
                    Case "D", "DA", "DB", "DI", "DE", "DR", "D4", "K", "KS", "S4"
                        ' -- Facturación por devoluciones
                        Resultado = "R4"
                End Select
            Case "A"
                Resultado = "F4"
            Case "B", "O"
                Resultado = "F3"
            Case "I", "OA", "OB", "OI", "OE", "OT"
                Resultado = "F1"
                ' This second-key override is the same as the one above, repeated for this group
                ' of first keys.
                Select Case CLAVEOPERACION2
                    Case "D5", "S5"
                        Resultado = "R5"
                    Case "D1", "S1"
                        Resultado = "R1"
                    Case "D2", "S2"
                        Resultado = "R2"
                    Case "D3", "S3"
                        Resultado = "R3"
                    Case "D", "DA", "DB", "DI", "DE", "DR", "D4", "K", "KS", "S4"
                        ' -- Facturación por devoluciones
                        Resultado = "R4"
                End Select
            Case "D", "DA", "DB", "DI", "DE", "DR", "D1", "D2", "D3", "D4", "D5", "K", "KS", "S1", "S2", "S3", "S4", "S5"
                ' --Notas por devol
                If EsClienteContado Then
                    Resultado = "R5"
                Else
                    Select Case CLAVEOPERACION1
                        Case "D5", "S5"
                            Resultado = "R5"
                        Case "D1", "S1"
                            Resultado = "R1"
                        Case "D2", "S2"
                            Resultado = "R2"
                        Case "D3", "S3"
                            Resultado = "R3"
                        Case "D", "DA", "DB", "DI", "DE", "DR", "D4", "K", "KS", "S4"
                            ' -- Facturación por devoluciones
                            Resultado = "R4"
                    End Select
                End If
            Case "J", "JE"
                Resultado = "F2"
            Case "JB"
                Resultado = "F3"
            Case "JR"
                Resultado = "R5"
            ' "NI" assigns nothing, so the function returns the empty string it started with.
            Case "NI"
            Case "AJ"
                Resultado = "AJ"
            Case Else
                Resultado = "F1"
        End Select

        Return Resultado
    End Function

End Class
