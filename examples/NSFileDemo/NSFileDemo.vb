Imports NSFileControl4

' Example of part 004: defines a table CLIEN in CLIEN.nsa, adds, seeks, filters, edits, deletes
' and prints the records as JSON. Run: MONO_IOMAP=all mono NSFileDemo.exe [folder]
Module NSFileDemo
    ' One 33-byte row of the .nsa file.
    Function Row(Text As String) As String
        Return Text.PadRight(33).Substring(0, 33)
    End Function

    ' Field row: bytes 4-5 width, 6-7 type, 8-30 name, 31-32 tag (the number KField uses).
    Function Fld(Width As Integer, Type As Integer, Name As String, Tag As Integer) As String
        Return String.Format("    {0,2}{1,2}{2,-23}{3,2}", Width, Type, Name, Tag)
    End Function

    Sub Main(Args As String())
        Dim Dir As String = If(Args.Length > 0, Args(0), IO.Path.Combine(IO.Path.GetTempPath(), "nsfiledemo"))
        If IO.Directory.Exists(Dir) Then IO.Directory.Delete(Dir, True)
        IO.Directory.CreateDirectory(Dir)
        ' Row 0: field count, version, description. Then the fields and the keys: "I", key number,
        ' field, start, length. Key 1 is the code, key 2 the name.
        IO.File.WriteAllText(Dir & "/CLIEN.nsa", Row("04  01  Clientes") & Fld(6, 0, "Codigo", 1) & Fld(20, 0, "Nombre", 2) &
                             Fld(8, 82, "Saldo", 3) & Fld(4, 62, "Notas", 4) & Row("I10101 6") & Row("I2020120"))

        Dim T As New NSFile(Dir & "\CLIEN01.NSD")
        T.AddMany({New String() {"C003", "Perez, Ana", "150.50", "Paga a 30 dias"},
                   New String() {"C001", "Lopez, Juan", "-20", ""},
                   New String() {"C002", "Garcia, Marta", "1200.25", "Nueva"}})
        T.AddNew()
        T.Fields("Codigo") = "C004" : T.Fields("Nombre") = "Ruiz, Pedro" : T.Fields("Saldo") = "75" : T.Update()

        Console.WriteLine("By name (index 2):")
        T.Index = 2
        T.MoveFirst()
        Do While Not T.Eof
            Console.WriteLine("  " & T.BookMark & " " & T.Fields(1) & T.Fields(2) & T.Fields(3))
            T.MoveNext()
        Loop

        T.Index = 1
        Console.WriteLine("SeekKey C002 -> record " & T.SeekKey("C002") & ": " & T.Fields("Nombre").Trim)
        T.Edit() : T.KField(3) = "1300" : T.Update()
        T.Filter("SALDO >= 100")
        Console.WriteLine("Filter SALDO >= 100:" & vbCrLf & T.GetDataString(1, 2, 3))
        T.Delete(T.SeekKey("C001"))
        T.Sort("CODIGO")
        Console.WriteLine("After deleting C001, sorted by code:")
        Console.WriteLine(T.GetJson(1, 2, 3, 4))
        T.CloseDB()
    End Sub
End Module
