Imports System.Web.Script.Serialization


Imports NSFileControl4
Public Class WSGetInfo
    ''' <summary>
    ''' Company value passed to the constructor; GetEmpresa falls back to it when a total names no
    ''' company.
    ''' </summary>
    Dim Empresa As String = ""
    Dim ConfigDir As String = ""
    Dim Json As String = ""
    Dim DatosRaiz As String = ""
    Dim DatosDir As String = ""
    ''' <summary>
    ''' Suffix placed between the upper-cased table name and ".NSD" when a table is opened without a
    ''' company of its own. It stays empty when the constructor gets no company.
    ''' </summary>
    Dim Comun As String = ""

    ''' <summary>
    ''' Empresa1 must not be Nothing, because its Length is read. GetComun is only called when a
    ''' company is given.
    ''' </summary>
    Sub New(Configdir1 As String, DatosRaiz1 As String, DatosDir1 As String, Json1 As String, Empresa1 As String)
        AuditFile(">> New " + vbCrLf)
        ConfigDir = Configdir1
        DatosRaiz = DatosRaiz1
        DatosDir = DatosDir1
        Empresa = Empresa1
        Json = Json1
        If Empresa1.Length > 0 Then
            Comun = GetComun(Empresa1, DatosDir)
        Else
            Comun = ""
        End If
    End Sub

    ''' <summary>
    ''' Reads the JSON request, fills each requested total and each table query, and returns the
    ''' same object serialized back. A failing total or table adds its message to ErrorMsg and the
    ''' loop moves on to the next item. The outer Try only logs errors, so the object is still
    ''' returned with whatever was filled so far.
    ''' </summary>
    Function GetWSInfo() As String
        Dim Myjsonserializer As New JavaScriptSerializer
        Dim QBE As GetInfo
        Dim T As GetInfo.Total
        Dim NS As NSFile
        QBE = Myjsonserializer.Deserialize(Of GetInfo)(Json)
        Dim FileName As String
        AuditFile(">> Before GetTotal " + vbCrLf)
        Try
            AuditFile(">> Before For Each " + vbCrLf)
            For Each T In QBE.GetTotals
                AuditFile(">>GetTotal: Key = " + T.Key + vbCrLf)
                AuditFile(">>GetTotal: Empresa = " + GetEmpresa(T.Empresa) + vbCrLf)
                Try
                    T.Value = GetTotal(T.Key, DatosDir, GetEmpresa(T.Empresa))
                Catch ex As Exception
                    QBE.ErrorMsg += ex.Message & " "
                End Try
                AuditFile(">>GetTotal: Value = " + T.Value + vbCrLf)
            Next
            AuditFile(">> After GetTotal " + vbCrLf)
            For Each GI As GetInfo.GetNSInfo In QBE.NSInfos

                ' A fresh NSFile is created for each query so the Finally block has an instance to
                ' close, even if the file is never opened.
                NS = New NSFile("", "", False)
                Try
                    FileName = ""
                    ' Any non-empty company counts as greater than "", which selects the
                    ' company-specific lookup.
                    If GI.Empresa > "" Then
                        FileName = GetFileName(GI.Empresa, GI.Tabla)
                    Else
                        ' Example: DatosDir "C:\Datos\" and Tabla "art" give "C:\Datos\ART" +
                        ' Comun + ".NSD".
                        FileName = DatosDir + UCase(GI.Tabla) + Comun + ".NSD"
                    End If

                    ' The resolved path must exist and lie under DatosRaiz or DatosDir. When
                    ' GetFileName returns its error text instead of a path, File.Exists is false
                    ' and that text ends up inside ErrorMsg.
                    If IO.File.Exists(FileName) AndAlso (EnDirectorio(FileName, DatosRaiz) OrElse EnDirectorio(FileName, DatosDir)) Then
                        NS.OpenFile(FileName, Reflection.Assembly.GetExecutingAssembly)

                        ' A non-empty filter is passed to NS.Filter. Otherwise SortOnIndex(1) is
                        ' used instead.
                        If GI.Filter.Length > 0 Then
                            NS.Filter(GI.Filter, 0, 2000000000, "", "")
                        Else
                            NS.SortOnIndex(1)
                        End If
                        NS.GetNSFJsonInfo(GI.Fields)
                        GI.NSInfo = NS.GetNSFJsonInfo(GI.Fields)
                    Else
                        QBE.ErrorMsg += "No existe el archivo: " & FileName & " "
                    End If
                Catch ex As Exception
                    QBE.ErrorMsg += ex.Message & " "
                Finally
                    NS.CloseDB()
                End Try
            Next
        Catch ex As Exception
            AuditFile(">> " + ex.Message + vbCrLf)
        End Try

        AuditFile(">> Return " + vbCrLf)
        Return QBE.Get_JSON

    End Function

    ''' <summary>
    ''' An empty name returns the constructor's company unchanged. Otherwise the name becomes a
    ''' ".nst" path under DatosDir. Example: "Emp1" with DatosDir "C:\Datos\" gives
    ''' "C:\Datos\Emp1.nst".
    ''' </summary>
    Private Function GetEmpresa(EmpName As String) As String
        If EmpName = "" Then Return Empresa

        Return DatosDir + EmpName + ".nst"

    End Function

    ''' <summary>
    ''' Both paths are resolved with GetFullPath before the case-insensitive prefix test, so ".."
    ''' segments are collapsed first. Example: "C:\Datos\..\Datos\A.NSD" becomes "C:\Datos\A.NSD",
    ''' which starts with "C:\Datos". An empty or Nothing argument gives False.
    ''' </summary>
    Private Function EnDirectorio(Ruta As String, Dir As String) As Boolean
        If String.IsNullOrEmpty(Ruta) OrElse String.IsNullOrEmpty(Dir) Then Return False
        Return IO.Path.GetFullPath(Ruta).StartsWith(IO.Path.GetFullPath(Dir), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' DatosRaiz is checked before DatosDir. When neither holds the company's .nst, the returned
    ''' value is a message rather than a path.
    ''' </summary>
    Private Function GetFileName(Empresa As String, Tabla As String) As String
        If IO.File.Exists(DatosRaiz + Empresa + ".nst") Then
            Dim Comun1 = GetComun(DatosRaiz + Empresa + ".nst", "")
            Dim SubDir As String = ""

            ' A company given with a subfolder keeps its table beside its .nst. Example: DatosRaiz
            ' "C:\R\", Empresa "Grupo\Emp1" and Tabla "art" give "C:\R\Grupo\ART" + Comun1 +
            ' ".NSD".
            If Empresa.Contains("\") Then
                SubDir = Empresa.Substring(0, Empresa.LastIndexOf("\") + 1)
            End If


            Return DatosRaiz + SubDir + UCase(Tabla) + Comun1 + ".NSD"
        ElseIf IO.File.Exists(DatosDir + Empresa + ".nst") Then
            Dim Comun1 = GetComun(DatosDir + Empresa + ".nst", "")
            Return DatosDir + UCase(Tabla) + Comun1 + ".NSD"
        Else
            Return "Error No existe la empresa: " + Empresa + " "
        End If

    End Function

    ''' <summary>
    ''' Writes each table block back to its file, then stores the totals in SetTotals, and returns
    ''' the request with ErrorMsg filled. With no company, the target path comes from NSInfo.File as
    ''' the client sent it, and it must still pass the EnDirectorio check.
    ''' </summary>
    Function SetWSInfo() As String
        Dim Myjsonserializer As New JavaScriptSerializer

        Dim QBE As GetInfo
        Dim filename As String
        QBE = Myjsonserializer.Deserialize(Of GetInfo)(Json)
        For Each GI As GetInfo.GetNSInfo In QBE.NSInfos
            filename = ""

            If GI.Empresa > "" Then
                filename = GetFileName(GI.Empresa, GI.Tabla)
                If IO.File.Exists(filename) Then
                    ' The resolved path replaces the file named in the request, so the directory
                    ' check below tests that path.
                    GI.NSInfo.File = filename
                Else
                    QBE.ErrorMsg += filename & " "
                    Continue For
                End If
            End If
            Dim NS As New NSFile("", "", False)
            Try
                If Not (EnDirectorio(GI.NSInfo.File, DatosRaiz) OrElse EnDirectorio(GI.NSInfo.File, DatosDir)) Then
                    Throw New Exception("Archivo no permitido: " & GI.NSInfo.File)
                End If
                NS.OpenFile(GI.NSInfo.File, Reflection.Assembly.GetExecutingAssembly)
                Dim msg As String = NS.PutNSFJson(GI.NSInfo)
                ' Any reply other than "OK", in any letter case, is kept as an error message.
                If Not String.Equals(msg, "OK", StringComparison.OrdinalIgnoreCase) Then
                    QBE.ErrorMsg += msg & " "
                End If
            Catch ex As Exception
                QBE.ErrorMsg += ex.Message & " "
            Finally
                NS.CloseDB()
            End Try
        Next
        ' Totals are written only after all tables are done, and outside any Try, so a failing
        ' PutTotal ends SetWSInfo with an exception.
        For Each T In QBE.SetTotals
            PutTotal(T.Key, T.Value, GetEmpresa(T.Empresa))
        Next
        Return QBE.Get_JSON()
    End Function

    Sub AuditFile(text As String)

    End Sub

    Public Class GetInfo

        ''' <summary>
        ''' The length limit is raised to Integer.MaxValue so that large table results can be
        ''' serialized.
        ''' </summary>
        Public Function Get_JSON() As String

            Dim Myjsonserializer As New JavaScriptSerializer
            Myjsonserializer.MaxJsonLength = Integer.MaxValue

            Return Myjsonserializer.Serialize(Me)

        End Function

        Public Property ErrorMsg() As String = ""

        Private mGetTotal As New List(Of Total)
        Private mSetTotal As New List(Of Total)
        Private mNSInfos As New List(Of GetNSInfo)

        Property GetTotals As List(Of Total)
            Get
                Return mGetTotal
            End Get
            Set(ByVal value As List(Of Total))
                mGetTotal = value
            End Set
        End Property

        Property SetTotals As List(Of Total)
            Get
                Return mSetTotal
            End Get
            Set(ByVal value As List(Of Total))
                mSetTotal = value
            End Set
        End Property

        ''' <summary>
        ''' Helpers for building a request; the value starts empty and is filled by GetWSInfo.
        ''' </summary>
        Sub AddGetTotal(Key As String)
            Dim Total As New Total
            Total.Key = Key
            Total.Value = ""
            mGetTotal.Add(Total)
        End Sub
        Property NSInfos As List(Of GetNSInfo)
            Get
                Return mNSInfos
            End Get
            Set(ByVal value As List(Of GetNSInfo))
                mNSInfos = value
            End Set
        End Property

        Sub AddGetInfo(Table As String, Filter As String, Fields() As String)
            Dim NS As New GetNSInfo
            NS.Tabla = Table
            NS.Filter = Filter
            NS.Fields = Fields
            NSInfos.Add(NS)
        End Sub

        Public Class Total
            Public Property Empresa As String = ""

            Public Property Key As String = ""

            Public Property Value As String = ""
        End Class

        Public Class GetNSInfo

            Private pEmpresa As String = ""
            ''' <summary>
            ''' Setting the company zeroes RecordNumber on every record of an NSInfo that is already
            ''' assigned. Records assigned later are not affected.
            ''' </summary>
            Property Empresa As String
                Get
                    Return pEmpresa
                End Get
                Set(ByVal value As String)
                    pEmpresa = value
                    If Not IsNothing(MNSinfo) Then
                        For Each Linea In MNSinfo.Records
                            Linea.RecordNumber = 0
                            'Purgar la info para no enviar nada.
                        Next
                    End If

                End Set
            End Property
            Private pTabla As String = ""
            Property Tabla As String
                Get
                    Return pTabla
                End Get
                Set(ByVal value As String)
                    pTabla = value
                End Set
            End Property
            Private pFilter As String = ""
            Property Filter As String
                Get
                    Return pFilter
                End Get
                Set(ByVal value As String)
                    pFilter = value
                End Set
            End Property
            Private pFields() As String
            Property Fields As String()
                Get
                    Return pFields
                End Get
                Set(ByVal value As String())
                    pFields = value
                End Set
            End Property
            Dim MNSinfo As NSInfo
            Property NSInfo As NSInfo
                Get
                    Return MNSinfo
                End Get
                Set(ByVal value As NSInfo)
                    MNSinfo = value
                End Set
            End Property
        End Class
    End Class
End Class
