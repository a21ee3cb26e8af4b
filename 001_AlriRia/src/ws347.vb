''' <summary>
''' Builds company data file paths and offers helpers for 347 and 415 report output. Setup, shared
''' by both constructors, stores the directories, splits the option string on "|" and derives the
''' EXTRA, IVA01, RET01 and PLANC paths from the data directory and the value Main1.GetComun
''' returns. UltimoInforme347 reads stored report text, picking the file from values of M; the
''' conversion functions turn DataSet and DataTable contents into tab-separated text, HTML or CSV.
''' The lookup helpers check account prefixes and collection keys, and the nested classes hold
''' per-NIF, per-account and per-period figures.
''' </summary>
Public Class Ws347
    Dim M As AlriRia.Menu
    Dim IVA1 As String = ""
    Dim Extra1 As String = ""
    Dim Ret01 As String = ""
    Dim Planc As String = ""
    Dim Empresa As String
    Dim ConfigDir As String
    Dim Opcion() As String
    Dim DatosDir As String = ""
    Dim GlobalDdir As String = ""
    Dim R347 As String = ""
    ''' <summary>
    ''' Only this constructor assigns M, which UltimoInforme347 needs; it passes an empty option, so
    ''' Opcion becomes a one-element array holding an empty string.
    ''' </summary>
    Sub New(ByVal M1 As AlriRia.Menu, DatosDir1 As String, ByVal Empresa1 As String, Globaldatadir1 As String, Configdir1 As String, ruta347 As String)
        M = M1
        Setup(Configdir1, DatosDir1, "", Empresa1, Globaldatadir1, ruta347)

    End Sub
    Sub New(ByVal Configdir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String, Globaldatadir1 As String, ruta347 As String)
        Setup(Configdir1, DatosDir1, Opcion1, Empresa1, Globaldatadir1, ruta347)
    End Sub
    Private Sub Setup(ByVal ConfigDir1 As String, ByVal DatosDir1 As String, ByVal Opcion1 As String, ByVal Empresa1 As String, Globaldatadir1 As String, ruta347 As String)
        ConfigDir = ConfigDir1
        DatosDir = DatosDir1
        Opcion = Opcion1.Split("|"c)
        Empresa = Empresa1
        GlobalDdir = Globaldatadir1
        Dim Global1 As String = Main1.GetComun(Empresa1, DatosDir)

        Extra1 = DatosDir & "EXTRA" & Global1 & ".NSD"
        IVA1 = DatosDir & "IVA01" & Global1 & ".NSD"
        Ret01 = DatosDir & "RET01" & Global1 & ".NSD"
        Planc = DatosDir & "PLANC" & Global1 & ".NSD"
        R347 = ruta347
    End Sub

    Public Function Informe347() As String


        Return ""

    End Function
    Public Function UltimoInforme347() As String
        Dim rutainf As String = R347 & "PDF347.TXT"
        Dim Modelo347 As String = "347"
        ' A first value other than "347" selects the 415 files, and the last value picks the
        ' format: first "347" with last "3" reads R347 & "EXCEL347.TXT", and codes other than "0"
        ' or "3" fall back to PDF. R347 is joined without a separator, and a missing file throws
        ' out of this function.
        If M.GetValue(0) <> "347" Then
            Modelo347 = "415"
        End If

        Select Case M.GetValue(M.Count - 1)
            Case "0" 'HTML
                rutainf = R347 & "HTML" & Modelo347 & ".TXT"
            Case "3" 'Excel
                rutainf = R347 & "EXCEL" & Modelo347 & ".TXT"
            Case Else 'PDF
                rutainf = R347 & "PDF" & Modelo347 & ".TXT"
        End Select
        Return System.IO.File.ReadAllText(rutainf)
    End Function
    Public Function DataSetToHtml(ByVal ds As Data.DataSet, ByVal Lascabeceras As String) As String


        ' Only the first table named "LISTADO", in any letter case, is used, and it comes back as
        ' tab-separated text from DataTableToString rather than HTML; with no such table the
        ' result is empty.
        For Each dt As Data.DataTable In ds.Tables
            If dt.TableName.ToUpper() = "LISTADO" Then
                Return DataTableToString(dt, Lascabeceras)
            End If
        Next

        Return ""
    End Function
    Public Function DataTableToString(dt As Data.DataTable, ByVal Lascabeceras As String) As String

        Dim strBuilder As New Text.StringBuilder()

        Dim Counter As Integer = dt.Columns.Count
        Dim i As Integer = 0

        ' Do column headers. 
        For Each col As Data.DataColumn In dt.Columns

            strBuilder.Append(col.ColumnName)

            i += 1

            ' Counter keeps a tab from following the last column, so columns a, b, c give a, tab,
            ' b, tab, c, followed by the "@/" marker and a line break.
            If i < Counter Then

                strBuilder.Append(vbTab)

            End If

        Next

        Lascabeceras = strBuilder.ToString
        i = 0

        'TAG
        strBuilder.Append("@/")
        strBuilder.Append(vbNewLine)
        ' Now do rows (in DataTable speak a "row" is a "DataRow"). 
        For Each row As Data.DataRow In dt.Rows

            For Each col As Data.DataColumn In dt.Columns

                strBuilder.Append(row(col).ToString())

                i = i + 1

                If i < Counter Then

                    strBuilder.Append(vbTab)

                End If

            Next
            ' i counts columns within one row and must be reset here, otherwise from the second
            ' row on it never drops below Counter and no tabs are written.
            i = 0

            strBuilder.Append(vbNewLine)

        Next

        ' Success. 
        Return strBuilder.ToString()

    End Function

    Public Function DataTableToHtml(dt As Data.DataTable) As String


        Dim strBuilder As New Text.StringBuilder()

        ' Begin the table. 
        strBuilder.Append("<table border='1'>")

        ' Begin the first row of the table. 
        strBuilder.Append("<tr>")

        ' Do column headers. 
        For Each col As Data.DataColumn In dt.Columns

            strBuilder.Append("<th>" & col.ColumnName & "</th>")

        Next

        ' End the first row. 
        strBuilder.Append("</tr>")

        ' Now do rows (in DataTable speak a "row" is a "DataRow"). 
        For Each row As Data.DataRow In dt.Rows

            ' Begin a new row. 
            strBuilder.Append("<tr>")

            For Each col As Data.DataColumn In dt.Columns

                strBuilder.Append("<td>" & row(col).ToString() & "</td>")

            Next

            ' End this row. 
            strBuilder.Append("</tr>")

        Next

        ' End the table. 
        strBuilder.Append("</table>")

        ' Success. 
        Return strBuilder.ToString()

    End Function

    Function DataSetToCsv(ds As Data.DataSet) As String
        Dim csv As New Text.StringBuilder()
        For Each dt As Data.DataTable In ds.Tables
            csv.AppendLine("[" & dt.TableName & "]")
            ' Each table becomes a "[name]" line, a quoted header line, one quoted line per row
            ' and a blank line; inner quotes are doubled, so He said "hi" becomes "He said
            ' ""hi""".
            csv.AppendLine(String.Join(",", dt.Columns.Cast(Of Data.DataColumn).Select(Function(c) $"""{c.ColumnName}""")))
            For Each row As Data.DataRow In dt.Rows
                Dim values = row.ItemArray.Select(Function(f) $"""{f.ToString().Replace("""", """""")}""")
                csv.AppendLine(String.Join(",", values))
            Next
            csv.AppendLine()
        Next

        Return csv.ToString()
    End Function

    Function AcumularXLibro() As String

        Return ""
    End Function

    Public Function CompruebaCuentas(ByVal lascuentas As String, ByVal lacuenta As String) As Boolean
        Dim proceso1 As Boolean = False
        Dim sp1() As String = Split(lascuentas, ",")
        ' Each non-blank entry is trimmed and compared with that many leading characters of
        ' lacuenta, so "430, 4100" matches "43000012" through "430"; an entry longer than lacuenta
        ' matches only if equal to it.
        For i1 As Integer = 0 To UBound(sp1)
            If Trim(sp1(i1)) <> "" Then
                Dim st789 As String = Mid(lacuenta, 1, Len(Trim(sp1(i1))))
                If Trim(sp1(i1)) = st789 Then
                    proceso1 = True
                    Exit For
                End If
            End If
        Next
        Return proceso1
    End Function
    Function CheckNIF(ByVal NIF As String, ByVal IVA_NIF As Collection)
        Try
            ' A missing key makes the Collection lookup throw, which is turned into Nothing, so
            ' callers test for Nothing instead of handling an error.
            Return IVA_NIF.Item(NIF)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Function CheckCTA(ByVal Cuenta As String, ByVal colP As Collection)
        Try
            ' Same pattern: Nothing means colP holds no item under Cuenta.
            Return colP(Cuenta)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Class Class347
        Public Per As Integer
        Public Importe As Double

    End Class
    Public Class Class347CTA
        Public Cuenta As String

        Public clave As String
        ''' <summary>
        ''' ANUAL, INM and ARR each hold Class347 entries pairing a period number with an amount.
        ''' </summary>
        Public ANUAL As New List(Of Class347)
        Public INM As New List(Of Class347)
        Public ARR As New List(Of Class347)
        Public CC As Boolean
        Public ISP As Boolean
        Public ImpCC As Double
        Public Omitir As Boolean
        Public CVP As String
        Public RETEN As Double

    End Class
    Public Class Class347NIF
        Public NIF As String
        ''' <summary>
        ''' Keyed by string, so each key holds at most one Class347CTA for this NIF.
        ''' </summary>
        Public Cuenta As New Dictionary(Of String, Class347CTA)
        Public nombre As String
        Public Prov As String
        Public Pais As String
        Public METALICO As Double
        Public EJER As String
        Public TOTAL As Double
        Public ORIGEN As String
    End Class
    Public Class Class347Ret
        Public Cuenta As String
        Public Asientos As String
        Public Importe As Double
    End Class
    Public Class Classerr
        Public Asiento As String
        Public Mensaje As String
    End Class
End Class
