Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Partial Public Class NSFile
    Implements IDisposable

    ''' <summary>
    ''' Get a list of ALL the keys in the index
    ''' </summary>
    ''' <param name="NNreg">Index</param>
    ''' <returns>Key in a Byte list.</returns>
    Private Function GetJustKeysB(NNreg As Integer) As List(Of Byte())

        Dim LF As New LockRetryState(DataFileName, "NSD", "GetJustKeysB", AddressOf HeldLocks)

        If NNreg < 1 Then Return Nothing

        Dim NewKey As Byte() = Nothing

        Dim NewByteKey As New List(Of Byte())
        Dim s As Integer

        ' Padding with TP+1 entries lets fields be addressed by their 1-based number; non-indexed
        ' fields stay Nothing.
        For s = 1 To TP + 1
            NewByteKey.Add(NewKey)
        Next

        LockCount = 0

        Dim OK As Boolean = False
        ' Any exception goes to LF.Retry, and the whole read starts again from the first field.
        Do Until OK
            Try

                ' Records are fixed-length and 1-based. Example: record 3 with REGLEN 100 starts
                ' at byte 200.
                Dim NRb As Long = CLng(NNreg - 1) * CLng(REGLEN)
                For i As Integer = 1 To TP
                    If M_IsIndex(i) Then

                        DataBRead.BaseStream.Seek(NRb, SeekOrigin.Begin)
                        NewByteKey(i) = DataBRead.ReadBytes(CC(i))

                        ' A short read means the record lies past the end of the file, and no keys
                        ' are returned.
                        If NewByteKey(i).Length < CC(i) Then Return Nothing

                    End If
                    ' The offset advances past every field, indexed or not, so each indexed field
                    ' is read from its real position.
                    NRb += CC(i)
                Next
                OK = True
            Catch ex As Exception
                LF.Retry(ex)
            End Try
        Loop

        'Build one byte array for each key
        Dim bK As New List(Of Byte())

        Dim MyArray() As Byte = Nothing

        ' Slot 0 stays Nothing so keys are addressed by their 1-based number.
        bK.Add(MyArray)
        For CC1 As Integer = 1 To NuCla
            bK.Add(MyArray)
            ' Each key is the concatenation of its segments, each taking C3 bytes from field C1
            ' starting at 1-based position C2. Example: C1=2, C2=3, C3=4 takes 0-based bytes 2 to
            ' 5 of field 2.
            For CC2 As Integer = 1 To CMCLAVEN(CC1)
                Dim NewByteKey2(C3(CC1, CC2) - 1) As Byte
                Array.Copy(NewByteKey(C1(CC1, CC2)), C2(CC1, CC2) - 1, NewByteKey2, 0, C3(CC1, CC2))
                If IsNothing(bK(CC1)) Then
                    bK(CC1) = NewByteKey2
                Else
                    bK(CC1) = bK(CC1).Concat(NewByteKey2).ToArray
                End If
            Next
        Next

        ' Keys are normalised so comparisons ignore case; a-z become A-Z by subtracting 32.
        For s = 1 To NuCla
            For p As Integer = 0 To bK(s).Length - 1
                Select Case bK(s)(p)
                    Case CType(97, Byte) To CType(122, Byte)
                        bK(s)(p) = bK(s)(p) - 32
                    Case Is > CType(127, Byte)

                        ' Bytes above 127 go through Chr and Asc, which use the system ANSI code
                        ' page, so accented letters are folded by QuitarAcentos.
                        bK(s)(p) = Asc(QuitarAcentos(Chr(bK(s)(p))))

                End Select

            Next
        Next

        Return bK

    End Function

    ''' <summary>
    ''' Create a new instance of this class to work with a database file <c>Filename</c>.
    ''' </summary>
    ''' <param name="FileName">Filename to open (no need to specify the file's extension or if the extension is NSI or NSD. If omitted no file is opened (Default)).</param>
    ''' <param name="TableDirectory">Location of file if any subfolder other than the default</param>
    ''' <param name="NoAccents">Set to ignore accents on field values</param>
    Public Sub New(Optional FileName As String = "", Optional TableDirectory As String = "", Optional NoAccents As Boolean = False)

        If FileName > "" Then
            If TableDirectory <> "" Then
                m_TableDir = TableDirectory
            Else
                ' Without a TableDirectory the directory is everything before the last backslash,
                ' so a FileName without a backslash makes Substring throw.
                m_TableDir = FileName.Substring(0, FileName.LastIndexOf("\"))
            End If

            ' OpenFile receives the TableDirectory argument as passed, not m_TableDir.
            OpenFile(FileName, TableDirectory)
        End If
        ' SinAccentos is only switched on here; passing False leaves its current value.
        If NoAccents Then
            SinAccentos = True
        End If
    End Sub

    ''' <summary>
    ''' Create a new instance of this class to work with a database file <c>Filename</c>
    ''' </summary>
    ''' <param name="FileName">Filename to open (no need to specify the file's extension or if the extension is NSI or NSD)</param>
    ''' <param name="Assembly">Code base (if any or use Assembly.GetExecutingAssembly())</param>
    ''' <param name="NoAccents">Set to ignore accents on field values</param>
    Public Sub New(FileName As String, Assembly As Assembly, Optional NoAccents As Boolean = False)

        If FileName > "" Then
            OpenFile(FileName, Assembly)
        End If
        If NoAccents Then
            SinAccentos = True
        End If
    End Sub

#Region " Filter and Data List "

    ''' <summary>
    ''' Use to return a string array with values (if any) of the fields specified by position.  The value of the field will be in the position of the Public Array corresponding to the parameter position.  
    ''' </summary>
    ''' <param name="Field">Field position in sequence.  Every record retrieved from the filtered records will be extracted value by value and placed in that the parameter position of the Array.</param>
    ''' <returns>Array of strings wich correspond to the values of the fields specified</returns>
    ''' <remarks>Maximum fields can affect performance.  Fields can be specified in any sequence defining the beginning of the new list with the respective data.</remarks>
    ''' <example>Public MyData As List(Of String()) = myDb.GetDataListOf(2, 1, 3)
    ''' </example>
    Public Function GetDataListOf(ParamArray Field() As Object) As List(Of String())


        Dim RetList As New List(Of String())

        ' With no filter an empty list is returned, not Nothing.
        If Not m_FilterOn Then Return RetList

        Dim GetUb As Integer = Field.GetUpperBound(0)
        Dim MyList As List(Of GetData) = EnlaceData(Field)
        ' Nregs is 1-based with slot 0 unused. Setting NREG makes Fields read that record, and
        ' NREG is left on the last filtered record.
        For RI As Integer = 1 To Nregs.GetUpperBound(0)
            NREG = Nregs(RI)
            Dim RetField As Integer = -1
            ' One slot per argument, in argument order, whether the value is local or linked.
            Dim RetString(GetUb) As String
            For Each f As GetData In MyList
                RetField += 1
                If f.Tipo = 0 Then
                    RetString(RetField) = Fields(f.Field)
                Else
                    RetString(RetField) = GetED(f)
                End If
            Next
            RetList.Add(RetString)
        Next

        ' The linked files opened by EnlaceData are closed once all records are read.
        For Each gd As GetData In MyList
            If gd.Tipo > 0 Then gd.NSF.CloseDB()
        Next

        Return RetList

    End Function


    Private Function GetED(ByVal gd As GetData) As String

        Dim R As List(Of ArrayList) = GetEnlaceData(gd, False)

        If R.Count < 1 Then Return ""

        Dim a As New StringBuilder
        ' Every row holds the same number of values, so the first row decides the layout. Several
        ' values per row give tab-separated lines, each ending in a newline.
        If R(0).Count > 1 Then

            For Each AL As ArrayList In R
                Dim I2 As Integer = 0
                For Each o1 As String In AL
                    I2 += 1
                    a.Append(o1)
                    If I2 <> AL.Count Then a.Append(vbTab)
                Next
                a.Append(Environment.NewLine)
            Next


        Else

            For Each AL As ArrayList In R
                ' A single match returns the bare value; several matches return one value per
                ' line, each followed by a newline.
                If R.Count = 1 Then
                    a.Append(AL(0))
                Else
                    For Each o1 As String In AL
                        a.Append(o1 & Environment.NewLine)
                    Next
                End If
            Next
        End If

        Return a.ToString


    End Function

    ''' <summary>
    ''' Get the remote field numbers from a link definition such as E1{2,3} or E1-2.
    ''' </summary>
    ''' <param name="Value">Link definition</param>
    ''' <returns>Array with the field numbers or Nothing if none are defined.</returns>
    Private Function GetFields(Value As String) As Integer()
        Dim FieldParts() As String
        Dim RetFields() As Integer
        ' "E1-2" gives {2} and "E1{2,3}" gives {2,3}. No "{" and no "-", or a "{" without "}",
        ' gives Nothing. Non-numeric parts make CInt throw.
        If Not Value.Contains("{") Then
            If Value.Contains("-") Then
                Dim OneField(0) As Integer
                OneField(0) = CInt(Value.Substring(Value.IndexOf("-") + 1))
                Return OneField
            Else
                Return Nothing
            End If
        Else
            If Not Value.Contains("}") Then Return Nothing
            Value = Value.Substring(Value.IndexOf("{") + 1)
            Value = Value.Substring(0, Value.IndexOf("}"))
            FieldParts = Value.Split(","c)
            ReDim RetFields(FieldParts.GetUpperBound(0))
            For FP As Integer = 0 To FieldParts.GetUpperBound(0)
                RetFields(FP) = CInt(FieldParts(FP))
            Next
            Return RetFields
        End If
    End Function

    ''' <summary>
    ''' Build the definition of the data to be gathered, either from fields of this file (numeric values) or from a linked database (values starting with E).
    ''' </summary>
    ''' <param name="Field">Field numbers or link definitions.</param>
    ''' <returns>List with one definition per value.</returns>
    Private Function EnlaceData(ParamArray Field() As Object) As List(Of GetData)
        Dim RetList As New List(Of GetData)
        For x As Integer = 0 To Field.GetUpperBound(0)
            Dim gd As New GetData
            If Field(x).ToString.ToUpper.StartsWith("E") Then
                ' Only the single character after E is read, so link numbers run 0 to 9 and
                ' "E12{3}" refers to link 1.
                Dim EnlaceNo As Integer = CInt(Field(x).ToString.Substring(1, 1))
                For Each en As Enlace In Enlaces
                    If en.Number = EnlaceNo Then
                        If IsNothing(AssemblyCodeBase) Or AssemblyCodeBase = "" Then
                            ' The linked file sits beside this one. The last 11 characters of this
                            ' name are replaced by the link's table name, then the two characters
                            ' before the four-character extension, then ".NSD". Example:
                            ' "C:\DB\FACTU01.NSD" with table "CLIEN" gives "C:\DB\CLIEN01.NSD".
                            gd.NSF = New NSFile(DataFileName.Substring(0, DataFileName.Length - 11) & en.Table & DataFileName.Substring(DataFileName.Length - 6, 2) & ".NSD", m_TableDir, False)
                        Else
                            Dim CodeAssembly As Assembly = Assembly.LoadFrom(AssemblyCodeBase)
                            gd.NSF = New NSFile(DataFileName.Substring(0, DataFileName.Length - 11) & en.Table & DataFileName.Substring(DataFileName.Length - 6, 2) & ".NSD", CodeAssembly, False)
                        End If
                        en.RecordCount = gd.NSF.MaxRecords()
                        gd.Tipo = EnlaceNo
                        gd.Enlace = en.Copy()
                        gd.Enlace.RemoteReturnFields = GetFields(Field(x).ToString)
                        gd.Enlace.RemoteFieldCount = gd.Enlace.RemoteReturnFields.GetUpperBound(0)
                        ' The linked file is switched to the link's remote index before any filter
                        ' runs on it.
                        gd.NSF.Index = en.RemoteIndex
                        ReDim gd.Enlace.RemoteReturnFieldNames(gd.Enlace.RemoteFieldCount)
                        ReDim gd.Enlace.RemoteReturnFieldTypes(gd.Enlace.RemoteFieldCount)
                        ReDim gd.Enlace.RemoteReturnFieldLengths(gd.Enlace.RemoteFieldCount)
                        For RF As Integer = 0 To gd.Enlace.RemoteFieldCount
                            ' Spaces in remote field names become underscores.
                            gd.Enlace.RemoteReturnFieldNames(RF) = gd.NSF.FieldName(gd.Enlace.RemoteReturnFields(RF)).Replace(" ", "_")
                            gd.Enlace.RemoteReturnFieldTypes(RF) = gd.NSF.FieldType(gd.Enlace.RemoteReturnFields(RF))
                            gd.Enlace.RemoteReturnFieldLengths(RF) = gd.NSF(gd.Enlace.RemoteReturnFields(RF))
                        Next
                        Exit For
                    End If
                Next
            Else
                gd.Field = CInt(Field(x))
                gd.Tipo = 0
            End If
            RetList.Add(gd)
        Next
        Return RetList
    End Function

    ''' <summary>
    ''' Get the values of the linked database that match the current record.
    ''' </summary>
    ''' <param name="gd">Link definition</param>
    ''' <param name="AddBookMark">Set to add the bookmark of the linked record as first value</param>
    ''' <returns>One list of values for each matching record.</returns>
    Private Function GetEnlaceData(gd As GetData, AddBookMark As Boolean) As List(Of ArrayList)
        Dim RetList As New List(Of ArrayList)
        If gd.Enlace.RemoteReturnFields Is Nothing Then Return RetList

        Dim FilterString As String = ""
        Dim x As Integer = 0
        ' Local and remote fields are paired by position. Example: local CLIENT with remote ID
        ' gives "ID = " followed by the current CLIENT value, and several pairs are joined with
        ' AND.
        For Each LocalField As String In gd.Enlace.LocalFields
            If FilterString > "" Then FilterString &= " AND "
            FilterString = FilterString & gd.NSF.FieldName(gd.Enlace.RemoteFields(x)) & " = " & Fields(LocalField)
            x += 1
        Next

        With gd.NSF
            .Filter(FilterString)
            .MoveFirst()
            Do While Not .Eof
                Dim Row As New ArrayList
                ' With AddBookMark the bookmark becomes the first value and every field shifts one
                ' place right.
                If AddBookMark Then Row.Add(gd.NSF.BookMark)
                For RF As Integer = 0 To gd.Enlace.RemoteFieldCount
                    Row.Add(gd.NSF.Fields(gd.Enlace.RemoteReturnFields(RF)).Trim)
                Next
                RetList.Add(Row)
                .MoveNext(True)
            Loop
        End With

        Return RetList
    End Function

    ''' <summary>
    ''' Given a set values will define the different data to be gathered from a file or from a database linked.  All the values are gathered based on this definition.  If no filter was placed in the file an empty string will be returned.
    ''' </summary>
    ''' <param name="Field">As many values as needed.  They will be transfer to the current file (numeric values) or to linked database (alpha values).  See notes on linking.</param>
    ''' <returns>A string with tab delimited data.</returns>
    ''' <remarks>See also Filter() and GetDataListOf method to get a list of string arrays.</remarks>
    Public Function GetDataString(ParamArray Field() As Object) As String 'Output to string delimited by Tabs and Newline
        If Not m_FilterOn Then Return ""
        Dim GetUb As Integer = Field.GetUpperBound(0)
        Dim Gd As List(Of GetData) = EnlaceData(Field)
        Dim a As New StringBuilder
        For RI As Integer = 1 To Nregs.GetUpperBound(0)
            NREG = Nregs(RI)

            Dim FL As Boolean = True
            For Each f As GetData In Gd
                ' FL keeps a tab from being written before the first field.
                If Not FL Then
                    a.Append(vbTab)
                Else
                    FL = False
                End If
                If f.Tipo = 0 Then
                    a.Append(Fields(f.Field))
                Else
                    a.Append(GetED(f))
                End If

            Next
            ' Fields are split by tabs and records end with vbCrLf. A linked value with several
            ' matches carries its own newlines, so one record can span several lines.
            a.Append(vbCrLf)
        Next

        For Each gd0 As GetData In Gd
            If gd0.Tipo > 0 Then gd0.NSF.CloseDB()
        Next


        Return a.ToString

    End Function

    ''' <summary>
    ''' Set the value of the field in the corresponding array positions
    ''' </summary>
    ''' <param name="Field">Numeric values corresponding to the fields to be transfered to the array.</param>
    ''' <returns>Array of string on with te corresponding values.</returns>
    Public Function GetDataArray(ParamArray Field() As Integer) As String()
        Dim GetUb As Integer = Field.GetUpperBound(0)
        Dim a(GetUb) As String
        ' With no current record the array keeps the argument count, with every entry Nothing.
        If NREG = 0 Then Return a
        For RI As Integer = 0 To GetUb
            ' Values are trimmed here, unlike in GetDataListOf and GetDataString.
            a(RI) = Fields(Field(RI)).Trim
        Next
        Return a
    End Function

    ''' <summary>
    ''' Load the filter with an array of strings.
    ''' </summary>
    ''' <param name="Regs">Strings to be converted as ingter value will be added to the filter</param>
    Public Sub FilterLoadArray(Regs() As String)
        Dim RegsInt(Regs.GetUpperBound(0)) As Integer
        For Reg As Integer = 0 To Regs.GetUpperBound(0)

            ' CInt throws on a non-numeric entry before the filter is touched, so Nregs is left as
            ' it was.
            RegsInt(Reg) = CInt(Regs(Reg))

        Next
        FilterLoadArray(RegsInt)
    End Sub

    ''' <summary>
    ''' Load the records to the filter with an array of integers.
    ''' </summary>
    ''' <param name="Regs">Array of integers with the values of the recods to be added to the filter.</param>
    ''' <remarks>See GetDataArray and LoadArray.</remarks>
    Public Sub FilterLoadArray(Regs() As Integer)
        ' One slot more than the input because Nregs is 1-based.
        ReDim Nregs(Regs.GetUpperBound(0) + 1)
        Dim Reg As Integer = 0
        Dim Reg2 As Integer = 0
        Reg = 0
        Do While Reg <= Regs.GetUpperBound(0)
            ' Numbers outside 1 to MaxRecords() and deleted records are dropped, while duplicates
            ' are kept. Example: {5, 0, 7} gives Nregs {_, 5, 7}.
            If Regs(Reg) > 0 And Regs(Reg) <= MaxRecords() Then
                If Not IsAnulado(Regs(Reg)) Then
                    Reg2 += 1
                    Nregs(Reg2) = Regs(Reg)
                End If
            End If
            Reg += 1
        Loop
        NREG = 0


        ' Reg equals the input count here, so the array shrinks only when something was dropped.
        If Reg2 <> Reg Then ReDim Preserve Nregs(Reg2)

        ' If nothing survives, m_FilterOn keeps its previous value and NREG stays 0.
        If Nregs.GetUpperBound(0) > 0 Then
            m_FilterOn = True
            NREG = Nregs(1)
        End If


    End Sub

    ''' <summary>
    ''' Overloaded method used by <c>FilterLoadArray(())</c>.  See method for details.
    ''' </summary>
    ''' <param name="Regs">A list os integers with the values of the recods to be added to the filter</param>
    Public Sub FilterLoadArray(Regs As List(Of Integer))
        FilterLoadArray(Regs.ToArray)
    End Sub

    ''' <summary>
    ''' Set the filter to all the records of the database on the physical order specified by the index.  If additional parameters are desired use the Filter method instead and set the parameters to "All".
    ''' </summary>
    ''' <param name="Index">Index number.</param>
    Public Sub FilterSelectAllOnIndex(ByVal Index As Integer)
        SortOnIndex(Index)
    End Sub

    ''' <summary>
    ''' Set the filter on the selected index to produce a record list in the physical order specified by that index.  
    ''' </summary>
    ''' <param name="Index">Index number</param>
    Public Sub SortOnIndex(ByVal Index As Integer)

        ' The key file is unlocked at the end only if it was not already locked on entry, so a
        ' caller's lock survives.
        Dim OLDLOCK As Boolean = m_LockOn

        Try

            ' An empty data file ends with ErroIdx 16 and no filter.
            If DataFStream.Length = 0 Then
                m_FilterOn = False
                ErroIdx = 16
                NREG = 0
                Exit Sub
            End If

            Dim NREGList As New List(Of Integer)

            LockKeyFile()

            ' ErroIdx must be 0 before the walk because the loop ends only when get_next sets it.
            ErroIdx = 0
            Dim NewReg As Integer = get_first(Index)
            Do Until ErroIdx <> 0

                ' Zero record numbers from the index are skipped.
                If NewReg <> 0 Then
                    NREGList.Add(NewReg)
                End If
                NewReg = get_next(Nothing, Nothing)
            Loop

            If Not OLDLOCK Then UnlockKeyFile()
            Dim tcount As Integer = 0
            ReDim Nregs(NREGList.Count)
            For Each NewReg In NREGList
                tcount += 1
                Nregs(tcount) = NewReg

            Next

            If tcount > 0 Then

                m_FilterOn = True
                FilterCount = 1
                NREG = Nregs(1)
                ErroIdx = 0

            Else

                m_FilterOn = False
                ' An index that yields no records ends with ErroIdx 15.
                ErroIdx = 15
                NREG = 0

            End If

        Finally
            ' The Finally also releases the lock when an exception is thrown during the walk.
            If OLDLOCK = False Then
                If m_LockOn Then UnlockKeyFile()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Restore the filter Nregs to the records of the Preset ID starting at the given percentage of its list.
    ''' </summary>
    ''' <param name="ID">Filter Preset identifier</param>
    ''' <param name="Percentage">Position in the preset list as a percentage</param>
    ''' <returns>True</returns>
    Public Function FilterMovetoPercentage(ByVal ID As String, ByVal Percentage As Integer) As Boolean

        ' An empty ID does nothing. These preset methods return True in every case, and NREG is
        ' not moved.
        If ID = "" Then Return True
        Dim myFP As New FilterPreserve(DataFileName, ID)

        Nregs = myFP.GetFilterPercentage(Percentage)
        m_CurrentPositionPercent = myFP.CurrentPositionPercent
        m_FilterOn = True
        Return True

    End Function

    ''' <summary>
    ''' Restore the filter Nregs to the array of records with the same values for the Preset ID.
    ''' </summary>
    ''' <param name="ID">Filter Preset identifier</param>
    ''' <returns>True if the restore was successful</returns>
    ''' <remarks>Ver ejemplo en las notas del desarrollador sobre el proyecto, v4.</remarks>
    Public Function FilterRepeat(ByVal ID As String) As Boolean

        If ID = "" Then Return True
        Dim myFP As New FilterPreserve(DataFileName, ID)

        Nregs = myFP.GetFilterRepeat
        m_CurrentPositionPercent = myFP.CurrentPositionPercent
        m_FilterOn = True
        Return True

    End Function


    ''' <summary>
    ''' Get the previous records with the same Id (set in the Filter method or in a linked (FROM) filter).  The records replace the current matching filter (see Filter() methods and Example section for full declaration). Below is an example of two linked databases where the second is saved into memory for later use by a FilterPrevious() call.
    ''' </summary>
    ''' <returns>True if the restore was successfull.</returns>
    ''' <example>Example scenario where two databases are linked: Invoice and Clients
    '''  Dim MainTable as New NSFileControl4.NSFile("invoice.nsd")
    '''  Dim LinkedTable as New NSFileControl4.NSFile("Clients.nsd")
    ''' 
    '''  MainTable.Filter("from(Name,id_Client,clients->Name,clients->Client,save=preview)", 0, 100, "preview", Invoice)
    '''  LinkedTable.FilterPrevious("Preview", Invoice) 'Will get the previous 100 records from the linked data wich fill match the current matching record in the invoicing table from which the greates amount (sort descending order by invoice amout).
    '''  
    ''' </example>
    Public Function FilterPrevious(ByVal ID As String, Optional ByVal Records As Integer = -1) As Boolean
        If ID = "" Then Return True
        ErroIdx = 0
        Dim myFP As New FilterPreserve(DataFileName, ID)

        Nregs = myFP.GetFilterPrevious(Records)
        ' Slot 0 is unused, so a length below 2 means no records: ErroIdx 13 here and 15 in
        ' FilterNext. m_FilterOn is set either way.
        If Nregs.Length < 2 Then ErroIdx = 13
        m_CurrentPositionPercent = myFP.CurrentPositionPercent
        m_FilterOn = True
        Return True


    End Function

    ''' <summary>
    ''' Use to get the NEXT records with the same ID (previously set on a Filter command or on a linked (FROM) filter).  The records replace the current filter list. Many records can be pre-loaded and kept in memory for speed.
    ''' </summary>
    ''' <returns>True if the restore was successfull</returns>
    ''' <example>See example on FilterPrevious method.  For this particular senario to get the next 100 records from the invoicing table.
    ''' 'dbClients.FilterNext("Preview",100)
    ''' </example>
    Public Function FilterNext(ByVal ID As String, Optional ByVal Records As Integer = -1) As Boolean
        If ID = "" Then Return True
        ErroIdx = 0
        Dim myFP As New FilterPreserve(DataFileName, ID)

        Nregs = myFP.GetFilterNext(Records)
        If Nregs.Length < 2 Then ErroIdx = 15
        m_CurrentPositionPercent = myFP.CurrentPositionPercent
        m_FilterOn = True
        Return True

    End Function

    Public Function Filter(ByVal Parameters As String, Optional StartPos As Integer = 0, Optional MaxRecords As Integer = 2000000000, Optional ID As String = "", Optional SortOnFields As String = "") As Boolean

        ' The LOADREGS: prefix is checked before uppercasing, so it must be upper case; the rest
        ' is tab-separated record numbers.
        If Parameters.StartsWith("LOADREGS:") Then

            Try

                FilterLoadArray(Parameters.Substring(9).Split(vbTab))
                ' The filter is on even if every number was rejected.
                m_FilterOn = True

            Catch ex As Exception
                Return False
            End Try

            Return True

        End If

        Dim RetReg As New ArrayList

        Parameters = Parameters.ToUpper

        If Parameters = "ALL" Then

            ' Every record in the file is walked: a delete only marks its record in place, so the
            ' deleted ones are left out below.
            Dim Nr As Integer = CInt(DataFStream.Length \ REGLEN)

            If ID <> "" Then
                ' With an ID only undeleted records are kept, and the list goes through
                ' FilterPreserve.
                For r As Integer = 1 To Nr
                    If Not IsAnulado(r) Then RetReg.Add(r)
                Next
                Dim NS2 As New FilterPreserve(DataFileName, ID)
                If SortOnFields.Length > 0 Then
                    Nregs = NS2.SetFilterSort(StartPos, MaxRecords, PreSort(SortOnFields, RetReg))
                Else
                    Nregs = NS2.SetFilter(StartPos, MaxRecords, RetReg)
                End If
                m_CurrentPositionPercent = NS2.CurrentPositionPercent
            Else
                ' Without an ID, the live records from StartPos fill the slots from StartPos on, and
                ' slots below StartPos stay 0.
                If Nr > MaxRecords Then Nr = StartPos + MaxRecords
                ReDim Nregs(Nr)
                Dim n As Integer = Math.Max(StartPos - 1, 0)
                For r As Integer = StartPos To Nr
                    If Not IsAnulado(r) Then n += 1 : Nregs(n) = r
                Next
                ReDim Preserve Nregs(n)

            End If

            m_FilterOn = True

            Return True

        Else

            LockCount = 0

            Me.m_StartPos = StartPos
            Me.m_MaxRegs = MaxRecords
            FilterCount = 0
            FilterCount1 = 0
            FilterCount2 = 0
            ErroIdx = 0
            ' An empty expression turns the filter off and returns False.
            If Parameters = "" Then
                m_FilterOn = False
                Return False
            End If

            Parameters = QuitarAcentos(Parameters)

            ' ABS sets Absolute and strips the wrapper before parsing; Absolute is cleared at the
            ' normal end of this method.
            If Left(Parameters, 3) = "ABS" Then
                Absolute = True
                Parameters = CleanAbs(Parameters)
            End If

            If Parameters.StartsWith("FROM") Then
                RetReg = FilterFrom(Parameters, ID)
                If IsNothing(RetReg) Then
                    m_FilterOn = False
                    Return False
                End If
                ' Text after the second ")" narrows the FROM result only when it is longer than
                ' four characters and starts with AND.
                Dim ip As Integer = Parameters.IndexOf(")")
                Dim ip2 As Integer = Parameters.IndexOf(")", ip + 1)
                If Parameters.Length > ip2 + 5 Then
                    Parameters = Parameters.Substring(ip2 + 1).Trim
                    If Parameters.StartsWith("AND") Then
                        Parameters = Parameters.Substring(3).Trim
                        ' The FROM records are passed in with mode 1, while a plain expression
                        ' starts from an empty list with mode 0.
                        RetReg = FilterProcess(Parameters, RetReg, 1)
                    End If
                End If
                m_FilterOn = True
            Else
                If HasParens(Parameters) Then
                    RetReg = Doparens(Parameters)
                    m_FilterOn = True
                Else
                    Dim InitArray As New ArrayList
                    RetReg = FilterProcess(Parameters, InitArray, 0)
                    m_FilterOn = True
                End If
            End If

            Dim x As Integer = 0

            If ID.Length > 0 Then
                Dim NS2 As New FilterPreserve(DataFileName, ID)

                If SortOnFields.Length > 0 Then
                    Nregs = NS2.SetFilterSort(StartPos, MaxRecords, PreSort(SortOnFields, RetReg))
                Else
                    Nregs = NS2.SetFilter(StartPos, MaxRecords, RetReg)
                End If

                m_CurrentPositionPercent = NS2.CurrentPositionPercent
            Else
                ' Without an ID every match is copied into 1-based Nregs.
                ReDim Nregs(RetReg.Count)
                Dim x2 As Integer

                For Each x2 In RetReg
                    x += 1
                    Nregs(x) = x2
                Next
            End If

            If x > 0 Then
                FilterCount = 1
                NREG = Nregs(1)
                ErroIdx = 0
            Else
                ' When nothing matched, ErroIdx is 15 and NREG is 0, though the method still
                ' returns True.
                ErroIdx = 15
                NREG = 0
            End If

            Absolute = False

            Return True

        End If

    End Function


    Private Function PreSort(SortOn As String, RetRegs As ArrayList) As Integer()
        ' Sort works on Nregs, so the records are loaded there first, 1-based, and Nregs as Sort
        ' leaves it is returned. The current filter list is overwritten.
        ReDim Nregs(RetRegs.Count)
        Dim x As Integer = 0
        For Each x0 As Integer In RetRegs
            x += 1
            Nregs(x) = x0
        Next
        Sort(SortOn)
        Return Nregs
    End Function

    Private Function CleanAbs(ByVal Params As String) As String
        Dim ab As Integer = InStr(Params.ToUpper, "ABS(")
        If ab > 0 Then
            ' The ")" that closes the group is found by counting parentheses, and it goes with
            ' the "ABS(". Example: "ABS((NAME=X) OR (NAME=Y))" becomes "(NAME=X) OR (NAME=Y)".
            Dim abp As Integer, Depth As Integer = 0
            For abp = ab + 3 To Len(Params)
                If Mid(Params, abp, 1) = "(" Then Depth += 1
                If Mid(Params, abp, 1) = ")" Then Depth -= 1
                If Depth = 0 Then Exit For
            Next
            Params = UCase(Left(Params, ab - 1) & Mid(Params, ab + 4, abp - ab - 4) & Mid(Params, abp + 1))
        End If

        If InStr(Params.ToUpper, "ABS(") > 0 Then Params = CleanAbs(Params)
        Return Params
    End Function

    ''' <summary>
    ''' Given a string converts to an integer to be used in the set commands.
    ''' </summary>
    ''' <param name="FieldN">FieldName (case and accents are insensitive)</param>
    ''' <returns>Integer: 0 for *, -1 for *+, -2 for SUM, otherwise the field number.</returns>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Private Function GetFieldNo(FieldN As String) As Integer
        If FieldN = "*" Then
            Return 0
        ElseIf FieldN = "*+" Then
            Return -1
        ElseIf FieldN.StartsWith("SUM") Then
            Return -2
        ElseIf IsNumeric(FieldN) Then
            Return CInt(FieldN)
        Else
            ' The name is only compared against upper-cased field names, so FieldN must already be
            ' upper case; Filter uppercases its expression first.
            FieldN = QuitarAcentos(FieldN)
            For FN As Integer = 1 To TP
                If FieldN = FieldNames(FN).ToUpper Then Return FN
            Next
            ' An unknown name raises error 50234 instead of returning a number.
            Err.Raise(50234, , TableName & " Campo " & FieldN & " no existe")
        End If
    End Function

#End Region

End Class
