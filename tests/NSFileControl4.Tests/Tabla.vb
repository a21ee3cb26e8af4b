Imports NSFileControl4

''' <summary>
''' A CLIEN table in its own temp folder, defined by the embedded CLIEN.NSA: 1 Codigo (text 6),
''' 2 Nombre (text 20), 3 Saldo (82), 4 Notas (memo), 5 Unidades (Int32), 6 Doc (PDF), 7 Puntos
''' (80), 8 Alta (date); tags 11 to 18; key 1 Codigo, key 2 Nombre, key 3 Alta + Codigo.
''' ExtraRows adds key rows to the definition. The program runs in a Spanish locale.
''' </summary>
Public Class Tabla
    Implements IDisposable
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "nsf" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Path As String = Dir & "\CLIEN01.NSD"
    Public ReadOnly T As NSFile

    Public Sub New(Optional ExtraRows As String = "")
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        IO.Directory.CreateDirectory(Dir)
        Using R As New IO.StreamReader(GetType(Tabla).Assembly.GetManifestResourceStream("NSFileControl4.Tests.CLIEN.NSA"))
            IO.File.WriteAllText(Dir & "/CLIEN.nsa", R.ReadToEnd & ExtraRows)
        End Using
        T = New NSFile(Path)
    End Sub

    ''' <summary>Adds records of Codigo, Nombre, Saldo and returns their bookmarks.</summary>
    Public Function Add(ParamArray Records As String()()) As List(Of Integer)
        Dim Marks As New List(Of Integer)
        T.AddMany(Records, AddressOf Marks.Add)
        Return Marks
    End Function

    ''' <summary>Codigo of every record in the order MoveFirst/MoveNext walks.</summary>
    Public Function Walk() As String
        Dim S As New List(Of String)
        T.MoveFirst()
        Do While Not T.Eof AndAlso T.BookMark > 0
            S.Add(T.Fields(1).Trim)
            T.MoveNext()
        Loop
        Return String.Join(",", S)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        T.CloseDB()
        IO.Directory.Delete(Dir, True)
    End Sub
End Class
