' Reads an .xlsx workbook by extracting its zip into a temporary folder, loading the sheet names
' from workbook.xml, each sheetN.xml as an XmlDocument and the shared strings, and then deleting
' the folder. A sheet's cells are parsed into rows of strings only when the sheet is first
' selected through SetActiveSheet. Reads return tab-separated text, a two-dimensional array or
' single cells, and stored SUM and IF formula text is evaluated at read time. ActiveSheet is
' shared state that most public calls change, and an empty sheet name means the current sheet.
' OpenBook must run before any read.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Linq
Imports System.Text
Imports System.IO.Compression

Public Class ExcelReader

#Region "Const"

    ''' <summary>
    ''' Reused by ReadSheet, which replaces it with a new builder on every call.
    ''' </summary>
    Private sb As StringBuilder
    ''' <summary>
    ''' Shared strings in index order, so a cell's "s" value is used directly as a position here.
    ''' </summary>
    Private StringValues As ArrayList
    ''' <summary>
    ''' The constructor sets the base path, and each OpenBook appends a time suffix to it and keeps
    ''' the result, so a second OpenBook adds a second suffix.
    ''' </summary>
    Private Tempdir As String
    ''' <summary>
    ''' Sheets in the order their sheet elements appear in workbook.xml; sheet numbers are 1-based
    ''' positions in this list.
    ''' </summary>
    Private Sheets As List(Of SheetData)
    Private SheetDir As String = ""
    ''' <summary>
    ''' Counts sheets as they are added, and the same count picks the file name, so the Nth sheet
    ''' name is paired with sheetN.xml.
    ''' </summary>
    Private SheetCount As Integer
    ''' <summary>
    ''' The sheet every read works on: the first sheet after OpenBook, and afterwards the one chosen
    ''' by SetActiveSheet or SetSheetNumber.
    ''' </summary>
    Private ActiveSheet As SheetData
    ''' <summary>
    ''' Caps the row number used to pad missing rows.
    ''' </summary>
    Private Const MaxSheetRows As Integer = 1048576
#End Region

#Region "Classes"

    ''' <summary>
    ''' A 1-based row and column taken from a reference such as "B12".
    ''' </summary>
    Private Class RC
        Public Row As Integer
        Public Col As Integer
    End Class

    ''' <summary>
    ''' Rows holds one List(Of String) per sheet row, padded so that index = row number - 1; Cols is
    ''' the widest row seen while parsing.
    ''' </summary>
    Private Class SheetData
        Public FullName As String = ""
        Public Num As Integer
        Public Name As String
        Public XML As New XmlDocument
        Public Rows As New ArrayList
        Public Cols As Integer = 0
        Public DataLoaded As Boolean = False
    End Class

