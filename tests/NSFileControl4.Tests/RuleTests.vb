Imports NSFileControl4
Imports Xunit

''' <summary>The rules the jobs rest on: key order, duplicates, seeks, filters, deletes, locks.</summary>
Public Class RuleTests
    <Fact>
    Public Sub KeysStayInOrderAcrossPageSplitsWithDuplicates()
        Using X As New Tabla
            Dim Rnd As New Random(1)
            Dim Recs = Enumerable.Range(1, 400).OrderBy(Function(N) Rnd.Next).Select(Function(N) New String() {"K" & N.ToString("D3"), "N" & (N Mod 7)}).ToArray
            X.Add(Recs)
            Assert.Equal(String.Join(",", Recs.Select(Function(R) R(0)).OrderBy(Function(C) C)), X.Walk)
            ' Equal keys follow the record order.
            X.T.Index = 2
            Dim ByName = Enumerable.Range(1, 400).OrderBy(Function(N) Recs(N - 1)(1)).ThenBy(Function(N) N).ToList
            Assert.Equal(String.Join(",", ByName.Select(Function(N) Recs(N - 1)(0))), X.Walk)
            Assert.Equal(ByName.First(Function(N) Recs(N - 1)(1) = "N3"), X.T.SeekKey("N3"))
        End Using
    End Sub

    <Fact>
    Public Sub KeysMayTakePartOfAFieldOrSeveralFields()
        ' Key 4: characters 3 to 5 of Codigo. Key 5: Nombre (3) followed by Codigo (6).
        Using X As New Tabla("I40103 3".PadRight(33) & "I50201 3".PadRight(33) & "I50101 6".PadRight(33))
            X.Add({"AB123", "Eva"}, {"AA999", "Ana"}, {"ZZ001", "Eva"})
            X.T.Index = 4
            Assert.Equal("ZZ001,AB123,AA999", X.Walk)
            Assert.Equal(2, X.T.SeekKey("999"))
            X.T.Index = 5
            Assert.Equal(1, X.T.SeekKey(New List(Of String) From {"EVA", "AB123 "}))
            Assert.Equal("AA999,AB123,ZZ001", X.Walk)
        End Using
    End Sub

    <Theory>
    <InlineData("CODIGO = C002", "C002")>
    <InlineData("CODIGO <> C003", "C001,C002,C004,C005")>
    <InlineData("CODIGO > C003", "C004,C005")>
    <InlineData("CODIGO <= C002", "C002,C001")>
    <InlineData("NOMBRE = EV*", "C002,C004")>
    <InlineData("NOMBRE < EVB", "C004,C002,C001")>
    <InlineData("SALDO >= 10", "C001,C002,C004,C005")>
    <InlineData("SALDO < 10", "C003")>
    <InlineData("SALDO <> 10", "C002,C003,C005")>
    <InlineData("SALDO >= 10 AND UNIDADES < 5", "C002,C004,C005")>
    <InlineData("SALDO > 100 OR CODIGO = C001", "C005,C001")>
    <InlineData("(SALDO = 10) OR (UNIDADES = 5)", "C001,C004")>
    <InlineData("CODIGO = C001 OR (SALDO > 20 AND UNIDADES < 3)", "C001,C002,C005")>
    <InlineData("(SALDO > 20 AND UNIDADES < 3) OR CODIGO = C001", "C002,C005,C001")>
    <InlineData("NOTAS LIKE *DIAS*", "C005")>
    <InlineData("* LIKE MARTA", "C005")>
    <InlineData("ABS(SALDO = 3)", "C003")>
    <InlineData("ABS(UNIDADES = 5)", "C001")>
    <InlineData("ABS(SALDO = 3) AND NOMBRE <> ABSALON", "C003")>
    <InlineData("FROM (CODIGO = C002) TO (CODIGO = C004)", "C002,C003,C004")>
    <InlineData("CODIGO > C001 AND SUM{3,7} > 20", "C002,C005")>
    <InlineData("ALTA >= 01/03/2024", "C005,C003")>
    Public Sub FilterOperators(Expression As String, Expected As String)
        Using X As New Tabla
            X.Add({"C001", "Ana", "10", "Llamar lunes", "5"}, {"C002", "Eva", "25.5", "", "1", "", "", "01/02/2024"},
                  {"C003", "Luis", "-3", "Nota", "9", "", "", "15/03/2024"}, {"C004", "Evaristo", "10", "", "0"},
                  {"C005", "Marta", "300", "Paga a 30 dias", "2", "", "", "01/03/2024"})
            X.T.Filter(Expression)
            Assert.Equal(Expected, X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteAndReAddKeepTheOtherDuplicates()
        Using X As New Tabla
            X.Add({"C001", "Eva"}, {"C002", "Eva"}, {"C003", "Eva"})
            X.T.Index = 2
            X.T.Delete(2)
            Assert.Equal(3, X.T.MaxRecords)
            Assert.Equal("C001,C003", X.Walk)
            X.T.Index = 1
            X.Add({"C002", "Eva"})
            Assert.Equal(4, X.T.SeekKey("C002"))
            Assert.Equal(3, X.T.RecordCount)
            ' A delete during a walk resumes after the deleted key.
            X.T.MoveFirst()
            X.T.Delete(X.T.BookMark)
            X.T.MoveNext()
            Assert.Equal("C002", X.T.Fields(1).Trim)
        End Using
    End Sub

    <Fact>
    Public Sub DeletesReachTheEndOfALongRunOfDuplicates()
        Using X As New Tabla
            X.Add(Enumerable.Range(1, 150).Select(Function(N) New String() {"K" & N.ToString("D3"), "Eva"}).ToArray)
            X.T.Delete(150)
            X.T.Index = 2
            Assert.Equal(149, X.Walk.Split(","c).Length)
            Assert.Equal("", X.T.CheckKeys)
        End Using
    End Sub

    <Fact>
    Public Sub FilterAllAfterADeleteWalksEveryLiveRecordOnce()
        Using X As New Tabla
            X.Add({"C001"}, {"C002"}, {"C003"}, {"C004"}, {"C005"}, {"C006"})
            X.T.Delete(2)
            X.T.Filter("ALL")
            Assert.Equal("C001,C003,C004,C005,C006", X.Walk)
            Assert.DoesNotContain("ANULADO", X.T.GetDataString(1))
            X.T.Filter("ALL", 0, 2000000000, "P1")
            Assert.Equal("C001,C003,C004,C005,C006", X.Walk)
            X.T.DeleteMany({1, 3, 4, 5})
            Assert.Equal("C006", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub AWalkRightAfterRebuildStartsAfresh()
        Using X As New Tabla
            X.Add({"R10"}, {"R20"}, {"R30"}, {"R40"})
            X.T.Delete(1)
            X.Walk()
            X.T.Rebuild()
            Assert.Equal("R20,R30,R40", X.Walk)
        End Using
    End Sub

    <Fact>
    Public Sub WritesWithoutEditAndUnknownNamesRaise()
        Using X As New Tabla
            X.Add({"C001"})
            X.T.MoveFirst()
            Assert.Throws(Of Exception)(Sub() X.T.Fields(1) = "C002")
            Assert.Throws(Of Exception)(Sub() X.T.Fields("NOEXISTE") = "")
            X.T.Delete(1)
            X.T.Position = 1
            Assert.Throws(Of Exception)(Sub() X.T.Edit())
            Assert.Equal(52, X.T.OpenFile(X.Dir & "\CLIEN01.TXT"))
            Assert.Throws(Of Exception)(Sub() X.T.OpenFile(X.Dir & "\OTRAS01.NSD", X.Dir))
        End Using
    End Sub

    <Fact>
    Public Sub ReIndexWhileAnotherUserHasTheTableOpenTimesOut()
        Using X As New Tabla
            X.Add({"C001"})
            Dim Other As New NSFile(X.Path)
            NSFile.LockTimeoutMilliseconds = 200
            Try
                Assert.Throws(Of NSFile.LockTimeoutException)(Function() X.T.ReIndex())
            Finally
                NSFile.LockTimeoutMilliseconds = 10000
                Other.CloseDB()
            End Try
            X.T.OpenFile(X.Path, X.Dir)
            Assert.Equal(1, X.T.SeekKey("C001"))
        End Using
    End Sub
End Class
