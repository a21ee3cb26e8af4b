' Turns the records of an NSFile table into other forms: typed DataTables and DataSets (optionally
' with child tables for linked fields and relations between them), XML, and JSON, and also returns
' runs of rows taken along an index or along record numbers. GetNSFJsonInfo is the shared core: it
' resolves the requested fields through EnlaceData, reads each selected record, and packs plain
' values and linked rows into an NSInfo that the DataSet and JSON builders then reshape. Records
' are read by walking the 1-based Nregs array and setting NREG to each entry. GetNSFJsonInfo puts
' the cursor and filter state back afterwards, whereas the two series methods leave Nregs replaced
' and the filter on.
Imports System.Globalization
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection
Imports System.Web
Imports System.Web.Script.Serialization

Partial Public Class NSFile
    Implements IDisposable

    ''' <summary>
    ''' Builds an NSInfo holding column metadata (field ids, names, types, lengths) and one Record
    ''' per selected record. NREG, Nregs, m_FilterOn and ActivateJSON are saved first and put back
    ''' in the Finally block, so callers find them unchanged even when an exception escapes.
    ''' </summary>
    Private Function GetNSFJsonInfo(ByVal AddBookMark As Boolean, ByVal AddUnderline As Boolean, ByVal EscapeControlCharacters As Boolean, ByVal ParamArray Field() As Object) As NSInfo
        Dim _ActivateJSON As Boolean = ActivateJSON
        Dim _m_FilterOn As Boolean = m_FilterOn
        Dim _NREG As Integer = NREG
        Dim _Nregs() As Integer = Nregs

        ' ActivateJSON takes the caller's EscapeControlCharacters only for the duration of this
        ' call; Finally restores the previous value.
        ActivateJSON = EscapeControlCharacters

        Dim R As New NSInfo
        Try

            ' With no filter the selection becomes just the current record: Nregs(1) = NREG, with
            ' slot 0 unused. If no record is current (NREG = 0), an empty NSInfo is returned and
            ' Finally still restores state.
            If Not m_FilterOn Then
                If NREG = 0 Then Return R
                ReDim Nregs(1)
                Nregs(1) = NREG
                m_FilterOn = True
            End If

            ' No requested fields means every field 0..TP, in order. Otherwise field 0 is
            ' prepended unless it is already first, e.g. (3, 5) becomes (0, 3, 5), so the first
            ' value of each record is always field 0.
            If IsNothing(Field) OrElse Field.Length = 0 Then
                ReDim Field(TP)
                For n As Integer = 0 To TP
                    Field(n) = n
                Next
            Else
                If Not Field(0) = "0" Then
                    ' ReDim Preserve to the old Length adds one slot; the loop then shifts every
                    ' item one place right, working from the end, before slot 0 is overwritten.
                    ReDim Preserve Field(Field.Length)
                    For n As Integer = Field.Length - 1 To 1 Step -1
                        Field(n) = Field(n - 1)
                    Next
                    Field(0) = 0
                End If

            End If

            ' Metadata is matched to Field by position (n2), so this relies on EnlaceData
            ' returning one entry per requested field in the same order.
            Dim ENList As List(Of GetData) = EnlaceData(Field)
            R.TableDescription = TableDescripcion
            R.Table = TableName
            R.File = DataFileName
            R.TableDir = m_TableDir
            R.CodeBase = AssemblyCodeBase
            R.EnlaceData = ENList
            Dim n2 As Integer = 0

            ' A simple field uses its own name, its D() type and its E() length. A linked field
            ' with more than one non-empty remote return name is presented as a single Int32
            ' column named after the linked table; otherwise it takes the name, type and length of
            ' the first remote return field.
            For Each GD As GetData In ENList
                If GD.Tipo = DataType.Simple Then
                    R.Fields.Add(Field(n2))
                    If AddUnderline Then
                        Dim S As String = FieldNames(CInt(Field(n2)))
                        R.Names.Add(S.Replace(" ", "_"))
                    Else
                        R.Names.Add(FieldNames(CInt(Field(n2))))
                    End If
                    R.Types.Add(D(CInt(Field(n2))))
                    R.Lengths.Add(E(CInt(Field(n2))))
                Else
                    R.Fields.Add(Field(n2))
                    If GD.Enlace.RemoteReturnFieldNames.Where(Function(c) Not String.IsNullOrEmpty(c)).Count > 1 Then
                        If AddUnderline Then
                            R.Names.Add(GD.Enlace.TableName.Replace(" ", "_"))
                        Else
                            R.Names.Add(GD.Enlace.TableName)
                        End If
                        R.Types.Add(4)
                        R.Lengths.Add(4)
                    Else
                        If AddUnderline Then
                            R.Names.Add(GD.Enlace.RemoteReturnFieldNames(0).Replace(" ", "_"))
                        Else
                            R.Names.Add(GD.Enlace.RemoteReturnFieldNames(0))
                        End If
                        R.Types.Add(GD.Enlace.RemoteReturnFieldTypes(0))
                        R.Lengths.Add(GD.Enlace.RemoteReturnFieldLengths(0))
                    End If
                End If
                n2 += 1
            Next

            ' For each selected record, NREG is moved first so that Fields() and GetEnlaceData
            ' read that record.
            For n As Integer = 1 To Nregs.GetUpperBound(0)
                NREG = Nregs(n)
                Dim rc As New NSInfo.Record(R.Names)
                rc.RecordNumber = NREG
                rc.Operation = NSInfo.Operation.Edit
                ' Here n2 counts only linked fields, because it is advanced inside the Else
                ' branch: the first linked field is 0, the second 1, and so on. That number ties
                ' the "LinkData-n" placeholder to its LinkData entries, and GetDataSetOf and
                ' GetJson rely on the same numbering.
                n2 = 0
                For Each GD As GetData In ENList
                    If GD.Tipo = DataType.Simple Then
                        rc.Values.Add(Fields(GD.Field))
                    Else
                        Dim Cont As Boolean = False
                        ' A linked result collapses to a plain value when it has no rows (an empty
                        ' string) or a single row with a single item. Anything else is stored as a
                        ' placeholder value plus one LinkData per row.
                        Dim MData As List(Of ArrayList) = GetEnlaceData(GD, AddBookMark)
                        If MData.Count = 0 Then
                            rc.Values.Add("")
                            Cont = True
                        ElseIf MData.Count = 1 Then

                            For Each DR As ArrayList In MData
                                If DR.Count = 1 Then
                                    rc.Values.Add(DR.Item(0).ToString)
                                    Cont = True
                                End If
                            Next
                        End If

                        If Not Cont Then
                            rc.Values.Add("LinkData-" & n2)
                            For Each DR As ArrayList In MData
                                Dim LD As New NSInfo.LinkData
                                LD.Number = n2
                                Dim n3 As Integer = 0
                                For Each V As String In DR
                                    ' With AddBookMark, the first item of each row is taken as the
                                    ' linked record's bookmark and kept in Record. The remaining
                                    ' items become Values, so Values line up with the remote
                                    ' return fields by position.
                                    If n3 = 0 And AddBookMark Then
                                        LD.Record = V
                                        n3 = 1
                                    Else
                                        LD.Values.Add(V)
                                    End If
                                Next
                                rc.LinkData.Add(LD)
                            Next
                        End If

                        n2 += 1
                    End If
                Next
                R.Records.Add(rc)
            Next


            ' The linked NSFile instances opened for the lookups are closed only after every
            ' record has been read.
            For Each G As GetData In ENList
                If G.Tipo > DataType.Simple Then
                    G.NSF.CloseDB()
                End If
            Next

            Return R
        Finally
            ActivateJSON = _ActivateJSON
            m_FilterOn = _m_FilterOn
            NREG = _NREG
            Nregs = _Nregs
        End Try
    End Function
    ''' <summary>
    ''' Builds a DataSet from this table plus each file in the same folder whose name differs only
    ''' in its first five characters. Example: for C:\d\ABCDEfile.dat, Data is "file.dat" (the +6
    ''' skips the backslash and five characters) and the search pattern is "?????file.dat".
    ''' </summary>
    Public Function GetDataSetOfAllTables(ByVal DataSetName As String, Optional ByVal IgnoreErrors As Boolean = False) As DataSet
        Dim Directorio As String = DataFileName.Substring(0, DataFileName.LastIndexOf("\"))
        Dim Data As String = DataFileName.Substring(DataFileName.LastIndexOf("\") + 6)
        Dim DS As New DataSet
        DS.DataSetName = DataSetName
        DS.Tables.Add(GetDataTable)
        With New System.IO.DirectoryInfo(Directorio)
            Dim Errores As String = ""
            For Each FI As FileInfo In .GetFiles("?????" & Data)
                ' Files whose name contains this table's name are skipped, which keeps the already
                ' added table from being added again. Every other match is opened with the table
                ' directory, or with the assembly at AssemblyCodeBase when one is set, sorted on
                ' index 1 and converted with GetDataTable.
                If Not FI.Name.Contains(TableName) Then
                    Try
                        If IsNothing(AssemblyCodeBase) Or AssemblyCodeBase = "" Then
                            Using R1 As New NSFile(FI.FullName, m_TableDir, False)
                                R1.SortOnIndex(1)
                                DS.Tables.Add(R1.GetDataTable)
                            End Using
                        Else
                            Dim A As Assembly = Assembly.LoadFrom(AssemblyCodeBase)
                            Using R1 As New NSFile(FI.FullName, A, False)
                                R1.SortOnIndex(1)
                                DS.Tables.Add(R1.GetDataTable)
                            End Using
                        End If


                    Catch ex As Exception
                        ' Failures, including a duplicate table name rejected by DS.Tables.Add,
                        ' are collected instead of stopping the scan. The joined messages are
                        ' raised as error 50125 at the end unless IgnoreErrors is set; in that
                        ' case the failed files are simply absent from the result.
                        Errores = Errores & ex.Message & Environment.NewLine
                    End Try
                End If
            Next

            If Errores.Length > 0 Then
                If Not IgnoreErrors Then Err.Raise(50125, , Errores)
            End If
        End With

        Return DS
    End Function
    ''' <summary>
    ''' Copies every field of every record listed in Nregs into a typed DataTable, with field 0
    ''' becoming the Int32 column ParentId. Type codes map as follows: 1 to Int16, 2 and 6 to
    ''' Single, 4 to Int32, 3, 7 and 80 to 85 to Double, 5 to DateTime, and 8, 20 and anything else
    ''' to String (the DataColumn default).
    ''' </summary>
    Public Function GetDataTable() As DataTable
        Dim T As New DataTable, R As DataRow
        T.TableName = TableName.Replace(" ", "_")
        Dim FN(FieldCount) As String
        For n As Integer = 0 To FieldCount
            FN(n) = FieldName(n).Replace(" ", "_")
            If n = 0 Then
                FN(n) = "ParentId"
                FieldType(n) = 4
            End If
            Select Case FieldType(n)
                Case 1
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.Int16")))
                Case 2, 6
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.Single")))
                Case 4
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.Int32")))
                Case 3, 7, 80 To 85
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.Double")))
                Case 5
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.DateTime")))
                Case 8
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.String")))
                Case 20
                    T.Columns.Add(New DataColumn(FN(n), Type.GetType("System.String")))
                Case Else
                    T.Columns.Add(New DataColumn(FN(n)))
            End Select
        Next
        Dim natKeys(0) As DataColumn

        ' As primary key, ParentId must be unique. A repeated field-0 value makes Rows.Add throw,
        ' which the Catch below rethrows as a plain Exception carrying only the message.
        natKeys(0) = T.Columns("ParentId")
        T.PrimaryKey = natKeys
        Dim A As String = ""
        Try
            ' Rows follow Nregs order from slot 1. A RecordCount of 0 returns the schema with no
            ' rows.
            If RecordCount > 0 Then
                For n As Integer = 1 To Nregs.GetUpperBound(0)
                    NREG = Nregs(n)
                    R = T.NewRow
                    For n2 As Integer = 0 To FieldCount
                        Select Case FieldType(n2)
                            ' A date that fails IsDate is left unset (DBNull), and an empty Double
                            ' field is stored as 0; either value would otherwise make the DataRow
                            ' assignment throw.
                            Case 5
                                If IsDate(Fields(n2)) Then
                                    R(FN(n2)) = Fields(n2)
                                End If
                            Case 3, 7, 80 To 85
                                A = Fields(n2)
                                R(FN(n2)) = IIf(A = "", "0", A)
                            Case Else
                                R(FN(n2)) = Fields(n2)
                        End Select

                    Next
                    T.Rows.Add(R)
                Next
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


        Return T
    End Function
    ''' <summary>
    ''' Writes GetDataSetOf's result with its schema, so a reader can rebuild the typed columns and
    ''' relations from the returned string.
    ''' </summary>
    Public Function GetDataSetXMLOf(ByVal ParamArray Field() As Object) As String
        Dim writer As New StringWriter()
        GetDataSetOf(Field).WriteXml(writer, XmlWriteMode.WriteSchema)
        Return writer.ToString()
    End Function
    ''' <summary>
    ''' With no fields, returns only GetDataTable for the current Nregs. With fields, builds a
    ''' parent table from the GetNSFJsonInfo result plus one child table per linked field, then
    ''' joins them with DataRelations.
    ''' </summary>
    Public Function GetDataSetOf(ByVal ParamArray Field() As Object) As DataSet
        Dim DS As New DataSet
        If IsNothing(Field) OrElse Field.Length = 0 Then
            DS.Tables.Add(GetDataTable)
            Return DS
        Else
            ' Renaming field 0 makes the first parent column ParentID. The key lookup below asks
            ' for "ParentId" and still finds it, because DataColumnCollection name lookup falls
            ' back to a case-insensitive match.
            FieldNames(0) = "ParentID"
            With GetNSFJsonInfo(True, True, Field)
                Dim DT As New DataTable
                DT.TableName = .TableDescription.Replace(" ", "_")
                .Types(0) = 4
                For n2 As Integer = 0 To .Fields.Count - 1
                    Dim S As String = .Names(n2).Replace(" ", "_")
                    Select Case .Types(n2)
                        Case 1
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.Int16")))
                        Case 2, 6
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.Single")))
                        Case 4
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.Int32")))
                        Case 3, 7, 80 To 85
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.Double")))
                        Case 5
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.DateTime")))
                        Case 8
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.String")))
                        Case 20
                            DT.Columns.Add(New DataColumn(S, Type.GetType("System.String")))
                        Case Else
                            DT.Columns.Add(New DataColumn(S))
                    End Select
                Next


                Dim natKeys(0) As DataColumn

                natKeys(0) = DT.Columns("ParentId")
                DT.PrimaryKey = natKeys


                ' TList and BoolList are filled in parallel, one entry per linked field in
                ' EnlaceData order, so the n of a "LinkData-n" value indexes both. Each child
                ' table gets an Int32 key named <TableName>ID, a ParentID column and a typed
                ' column per remote return field.
                Dim TList As New List(Of DataTable)
                Dim BoolList As New List(Of Boolean())
                Dim R As DataRow
                Dim D As DataTable

                For Each G As NSFile.GetData In .EnlaceData
                    If Not IsNothing(G.Enlace) Then
                        D = New DataTable
                        D.TableName = G.Enlace.TableName
                        D.Columns.Add(New DataColumn(G.Enlace.TableName + "ID", Type.GetType("System.Int32")))
                        Dim natKeys2(0) As DataColumn

                        natKeys2(0) = D.Columns(G.Enlace.TableName + "ID")
                        D.PrimaryKey = natKeys2
                        D.Columns.Add(New DataColumn("ParentID", Type.GetType("System.Int32")))
                        For n2 As Integer = 0 To G.Enlace.RemoteReturnFields.Count - 1
                            Dim S As String = G.Enlace.RemoteReturnFieldNames(n2).Replace(" ", "_")
                            Select Case G.Enlace.RemoteReturnFieldTypes(n2)
                                Case 1
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.Int16")))
                                Case 2, 6
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.Single")))
                                Case 4
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.Int32")))
                                Case 3, 7, 80 To 85
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.Double")))
                                Case 5
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.DateTime")))
                                Case 8
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.String")))
                                Case 20
                                    D.Columns.Add(New DataColumn(S, Type.GetType("System.String")))
                                Case Else
                                    D.Columns.Add(New DataColumn(S))
                            End Select
                        Next
                        TList.Add(D)
                        ' BoolArray has RecordCount + 1 slots so it can be indexed directly by
                        ' linked record number. It marks records already written to the child
                        ' table, so a linked record shared by several parents gets one child row,
                        ' carrying the ParentID of the first parent that reached it.
                        Dim BoolArray(G.Enlace.RecordCount) As Boolean
                        BoolList.Add(BoolArray)
                    End If
                Next

                For Each Rec As NSInfo.Record In .Records
                    R = DT.NewRow
                    Dim N As Integer = 0
                    For n2 As Integer = 0 To Rec.Names.Count - 1

                        Dim V As String = Rec.Values(n2).Trim
                        Dim Cont As Boolean = False
                        ' "LinkData-" is nine characters long, so Substring(9) of "LinkData-2"
                        ' gives link number 2.
                        If V.StartsWith("LinkData") Then
                            Dim LD As Integer = CInt(V.Substring(9))
                            ' For a multi-value link, the parent cell named after the linked table
                            ' gets the bookmark of the first linked record, and each linked record
                            ' not yet seen becomes a child row. V ends as "I" or the placeholder;
                            ' neither passes IsNumeric, so an Int32 column keeps that bookmark
                            ' through the typed assignment below.
                            If IsMulti(Rec.LinkData, LD) Then
                                R(.EnlaceData(n2).Enlace.TableName) = Rec.LinkData.First(Function(x) x.Number = LD).Record
                                For n3 As Integer = 0 To Rec.LinkData.Count - 1
                                    If Rec.LinkData(n3).Number = LD Then
                                        If BoolList(LD)(Rec.LinkData(n3).Record) = False Then
                                            BoolList(LD)(Rec.LinkData(n3).Record) = True
                                            Dim LR As DataRow = TList(LD).NewRow
                                            LR(.EnlaceData(n2).Enlace.TableName & "ID") = Rec.LinkData(n3).Record
                                            LR("ParentID") = Rec.RecordNumber
                                            For n4 As Integer = 0 To Rec.LinkData(n3).Values.Count - 1
                                                V = Rec.LinkData(n3).Values(n4)
                                                ' Linked values are stored only when they parse for
                                                ' the column's type; otherwise the cell stays
                                                ' DBNull.
                                                Select Case .EnlaceData(n2).Enlace.RemoteReturnFieldTypes(n4)
                                                    Case 1, 2, 3, 4, 6, 7, 80 To 85
                                                        If IsNumeric(V) Then
                                                            LR(.EnlaceData(n2).Enlace.RemoteReturnFieldNames(n4)) = V
                                                        End If
                                                    Case 5
                                                        If IsDate(V) Then
                                                            LR(.EnlaceData(n2).Enlace.RemoteReturnFieldNames(n4)) = V
                                                        End If
                                                    Case Else
                                                        LR(.EnlaceData(n2).Enlace.RemoteReturnFieldNames(n4)) = V
                                                End Select
                                            Next
                                            TList(LD).Rows.Add(LR)
                                            V = "I"
                                        End If
                                    End If
                                Next
                            Else
                                ' A single-value link puts its only value straight into the parent
                                ' column.
                                V = Rec.LinkData.First(Function(x) x.Number = LD).Values(0)
                            End If
                            N += 1
                        End If
                        ' Numeric and date values that don't parse leave the parent cell DBNull
                        ' rather than making the DataRow throw.
                        If Not Cont Then
                            Select Case .Types(n2)
                                Case 1, 2, 3, 4, 6, 7, 80 To 85
                                    If IsNumeric(V) Then
                                        R(Rec.Names(n2)) = V
                                    End If
                                Case 5
                                    If IsDate(V) Then
                                        R(Rec.Names(n2)) = V
                                    End If
                                Case Else
                                    R(Rec.Names(n2)) = V
                            End Select
                        End If
                    Next
                    DT.Rows.Add(R)
                Next
                DS.Tables.Add(DT)

                ' Each child table is related to the parent once, through the first EnlaceData
                ' entry with the same table name. With Enlace.Parent, the child's <TableName>ID is
                ' the parent side and the parent column named after the table is the child side,
                ' added only if that column exists. Otherwise the parent's ParentID is matched to
                ' the child's ParentID.
                For Each D In TList
                    DS.Tables.Add(D)
                    For Each G As NSFile.GetData In .EnlaceData
                        If Not IsNothing(G.Enlace) Then
                            If G.Enlace.TableName = D.TableName Then
                                If G.Enlace.Parent Then
                                    If Not IsNothing(DT.Columns(D.TableName)) Then
                                        DS.Relations.Add(New DataRelation(D.TableName, D.Columns(D.TableName & "ID"), DT.Columns(D.TableName)))
                                    End If
                                Else
                                    DS.Relations.Add(New DataRelation(D.TableName, DT.Columns("ParentID"), D.Columns("ParentID")))
                                End If
                                Exit For
                            End If
                        End If
                    Next
                Next

            End With
        End If
        Return DS
    End Function
    ''' <summary>
    ''' Passes the requested fields to GetNSFJsonInfo and returns the NSInfo's own JSON rendering.
    ''' </summary>
    Public Function GetNSFJson(ByVal ParamArray Field() As Object) As String
        Dim R = GetNSFJsonInfo(Field)
        Return R.Get_JSON
    End Function
    ''' <summary>
    ''' True when any LinkData entry with the given link number carries more than one value. An
    ''' empty list or no matching entry gives False.
    ''' </summary>
    Private Function IsMulti(ByVal LD As List(Of NSInfo.LinkData), ByVal Index As Integer) As Boolean
        For n As Integer = 0 To LD.Count - 1
            If LD(n).Number = Index Then
                If LD(n).Values.Count > 1 Then Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Gives the same output as GetNSFJson for the same fields.
    ''' </summary>
    Public Function GetJson2(ByVal ParamArray Field() As Object) As String
        Dim R = GetNSFJsonInfo(Field)
        Return R.Get_JSON
    End Function
    ''' <summary>
    ''' Builds a JSON array with one object per selected record, using ordinal (case-sensitive)
    ''' keys. Bookmarks are requested, so each LinkData's Values hold only remote return fields and
    ''' can be named by RemoteReturnFieldNames by position.
    ''' </summary>
    Public Function GetJson(ByVal ParamArray Field() As Object) As String
        Dim NSFJsonInfo = GetNSFJsonInfo(True, False, False, Field)
        ' Serialize as a list of record objects
        Dim JsonRecords As New List(Of Dictionary(Of String, Object))()

        For Each NSFRecord As NSInfo.Record In NSFJsonInfo.Records
            Dim JsonRecord As New Dictionary(Of String, Object)(StringComparer.Ordinal)

            Dim SimpleIndex As Integer = 0
            For n As Integer = 0 To NSFJsonInfo.Names.Count - 1
                Dim GD As GetData = NSFJsonInfo.EnlaceData(n)

                If GD.Tipo = DataType.Simple Then
                    ' Key: "FieldName"
                    JsonRecord(NSFJsonInfo.Names(n)) = FormatJson2Value(NSFRecord.Values(n), NSFJsonInfo.Types(n))
                Else
                    ' A linked field becomes an array under the linked table's name, with one
                    ' object per LinkData whose number equals SimpleIndex. SimpleIndex is the
                    ' running count of linked fields, matching GetNSFJsonInfo's numbering. A link
                    ' that collapsed to a plain value has no LinkData entries, so its array is
                    ' empty.
                    Dim Links As New List(Of Dictionary(Of String, String))()

                    For Each LinkItem As NSInfo.LinkData In NSFRecord.LinkData
                        If LinkItem.Number <> SimpleIndex Then Continue For

                        Dim LinkDict As New Dictionary(Of String, String)(StringComparer.Ordinal)
                        For v As Integer = 0 To LinkItem.Values.Count - 1
                            LinkDict(GD.Enlace.RemoteReturnFieldNames(v)) = LinkItem.Values(v)
                        Next
                        Links.Add(LinkDict)
                    Next

                    ' Keys are set through the indexer, so a linked table name equal to a field
                    ' name replaces that field's value instead of failing.
                    JsonRecord(GD.Enlace.TableName) = Links
                    SimpleIndex += 1
                End If
            Next

            JsonRecords.Add(JsonRecord)
        Next

        Dim Ser As New JavaScriptSerializer()
        ' The serializer's default MaxJsonLength throws on long output; raising it to
        ' Int32.MaxValue lets large tables serialise.
        Ser.MaxJsonLength = Int32.MaxValue
        Return Ser.Serialize(JsonRecords)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string and every value is trimmed. Numeric codes are parsed in the
    ''' current culture with NumberStyles.Float and written in invariant form, so "1,5" under a
    ''' comma-decimal culture becomes "1.5". That style rejects thousands separators, so "1.234,5"
    ''' comes back unchanged, as does anything else that fails to parse.
    ''' </summary>
    Private Shared Function FormatJson2Value(ByVal value As String, ByVal valueType As Integer) As String
        Dim v As String = If(value, String.Empty).Trim()

        Select Case valueType
            Case 1 To 4, 6, 7, 80 To 85
                Dim dec As Decimal
                If Decimal.TryParse(v, NumberStyles.Float, CultureInfo.CurrentCulture, dec) Then
                    Return dec.ToString(CultureInfo.InvariantCulture)
                End If
            Case 5
                ' Dates are read day-first (two- or four-digit year) or year-first, and are always
                ' written as yyyy/MM/dd. The invariant culture is cloned so its calendar can be
                ' changed. With TwoDigitYearMax at 2059, "05/03/59" reads as 2059 and "05/03/60"
                ' as 1960.
                Dim formats() As String = {"dd/MM/yy", "dd/MM/yyyy", "yyyy/MM/dd"}
                Dim ci As CultureInfo = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
                Dim diO As DateTimeFormatInfo = ci.DateTimeFormat
                Dim cal As Calendar = diO.Calendar
                cal.TwoDigitYearMax = 2059
                Dim dt As DateTime
                If DateTime.TryParseExact(v.Replace("/", "/"), formats, ci, DateTimeStyles.None, dt) Then
                    Return dt.ToString("yyyy/MM/dd", CultureInfo.InvariantCulture)
                End If
        End Select
        Return v
    End Function

    ''' <summary>
    ''' Returns up to Registers rows along index Index, starting at record BookMark1: a positive
    ''' count walks forward, a negative one backward. The start is found by reading that record's
    ''' own keys and searching for the exact key, so a start record that IsAnulado flags yields an
    ''' empty list. With NextOrPrevious, the walk begins one step past the start in the chosen
    ''' direction.
    ''' </summary>
    Public Function GetIndexSeries(ByVal BookMark1 As Integer, ByVal Index As Integer, Registers As Integer, Fields() As Object, Optional NextOrPrevious As Boolean = False) As List(Of String())
        Dim k As Byte()()
        Dim L As New List(Of Integer)
        Dim D As New List(Of String())
        If Not IsAnulado(BookMark1) Then
            k = GetKeysFromFile(BookMark1)
        Else
            Return D
        End If

        ' Positions NREG on the start record in index order, so that get_next and GET_previous
        ' step from there.
        NREG = search_EXACT_KEY(Index, k(Index), BookMark1)
        M_EditMode = [Global].MEditMode.adEditNone

        ' Registers = 0 falls into the backward branch with a count of zero, so no record is
        ' collected.
        If Registers > 0 Then
            ':Hacia adelante
            If NextOrPrevious Then
                NREG = get_next(Nothing, Nothing)
            End If
            For n As Integer = 1 To Registers
                If Eof Then
                    Exit For
                Else
                    L.Add(NREG)
                    NREG = get_next(Nothing, Nothing)
                End If
            Next
        Else
            If NextOrPrevious Then
                NREG = GET_previous()
            End If
            For n As Integer = 1 To Math.Abs(Registers)
                If Bof Then
                    Exit For
                Else
                    ' Inserting at the front keeps forward index order: walking back from record
                    ' 10 through 7 and 4 with Registers = -3 gives (4, 7, 10).
                    L.Insert(0, NREG)
                    NREG = GET_previous()
                End If
            Next
        End If
        ' The collected record numbers replace Nregs and the filter is left on, so this series
        ' stays the object's selection after the call. GetDataListOf then reads it.
        Nregs = RetRegsToNregs(L)
        m_FilterOn = True
        Return GetDataListOf(Fields)
    End Function
    ''' <summary>
    ''' Collects a run like GetIndexSeries does, but in record-number order without using an index,
    ''' skipping records that IsAnulado flags. Example: BookMark1 = 5, Registers = -3 and record 4
    ''' flagged gives (2, 3, 5).
    ''' </summary>
    Public Function GetStraightSeries(ByVal BookMark1 As Integer, Registers As Integer, Fields() As Object) As List(Of String())
        Dim L As New List(Of Integer), n As Integer = 0
        If Registers > 0 Then
            While True
                ' The forward walk stops past MaxRecords(), so fewer rows than requested come back
                ' near the end.
                If BookMark1 > MaxRecords() Then Exit While
                If Not IsAnulado(BookMark1) Then
                    L.Add(BookMark1)
                    n += 1
                    If n >= Registers Then Exit While
                End If
                BookMark1 += 1
            End While
        Else
            ' Registers = 0 also lands here. n reaches 1 on the first usable record, so at most
            ' one record is returned rather than none.
            Registers = Math.Abs(Registers)
            ' A start beyond the last record is clamped, so the backward walk begins at
            ' MaxRecords().
            If BookMark1 > MaxRecords() Then BookMark1 = MaxRecords()
            While True
                If BookMark1 < 1 Then Exit While
                If Not IsAnulado(BookMark1) Then
                    L.Insert(0, BookMark1)
                    n += 1
                    If n >= Registers Then Exit While
                End If
                BookMark1 -= 1
            End While
        End If
        M_EditMode = [Global].MEditMode.adEditNone

        Nregs = RetRegsToNregs(L)
        m_FilterOn = True

        Return GetDataListOf(Fields)
    End Function

    ''' <summary>
    ''' Rebuilds Nregs as a 1-based array (slot 0 unused) from the list and returns that same array.
    ''' An empty list leaves only slot 0, so loops from 1 to the upper bound read nothing.
    ''' </summary>
    Private Function RetRegsToNregs(ByVal Regs As List(Of Integer)) As Integer()
        Dim n As Integer = 0
        ReDim Nregs(Regs.Count)
        For Each i As Integer In Regs
            n += 1
            Nregs(n) = i
        Next
        Return Nregs
    End Function

End Class
