Imports NSFileControl4
Imports Xunit

''' <summary>One test for each job of NSFile.</summary>
Public Class JobTests
    <Fact>
    Public Sub OpenCreatesTheTableFromItsDefinition()
        Using X As New Tabla
            For Each Ext In {".NSD", ".nsc", ".lock", ".nsw", ".nsy"}
                Assert.True(IO.File.Exists(X.Dir & "/CLIEN01" & Ext), Ext)
            Next
            Assert.Equal(8, X.T.FieldCount)
            Assert.Equal("Clientes", X.T.TableDescripcion)
            Assert.Equal("NOMBRE", X.T.FieldName(2))
            X.Add({"C001", "Lopez"})
            ' A second instance takes the definition from an embedded resource, as part 001 does.
            Dim Other As New NSFile("", "", False)
            Other.OpenFile(X.Path, GetType(Tabla).Assembly)
            Other.MoveFirst()
            Assert.Equal("Lopez", Other.Fields("Nombre").Trim)
            Other.CloseDB()
        End Using
    End Sub

    <Fact>
    Public Sub AddNewStoresEachFieldByItsType()
        Using X As New Tabla
            X.T.AddNew()
            X.T.Fields("Codigo") = "C007" : X.T.Fields(2) = "Ruiz" : X.T.Fields(3) = "12.345"
            X.T.Fields(4) = "Una nota" : X.T.Fields(5) = "42" : X.T.Fields(7) = "7.6" : X.T.Fields(8) = "15/03/2024"
            Dim Mark As Integer = X.T.Update()
            Assert.Equal(1, Mark)
            X.T.BookMark = Mark
            Assert.Equal("C007  ", X.T.Fields(1))
            Assert.Equal("12,35", X.T.Fields(3))
            Assert.Equal("Una nota", X.T.Fields(4))
            Assert.Equal("42", X.T.Fields(5))
            Assert.Equal("8", X.T.Fields(7))
            Assert.Equal("15/03/24", X.T.Fields(8))
            X.T.Index = 3
            Assert.Equal(Mark, X.T.SeekKey({"15/03/2024", "C007  "}))
            Assert.Equal(1, X.T.RecordCount)
        End Using
    End Sub

    <Fact>
    Public Sub AddManyAddsEveryRecordAndReportsBookmarks()
        Using X As New Tabla
            Assert.Equal({1, 2, 3}, X.Add({"C003", "C"}, {"C001", "A"}, {"C002", "B"}).ToArray)
            Assert.Equal("C001,C002,C003", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub SeekKeyFindsByEachOption()
        Using X As New Tabla
            X.Add({"C001", "Ana"}, {"C002", "Eva"}, {"C004", "Eva"}, {"C005", "Luis"})
            Assert.Equal(2, X.T.SeekKey("C002"))
            Assert.Equal("Eva", X.T.Fields(2).Trim)
            Assert.Equal(0, X.T.SeekKey("C003"))
            Assert.Equal(3, X.T.SeekKey("C003", NSFile.SeekEnum.adSeekAfterEQ))
            Assert.Equal(3, X.T.SeekKey("C002", NSFile.SeekEnum.adSeekAfter))
            Assert.Equal(2, X.T.SeekKey("C003", NSFile.SeekEnum.adSeekBeforeEQ))
            Assert.Equal(1, X.T.SeekKey("C002", NSFile.SeekEnum.adSeekBefore))
            X.T.Index = 2
            Assert.Equal(2, X.T.SeekKey("eva"))
            Assert.Equal(3, X.T.SeekKey("Eva", NSFile.SeekEnum.adSeekLastEQ))
            ' The position is left on that last match, and the walk goes on from it.
            Assert.Equal(3, X.T.BookMark)
            X.T.MoveNext()
            Assert.Equal("Luis", X.T.Fields(2).Trim)
            Assert.Equal(4, X.T.SeekKey({"Lu", "is"}))
        End Using
    End Sub

    <Fact>
    Public Sub MovesWalkTheIndexBetweenBofAndEof()
        Using X As New Tabla
            X.Add({"C002", "B"}, {"C003", "A"}, {"C001", "C"})
            X.T.MoveLast()
            Assert.Equal(2, X.T.BookMark)
            X.T.MovePrevious()
            Assert.Equal(1, X.T.BookMark)
            X.T.MovePrevious()
            X.T.MovePrevious()
            Assert.True(X.T.Bof)
            Assert.Equal(3, X.T.BookMark)
            X.T.Index = 2
            X.T.MoveFirst()
            X.T.MoveNext()
            Assert.Equal("B", X.T.Fields(2).Trim)
            X.T.MoveNext()
            X.T.MoveNext()
            Assert.True(X.T.Eof)
            X.T.BookMark = 1
            Assert.Equal("C002", X.T.Fields(1).Trim)
        End Using
    End Sub

    <Fact>
    Public Sub EditChangesFieldsAndKeys()
        Using X As New Tabla
            X.Add({"C001", "Ana", "10"}, {"C002", "Eva", "20"})
            X.T.SeekKey("C001")
            X.T.Edit()
            X.T.KField(12) = "Zoe"
            X.T.KField(11) = "C009"
            Assert.Equal(1, X.T.Update())
            Assert.Equal(0, X.T.SeekKey("C001"))
            Assert.Equal(1, X.T.SeekKey("C009"))
            Assert.Equal("Zoe", X.T.Fields("Nombre").Trim)
            X.T.AddToField("Saldo", 2.5)
            X.T.AddToKField(15, 3, 0)
            Assert.Equal("12,5", X.T.Fields(3))
            Assert.Equal("3", X.T.Fields(5))
            X.T.Index = 2
            Assert.Equal("C002,C009", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesRecordsFromDataAndIndex()
        Using X As New Tabla
            X.Add({"C001"}, {"C002"}, {"C003"}, {"C004"})
            X.T.Delete(X.T.SeekKey("C002"))
            Assert.Equal(0, X.T.SeekKey("C002"))
            Assert.Equal(2, X.T.DeleteMany({1, 4, 2}))
            Assert.Equal("C003", X.Walk)
            Assert.Equal(1, X.T.RecordCount)
        End Using
    End Sub

    <Fact>
    Public Sub FilterPagesAndSorts()
        Using X As New Tabla
            X.Add({"C001", "Ana", "50"}, {"C002", "Eva", "5"}, {"C003", "Luis", "70"}, {"C004", "Marta", "60"}, {"C005", "Pedro", "80"})
            Assert.True(X.T.Filter("SALDO >= 50", 0, 2, "P"))
            Assert.Equal("C001,C003", X.Walk)
            X.T.FilterNext("P")
            Assert.Equal("C004,C005", X.Walk)
            X.T.FilterPrevious("P")
            Assert.Equal("C001,C003", X.Walk)
            X.T.FilterRepeat("P")
            Assert.Equal("C001,C003", X.Walk)
            X.T.Filter("SALDO >= 50", 0, 2, "S", "SALDO DESC")
            Assert.Equal("C005,C003", X.Walk)
            X.T.Filter("SALDO > 10")
            X.T.Sort("NOMBRE DESC")
            Assert.Equal("C005,C004,C003,C001", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub MemoAndPdfFieldsKeepTheirData()
        Using X As New Tabla
            X.T.AddNew()
            X.T.Fields(1) = "C001"
            X.T.Fields(4) = "Nota corta"
            X.T.FieldsB(6) = {1, 2, 3, 255}
            X.T.Update()
            X.T.SeekKey("C001")
            X.T.Edit()
            X.T.Fields(4) = "Una nota bastante mas larga"
            X.T.FieldsB(6) = {9, 8}
            X.T.Update()
            Assert.Equal("Una nota bastante mas larga", X.T.Fields(4))
            Assert.Equal(New Byte() {9, 8}, X.T.FieldsB(6))
            ' An image that fits is written over its own bytes, leaving the images around it.
            For Each Codigo In {"C002", "C003"}
                X.T.AddNew()
                X.T.Fields(1) = Codigo
                X.T.FieldsB(6) = {5, 6}
                X.T.Update()
            Next
            X.T.SeekKey("C002")
            X.T.Edit()
            X.T.FieldsB(6) = {4, 3}
            X.T.Update()
            For Each Expected In {({"C001", New Byte() {9, 8}}), ({"C002", New Byte() {4, 3}}), ({"C003", New Byte() {5, 6}})}
                X.T.SeekKey(Expected(0))
                Assert.Equal(Expected(1), X.T.FieldsB(6))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExportsStringTableDataSetAndJson()
        Using X As New Tabla
            X.Add({"C001", "Ana", "1.5"}, {"C002", "Eva", "2"})
            X.T.Filter("ALL")
            Assert.Equal("C001  " & vbTab & "1,5" & vbCrLf & "C002  " & vbTab & "2" & vbCrLf, X.T.GetDataString(1, 3))
            Dim Table As DataTable = X.T.GetDataTable
            Assert.Equal(2, Table.Rows.Count)
            Assert.Equal(1.5, Table.Rows(0)("Saldo"))
            Assert.Contains("""Values"":[""1"",""C001  "",""1,5""]", X.T.GetNSFJson(1, 3))
            Assert.Equal("[{""Bookmark"":""1"",""CODIGO"":""C001""},{""Bookmark"":""2"",""CODIGO"":""C002""}]", X.T.GetJson(1))
            Assert.Equal("Eva", X.T.GetDataSetOf(2).Tables(0).Rows(1)("Nombre").ToString.Trim)
        End Using
    End Sub

    <Fact>
    Public Sub PutNSFJsonEditsAddsAndDeletes()
        Using X As New TabLa
            X.Add({"C001", "Ana", "1"}, {"C002", "Eva", "2"})
            X.T.Filter("ALL")
            Dim Info As NSInfo = X.T.GetNSFJsonInfo(1, 2, 3)
            Info.Records(0).Values(3) = "9"
            Info.Records(1).Operation = NSInfo.Operation.Delete
            Dim Added As New NSInfo.Record(Info.Names) With {.Operation = NSInfo.Operation.AddNew}
            Added.Values.AddRange({"0", "C003", "Luis", "3"})
            Info.Records.Add(Added)
            Assert.Equal("OK", X.T.PutNSFJson(Info.Get_JSON))
            Assert.Equal("C001,C003", X.Walk)
            X.T.SeekKey("C001")
            Assert.Equal("9", X.T.Fields(3))
            X.T.CloseDB()
            Info.Records.Clear()
            Info.Records.Add(Added)
            Added.Values(1) = "C004"
            Dim Put As New PutNSFJson(Info)
            X.T.OpenFile(X.Path, X.Dir)
            Assert.Equal("C001,C003,C004", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub MaintenanceRebuildsIndexAndData()
        Using X As New Tabla
            X.Add({"C002", "Eva", "2", "Nota dos"}, {"C001", "Ana", "1", "Nota uno"}, {"C003", "Luis", "3", "Nota tres"})
            X.T.Delete(1)
            Assert.Equal(0, X.T.Rebuild())
            Assert.Equal(2, X.T.MaxRecords)
            X.T.SeekKey("C003")
            Assert.Equal(2, X.T.BookMark)
            Assert.Equal("Nota tres", X.T.Fields(4))
            Assert.True(X.T.ReIndex)
            Assert.Equal("C001,C003", X.Walk)
            Assert.Equal("", X.T.CheckKeys)
        End Using
    End Sub
End Class