#End Region

    Public Sub New(Tempdir1 As String)
        Tempdir = Tempdir1
    End Sub

    Public Sub OpenBook(Name As String)
        ' The time-of-day suffix, with ':' replaced by '_' so it is valid in a path, keeps folders
        ' from separate opens apart.
        Tempdir += Now.ToLongTimeString.Replace(":", "_")
        If Not Directory.Exists(Tempdir) Then
            Directory.CreateDirectory(Tempdir)
        End If

        ZipFile.ExtractToDirectory(Name, Tempdir)
        ' SheetDir must be set before LoadSheets, because AddSheet builds each sheet path from it.
        SheetDir = Tempdir + "\xl\worksheets"
        LoadSheets()
        LoadStrings(Tempdir)

        ' Selects the first sheet without parsing it; its rows are built on the first
        ' SetActiveSheet call.
        For Each Sheet In Sheets
            ActiveSheet = Sheet
            Exit For
        Next

        ' The folder can be removed here because each sheet XML and the shared strings are already
        ' held in memory.
        Directory.Delete(Tempdir, True)

    End Sub

    ''' <summary>
    ''' Number is 1-based; an unknown number returns a single empty element, Arr(0,0).
    ''' </summary>
    Public Function ReadSheetToArray(Number As Integer) As String(,)
        Dim Arr(0, 0) As String

        If Not SetSheetNumber(Number) Then
            Return Arr
        End If
        Return ReadSheetToArray(ActiveSheet.Name)
    End Function

    Public Function ReadSheetToArray(Name As String) As String(,)
        Dim Arr(0, 0) As String
        If Not SetActiveSheet(Name) Then
            Return Arr
        End If

        ' Sized (Rows, Cols) and filled from index 1, so row 0 and column 0 stay Nothing and
        ' Arr(r, c) matches sheet row r and column c; for example, 3 rows with a widest row of 4
        ' gives Arr(3,4).
        ReDim Arr(ActiveSheet.Rows.Count, ActiveSheet.Cols)
        Dim i As Integer = 0
        Dim j As Integer = 0
        For Each Row As List(Of String) In ActiveSheet.Rows
            i += 1
            j = 0
            For Each Cell As String In Row
                j += 1
                ' Stored formula text, kept when no computed value was saved, is evaluated instead
                ' of returned.
                If Cell.StartsWith("SUM(") Then
                    Arr(i, j) = GetSuma(Cell.Substring(4))
                ElseIf Cell.StartsWith("IF(") Then
                    Arr(i, j) = GetIF(Cell.Substring(3))
                Else
                    Arr(i, j) = Cell
                End If
            Next
        Next

        Return Arr
    End Function

    Public Function ReadSheet(Name As String) As String
        If Not SetActiveSheet(Name) Then
            Return ""
        End If
        Return ReadSheet()
    End Function

    Public Function ReadSheet(Number As Integer) As String
        If Not SetSheetNumber(Number) Then
            Return ""
        End If
        Return ReadSheet()
    End Function

    ''' <summary>
    ''' Counts from 1 through the list; 0, a negative number or a number above the sheet count
    ''' returns False and leaves ActiveSheet unchanged.
    ''' </summary>
    Private Function SetSheetNumber(Number As Integer) As Boolean
        Dim i As Integer = 1
        For Each Sheet As SheetData In Sheets
            If i = Number Then
                ActiveSheet = Sheet
                Return True
            End If
            i += 1
        Next
        Return False
    End Function

    Public Function ReadSheet() As String
        ' A sheet set by number, or the first one after OpenBook, is parsed here on first use.
        SetActiveSheet("")
        sb = New StringBuilder
        ' Each row becomes one line ending in CRLF, so padded empty rows appear as blank lines.
        For Each Row As List(Of String) In ActiveSheet.Rows
            Dim isfirst As Boolean = True
            For Each Cell As String In Row
                If Not isfirst Then
                    sb.Append(vbTab)
                Else
                    isfirst = False
                End If
                If Cell.StartsWith("SUM(") Then
                    sb.Append(GetSuma(Cell.Substring(4)))
                ElseIf Cell.StartsWith("IF(") Then
                    sb.Append(GetIF(Cell.Substring(3)))
                Else
                    sb.Append(Cell)
                End If
            Next
            sb.Append(vbCrLf)
        Next
        Return sb.ToString
    End Function

    Private Sub ReadSheetInner()

        ' Starts the recursive walk at the document's top-level nodes, appending rows in document
        ' order.
        For Each Xml As XmlNode In ActiveSheet.XML.ChildNodes
            GetNextNode(Xml)
        Next
    End Sub

    ''' <summary>
    ''' Each "row" element becomes one list in Rows; the walk then recurses into all children, but
    ''' only "row" elements add data.
    ''' </summary>
    Private Sub GetNextNode(Node As XmlNode)
        Dim Row As List(Of String)

        Select Case Node.Name
            Case ""
                Return
            Case "row"
                Row = New List(Of String)
                ' Takes the first attribute as the row number, so r must be the first attribute of
                ' the element.
                Dim r As String = Node.Attributes.Item(0).InnerText
                Dim rowNumber As Integer = Math.Min(CInt(r), MaxSheetRows)
                ' Pads skipped rows with empty lists so the row lands at index rowNumber - 1: if
                ' Rows is empty and r = "4", three empty rows are added and row 4 goes to index 3.
                While ActiveSheet.Rows.Count < rowNumber - 1
                    ActiveSheet.Rows.Add(Row)
                    Row = New List(Of String)
                End While

                For Each Cell As XmlNode In Node.ChildNodes
                    Select Case Cell.Name
                        Case "c"
                            ' The column letters of the cell reference give a zero-based
                            ' column: "C5" gives 2, "AB5" 27.
                            Dim ch As Integer = ConverttoRC(Cell.Attributes.Item(0).InnerText).Col - 1
                            ' Pads skipped cells with "" so the value lands at its column index:
                            ' with ch = 2 on an empty row, two "" are added and the value goes to
                            ' index 2.
                            While Row.Count < ch
                                Row.Add("")
                            End While
                            If Cell.HasChildNodes Then
                                If Cell.FirstChild.Name = "v" Then
                                    ' A type of "s" means the value is a shared-string index; an
                                    ' index outside the list gives "".
                                    Dim attrib As String = GetAttribute(Cell)
                                    If attrib = "s" Then
                                        Dim index As Integer = CInt(Cell.InnerText)
                                        If index >= 0 AndAlso index < StringValues.Count Then
                                            Row.Add(StringValues(index))
                                        Else
                                            Row.Add("")
                                        End If
                                    Else
                                        ' Other types keep the raw text of the v element.
                                        Row.Add(Cell.FirstChild.InnerText)
                                    End If
                                ElseIf Cell.LastChild.Name = "v" AndAlso Cell.LastChild.InnerText <> "" Then
                                    ' A formula keeps the value computed and stored beside it.
                                    Row.Add(Cell.LastChild.InnerText)
                                Else
                                    ' A formula with no stored value keeps its text, e.g.
                                    ' "SUM(A1:A3)", which is evaluated on read.
                                    Row.Add(Cell.FirstChild.InnerText)
                                End If
                            End If
                        Case "f"
                        Case Else

                    End Select
                Next
                ' Keeps Cols as the longest row, which sizes the array in ReadSheetToArray.
                If Row.Count > ActiveSheet.Cols Then
                    ActiveSheet.Cols = Row.Count
                End If
                ActiveSheet.Rows.Add(Row)
            Case Else

        End Select


        For Each node2 As XmlNode In Node.ChildNodes
            GetNextNode(node2)
        Next

    End Sub

    ''' <summary>
    ''' Row and Col are 1-based. A missing sheet returns "Sheet not found"; an index below 1 fails
    ''' inside the Try and returns "".
    ''' </summary>
    Public Function GetCellValue(Row As Integer, Col As Integer, Optional SheetName As String = "") As String
        If Not SetActiveSheet(SheetName) Then
            Return "Sheet not found"
        End If
        Try
            If Row > ActiveSheet.Rows.Count Then
                Return ""
            End If
            ' Rows omit trailing empty cells, so a column past a row's end is read as "".
            If Col > ActiveSheet.Rows(Row - 1).count Then
                Return ""
            End If
            If ActiveSheet.Rows(Row - 1)(Col - 1).STARTSWITH("SUM(") Then
                Return GetSuma(ActiveSheet.Rows(Row - 1)(Col - 1).substring(4))
            ElseIf ActiveSheet.Rows(Row - 1)(Col - 1).STARTSWITH("IF(") Then
                Return GetIF(ActiveSheet.Rows(Row - 1)(Col - 1).substring(3))
            Else
                Return ActiveSheet.Rows(Row - 1)(Col - 1)
            End If

        Catch ex As Exception

        End Try
        Return ""
    End Function

    Public Function GetCellValue(A1 As String, Optional SheetName As String = "") As String
        ' A range such as "A1:A3" adds Val of every cell in the rectangle; holding 1, 2 and 3, it
        ' returns " 6", because Str gives positive numbers a leading space. The sheet name is not
        ' passed on for ranges, so their cells come from the active sheet.
        If A1.Contains(":") Then
            Dim A12 As String() = A1.Split(":")
            Dim RC1 As RC = ConverttoRC(A12(0))
            Dim RC2 As RC = ConverttoRC(A12(1))
            Dim Sum As Double = 0.0
            For Row = RC1.Row To RC2.Row
                For Col = RC1.Col To RC2.Col
                    Sum += Val(GetCellValue(Row, Col))
                Next
            Next
            Return Str(Sum)
        Else
            Dim RC As RC = ConverttoRC(A1)
            Return GetCellValue(RC.Row, RC.Col, SheetName)
        End If
    End Function

    ''' <summary>
    ''' Leading letters form a base-26 column with A = 1; the remaining characters must parse as an
    ''' integer, or CInt throws.
    ''' </summary>
    Private Function ConverttoRC(A1 As String) As RC
        Dim RC As New RC
        Dim Int As Integer
        ' "B12" gives Row 12, Col 2, and "$AA$3" Row 3, Col 27.
        A1 = A1.Replace("$", "")
        Int = 0
        While Char.IsLetter(A1(Int))
            RC.Col = RC.Col * 26 + Asc(Char.ToUpper(A1(Int))) - 64
            Int += 1
        End While
        RC.Row = CInt(A1.Substring(Int))
        Return RC

    End Function

    ''' <summary>
    ''' Counts padded empty rows too; reading this selects the sheet and parses it if needed.
    ''' </summary>
    Public ReadOnly Property Rows(Optional SheetName As String = "") As Integer
        Get
            If Not SetActiveSheet(SheetName) Then
                Return 0
            End If
            Return ActiveSheet.Rows.Count
        End Get

    End Property

    ''' <summary>
    ''' Returns the cached width, recomputed from the rows only while it is 0, so an empty sheet
    ''' rescans on every call.
    ''' </summary>
    Public ReadOnly Property Cols(Optional SheetName As String = "") As Integer
        Get
            If Not SetActiveSheet(SheetName) Then
                Return 0
            End If
            If ActiveSheet.Cols > 0 Then
                Return ActiveSheet.Cols
            End If
            Dim Max As Integer
            For i = 0 To ActiveSheet.Rows.Count - 1
                If Max < ActiveSheet.Rows(i).count Then
                    Max = ActiveSheet.Rows(i).count
                End If
            Next
            ActiveSheet.Cols = Max
            Return Max

        End Get
    End Property

    ''' <summary>
    ''' Matches names without regard to case and takes the first match; "" keeps the current sheet.
    ''' An unknown name returns False and leaves ActiveSheet unchanged.
    ''' </summary>
    Public Function SetActiveSheet(Name As String) As Boolean
        Dim found As Boolean = False
        If Name <> "" Then
            Name = Name.ToUpper
            For Each Sheet As SheetData In Sheets
                If Sheet.Name.ToUpper = Name Then
                    ActiveSheet = Sheet
                    found = True
                    Exit For
                End If
            Next
        Else
            found = True
        End If

        If Not found Then
            Return False
        End If
        ' Parses each sheet only once; DataLoaded stops a later selection from appending its rows
        ' again.
        If Not ActiveSheet.DataLoaded Then
            ReadSheetInner()
            ActiveSheet.DataLoaded = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gets the text after "SUM(", drops the last character (the closing parenthesis) and splits on
    ''' commas. Each part is a cell or a range read through GetCellValue, and non-numeric results
    ''' are skipped: "A1,B1:B2)" adds A1 to the sum of B1 and B2. A referenced cell that holds
    ''' formula text is evaluated in turn.
    ''' </summary>
    Private Function GetSuma(Value As String) As String
        Value = Value.Substring(0, Value.Length - 1)
        Dim Val As String() = Value.Split(",")
        Dim S As String
        Dim Sum1 As Double = 0.0
        For i = 0 To Val.GetUpperBound(0)
            S = GetCellValue(Val(i)).Trim
            If IsNumeric(S) Then
                Sum1 += Conversion.Val(S)
            End If
        Next
        Return Str(Sum1)
    End Function

    ''' <summary>
    ''' Drops the closing parenthesis and splits on commas: "5&gt;3,yes,no)" becomes the condition
    ''' "5&gt;3" with the results "yes" and "no". A condition with neither "&gt;" nor "=" gives "".
    ''' </summary>
    Private Function GetIF(Value As String) As String
        Value = Value.Substring(0, Value.Length - 1)
        Dim Val As String() = Value.Split(",")
        If Val(0).Contains(">") Then
            Dim Vals As String() = Val(0).Split(">")
            ' The operands are compared as text, as written, not looked up as cells. ">" is tested
            ' before "=". The result is the second or third argument text as written, "" when a
            ' false condition has no third.
            If Vals(0) > Vals(1) Then
                Return Val(1)
            Else
                Return If(Val.Length > 2, Val(2), "")
            End If
        ElseIf Val(0).Contains("=") Then
            Dim Vals As String() = Val(0).Split("=")
            If Vals(0) = Vals(1) Then
                Return Val(1)
            Else
                Return If(Val.Length > 2, Val(2), "")
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the cell's "t" type attribute, or "" when it has none, which sends the value down
    ''' the raw-text path.
    ''' </summary>
    Private Function GetAttribute(Node As XmlNode) As String

        For i = 0 To Node.Attributes.Count - 1
            If Node.Attributes(i).Name = "t" Then
                Return Node.Attributes(i).Value
            End If
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Reads workbook.xml and walks it recursively, adding one SheetData for each sheet element it
    ''' finds, in document order.
    ''' </summary>
    Private Sub LoadSheets()
        Sheets = New List(Of SheetData)
        SheetCount = 0
        Dim doc As New XmlDocument
        doc.LoadXml(IO.File.ReadAllText(Tempdir + "\xl\workbook.xml"))
        For Each Xml As XmlNode In doc.ChildNodes
            LoadSheets2(Xml)
        Next

    End Sub

    ''' <summary>
    ''' Each call catches its own errors, so a sheet whose file fails to load is skipped while its
    ''' siblings are still handled; SheetCount has already moved past it.
    ''' </summary>
    Private Sub LoadSheets2(Node As XmlNode)
        Try
            Select Case Node.Name
                Case ""
                    Return
                Case "sheet"
                    For i = 0 To Node.Attributes.Count - 1
                        If Node.Attributes(i).Name = "name" Then
                            AddSheet(Node.Attributes(i).Value)
                            Exit For
                        End If
                    Next
            End Select


            For Each Node2 As XmlNode In Node.ChildNodes
                LoadSheets2(Node2)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads the sheet file at once; only its conversion to rows waits until the sheet is selected.
    ''' </summary>
    Private Sub AddSheet(name As String)
        SheetCount += 1
        Dim FileName As String = SheetDir + "\sheet" + CStr(SheetCount) + ".xml"

        Dim doc As New XmlDocument
        doc.LoadXml(IO.File.ReadAllText(FileName))

        Dim Data As SheetData = New SheetData With {.FullName = FileName, .Name = name, .Num = SheetCount, .XML = doc}
        Sheets.Add(Data)
    End Sub

    ''' <summary>
    ''' Leaves StringValues empty rather than Nothing when there is no shared-strings part, so the
    ''' bounds check in GetNextNode still works.
    ''' </summary>
    Private Sub LoadStrings(tempdir As String)
        StringValues = New ArrayList
        Dim doc As New XmlDocument
        ' A workbook with no text cells has no shared strings part.
        If Not IO.File.Exists(tempdir + "\xl\sharedStrings.xml") Then Return
        doc.LoadXml(IO.File.ReadAllText(tempdir + "\xl\sharedStrings.xml"))
        For Each Xml As XmlNode In doc.ChildNodes
            LoadStrings2(Xml)
        Next

    End Sub

    ''' <summary>
    ''' Walks the shared-strings document recursively; the children of each si are visited too, but
    ''' only si elements add values.
    ''' </summary>
    Private Sub LoadStrings2(Node As XmlNode)
        Try
            Select Case Node.Name
                Case ""
                    Return
                ' Each si entry adds exactly one value, "" if no text is found, so list positions
                ' match shared-string indexes. Rich text joins the text of its runs.
                Case "si"
                    If Node.FirstChild.Name = "t" Then
                        StringValues.Add(Node.FirstChild.InnerText)
                    ElseIf Node.FirstChild.Name = "r" Then
                        Dim Texto As String = ""
                        For Each Run As XmlNode In Node.ChildNodes
                            If Run.Name = "r" AndAlso Run.Item("t") IsNot Nothing Then Texto &= Run.Item("t").InnerText
                        Next
                        StringValues.Add(Texto)
                    Else
                        StringValues.Add("")
                    End If
            End Select


            For Each Node2 As XmlNode In Node.ChildNodes
                LoadStrings2(Node2)
            Next

        Catch ex As Exception

        End Try
    End Sub

End Class
