' Turns invoice records into tab-separated text lines, each ending in CRLF, for a display layer to
' split into rows and columns. One method reads the in-memory collection ELLIBROEMITIDAS. The
' other four open the NSSII table through MainMenu.SharedSubs.OpenTable for Empresa and DatosDir,
' filter it by register book and status (and by period in some cases), and walk it from MoveFirst
' to Eof. Each of those four closes the table in Finally and returns exception text in place of
' rows when reading fails.
Imports System.Text
Imports System
Imports NSFileControl4
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json

Partial Public Class CNSII


    ''' <summary>
    ''' Each element becomes one line of 15 fields: the last field ends in vbCrLf instead of vbTab.
    ''' Dato is declared As Object, so every member access is late-bound and is resolved only at run
    ''' time.
    ''' </summary>
    Public Function CrearEstructuraHTMLEmitidas() As String
        Dim outstr As New System.Text.StringBuilder
        Dim Dato As Object
        For Each Dato In ELLIBROEMITIDAS
            outstr.Append(Dato.COLEM01PERIODOLIQUIDACIONEJERCICIO & vbTab)
            outstr.Append(Dato.COLEM02PERIODOLIQUIDACIONPERIODO & vbTab)
            outstr.Append(Dato.COLEM06FECHAEXPEDICIONFACTURAEMISOR & vbTab)
            outstr.Append(Dato.COLEM24FACTURAEXPEDIDAREFEXTERNA & vbTab)
            ' Exactly one counterparty identifier column is written. It holds the NIF when that
            ' value is non-blank after trimming, otherwise the other-ID value.
            If Trim(Dato.COLEM42FACTURAEXPEDIDACONTRAPARTENIF) <> "" Then
                outstr.Append(Dato.COLEM42FACTURAEXPEDIDACONTRAPARTENIF & vbTab)
            Else
                outstr.Append(Dato.COLEM45FACTURAEXPEDIDACONTRAPARTEIDOTROID & vbTab)
            End If
            outstr.Append(Dato.COLEM40FACTURAEXPEDIDACONTRAPARTENOMBRERAZON & vbTab)
            outstr.Append(Dato.COLEM23FACTURAEXPEDIDADESCRIPCIONOPERACION & vbTab)
            outstr.Append(Dato.COLEM04NUMSERIEFACTURAEMISOR & vbTab)
            outstr.Append(Dato.COLEM07FACTURAEXPEDIDATIPOFACTURA & vbTab)
            outstr.Append(Dato.COLEM47BASETOTAL & vbTab) 'BASE IMPONIBLE
            outstr.Append(Dato.COLEM46CUOTADEDUCIBLE & vbTab)
            outstr.Append(Dato.COLEM21FACTURAEXPEDIDAIMPORTETOTAL & vbTab) 'IMPORTE TOTAL
            outstr.Append("Ver Incidencia" & vbTab)
            outstr.Append("Images\bt2\rubber.png" & vbTab)
            ' Maps the numeric state to a status word for the last column. Codes outside 0 to 3
            ' fall back to "SinError", the same as 0.
            Select Case Dato.COLEM00ESTADOFACTURA
                Case 0
                    outstr.Append("SinError" & vbCrLf)
                Case 1
                    outstr.Append("ConAviso" & vbCrLf)
                Case 2
                    outstr.Append("ConError" & vbCrLf)
                Case 3
                    outstr.Append("ConErrorGrave" & vbCrLf)
                Case Else
                    outstr.Append("SinError" & vbCrLf)
            End Select
        Next
        CrearEstructuraHTMLEmitidas = outstr.ToString
    End Function
    ''' <summary>
    ''' Filtro is expected as "book|month". A value without "|" makes Filtre(1) out of range, and
    ''' that read happens before the Try.
    ''' </summary>
    Public Function LeerCorrectas(ByVal Filtro As String) As String
        Dim NSF4 As New NSFileControl4.NSFile("", "", False)
        Dim Filtre() As String = Split(Filtro, "|")
        Dim key As Long
        Dim fila As Long
        Dim outstr As New System.Text.StringBuilder
        Dim estado As String
        estado = ""

        MainMenu.SharedSubs.OpenTable(NSF4, Empresa, "NSSII", DatosDir)

        ' Normalises the month to two digits so it matches the filter text. For example "3"
        ' becomes "03", "3x" also becomes "03" because Val stops at the first non-digit, and "abc"
        ' becomes "00".
        Dim mesnum As Integer = CInt(Val(Filtre(1)))
        Filtre(1) = mesnum.ToString("00")
        Try
            NSF4.Filter("LIBRO REGISTRO = " & Trim(Filtre(0)) & " AND PERIODO = " & Filtre(1) & " AND ESTADO =CORRECTO", 0, 2000000000, "", "")
            NSF4.MoveFirst()

            While Not NSF4.Eof
                ' key counts rows from 1, so the first row is tagged "even", the second "odd", and
                ' so on alternately.
                key += 1
                ' Each line has 20 fields: fields 1 to 14 trimmed, fields 93 and 99 untrimmed, an
                ' empty column, two image paths, and the parity tag.
                For fila = 1 To 14
                    outstr.Append(NSF4.KField(fila).Trim & vbTab)
                Next
                outstr.Append(NSF4.KField(93) & vbTab)
                outstr.Append(NSF4.KField(99) & vbTab)
                outstr.Append("" & vbTab)
                outstr.Append("Images\bt2\spanishrevenue.png" & vbTab)
                outstr.Append("Images\bt2\InvoiceSearch.png" & vbTab)
                If key Mod 2 = 0 Then
                    outstr.Append("odd")
                Else
                    outstr.Append("even")
                End If
                outstr.Append(vbCrLf)
                NSF4.MoveNext(True)
            End While
        Catch ex As Exception
            ' Rows built before the failure are dropped, because the check below only uses outstr
            ' when estado is still empty.
            estado = ex.Message()
        Finally
            NSF4.CloseDB()
        End Try

        ' With no exception and no matching records, the result is an empty string.
        If estado = "" Then
            estado = outstr.ToString
        End If

        LeerCorrectas = estado
    End Function
    ''' <summary>
    ''' Filtro here is only the book, trimmed. There is no period filter, so every period with
    ''' status INCORRECTO is included, sorted on PERIODO before the walk. The line layout is the
    ''' same as in LeerCorrectas.
    ''' </summary>
    Public Function LeerIncorrectas(ByVal Filtro As String) As String
        Dim NSF4 As New NSFileControl4.NSFile("", "", False)
        Dim key As Long
        Dim fila As Long
        Dim outstr As New System.Text.StringBuilder
        Dim estado As String
        estado = ""

        MainMenu.SharedSubs.OpenTable(NSF4, Empresa, "NSSII", DatosDir)
        Try
            NSF4.Filter("LIBRO REGISTRO = " & Trim(Filtro) & " AND ESTADO =INCORRECTO", 0, 2000000000, "", "")
            NSF4.MoveFirst()

            NSF4.Sort("PERIODO")

            While Not NSF4.Eof
                key += 1
                For fila = 1 To 14
                    outstr.Append(NSF4.KField(fila).Trim & vbTab)
                Next
                outstr.Append(NSF4.KField(93) & vbTab)
                outstr.Append(NSF4.KField(99) & vbTab)
                outstr.Append("" & vbTab)
                outstr.Append("Images\bt2\spanishrevenue.png" & vbTab)
                outstr.Append("Images\bt2\InvoiceSearch.png" & vbTab)
                If key Mod 2 = 0 Then
                    outstr.Append("odd")
                Else
                    outstr.Append("even")
                End If
                outstr.Append(vbCrLf)
                NSF4.MoveNext(True)
            End While
        Catch ex As Exception
            estado = ex.Message
        Finally
            NSF4.CloseDB()
        End Try

        If estado = "" Then
            estado = outstr.ToString
        End If
        LeerIncorrectas = estado
    End Function
    ''' <summary>
    ''' Same layout and flow as LeerIncorrectas, selecting status ACEPTADOCONERRORES across all
    ''' periods and sorting on PERIODO.
    ''' </summary>
    Public Function LeerAceptConErrores(ByVal Filtro As String) As String
        Dim NSF4 As New NSFileControl4.NSFile("", "", False)
        Dim key As Long
        Dim fila As Long
        Dim outstr As New System.Text.StringBuilder
        Dim estado As String
        estado = ""

        MainMenu.SharedSubs.OpenTable(NSF4, Empresa, "NSSII", DatosDir)
        Try
            NSF4.Filter("LIBRO REGISTRO = " & Trim(Filtro) & " AND ESTADO =ACEPTADOCONERRORES", 0, 2000000000, "", "")
            NSF4.MoveFirst()
            NSF4.Sort("PERIODO")
            While Not NSF4.Eof
                key += 1
                For fila = 1 To 14
                    outstr.Append(NSF4.KField(fila).Trim & vbTab)
                Next
                outstr.Append(NSF4.KField(93) & vbTab)
                outstr.Append(NSF4.KField(99) & vbTab)
                outstr.Append("" & vbTab)
                outstr.Append("Images\bt2\spanishrevenue.png" & vbTab)
                outstr.Append("Images\bt2\InvoiceSearch.png" & vbTab)
                If key Mod 2 = 0 Then
                    outstr.Append("odd")
                Else
                    outstr.Append("even")
                End If
                outstr.Append(vbCrLf)
                NSF4.MoveNext(True)
            End While
        Catch ex As Exception
            estado = ex.Message
        Finally
            NSF4.CloseDB()
        End Try

        If estado = "" Then
            estado = outstr.ToString
        End If
        LeerAceptConErrores = estado
    End Function
    ''' <summary>
    ''' Libro and Mes go into the filter as given, without the trimming or zero-padding used in
    ''' LeerCorrectas. Mes must therefore already match the stored period text, for example "03".
    ''' </summary>
    Public Function LeerAnuladas(ByVal Libro As String, ByVal Mes As String) As String
        Dim NSF4 As New NSFileControl4.NSFile("", "", False)
        Dim outstr As New System.Text.StringBuilder
        Dim estado As String
        estado = ""
        MainMenu.SharedSubs.OpenTable(NSF4, Empresa, "NSSII", DatosDir)
        Try
            NSF4.Filter("LIBRO REGISTRO =" & Libro & " AND ESTADO =ANULADO AND PERIODO =" & Mes, 0, 2000000000, "", "")
            NSF4.MoveFirst()
            ' An empty selection is reported with a "MSG " prefixed message rather than an empty
            ' string, so callers can tell it apart from rows.
            If NSF4.RecordCount = 0 Then
                estado = "MSG No hay datos que mostrar"
            Else
                While Not NSF4.Eof
                    ' Writes fields 1 to 15, all trimmed, with no image or parity columns. Field
                    ' 15 closes the line with vbCrLf.
                    outstr.Append(NSF4.KField(1).Trim & vbTab)
                    outstr.Append(NSF4.KField(2).Trim & vbTab)
                    outstr.Append(NSF4.KField(3).Trim & vbTab)
                    outstr.Append(NSF4.KField(4).Trim & vbTab)
                    outstr.Append(NSF4.KField(5).Trim & vbTab)
                    outstr.Append(NSF4.KField(6).Trim & vbTab)
                    outstr.Append(NSF4.KField(7).Trim & vbTab)
                    outstr.Append(NSF4.KField(8).Trim & vbTab)
                    outstr.Append(NSF4.KField(9).Trim & vbTab)
                    outstr.Append(NSF4.KField(10).Trim & vbTab)
                    outstr.Append(NSF4.KField(11).Trim & vbTab)
                    outstr.Append(NSF4.KField(12).Trim & vbTab)
                    outstr.Append(NSF4.KField(13).Trim & vbTab)
                    outstr.Append(NSF4.KField(14).Trim & vbTab)
                    outstr.Append(NSF4.KField(15).Trim & vbCrLf)
                    NSF4.MoveNext(True)
                End While
            End If
        Catch ex As Exception
            ' The "ERROR: " prefix separates failures from the "MSG " case and from data.
            estado = "ERROR: " & ex.Message
        Finally
            NSF4.CloseDB()
        End Try

        ' outstr is non-empty only when at least one record was written. The estado test keeps a
        ' "MSG " or "ERROR: " text from being overwritten.
        If estado = "" And outstr.ToString <> "" Then
            estado = outstr.ToString
        End If
        LeerAnuladas = estado
    End Function
End Class
