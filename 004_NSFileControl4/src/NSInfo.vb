Option Explicit On

Imports System.Data.OleDb
Imports System.Web

Public Class NSInfo

    Private pTableDescription As String
    Private PTypes As New List(Of Integer)
    Private PRecords As New List(Of Record)
    Public Enum Operation
        Edit
        AddNew
        Delete
        AddNewUnique
    End Enum

    Public Class Record
        Private pRecordNumber As Integer
        Private pValues As New List(Of String)
        Private pLinkData As New List(Of linkData)

        Private pOperation As Operation
        Private pNames As New List(Of String)
        Property Names() As List(Of String)
            Get
                Return pNames
            End Get
            Set(value As List(Of String))
                pNames = value
            End Set
        End Property


        Public Sub New(Names As List(Of String))
            pNames = Names
        End Sub
        Public Sub New()

        End Sub

        Property RecordNumber() As Integer
            Get
                Return pRecordNumber
            End Get
            Set(value As Integer)
                pRecordNumber = value
            End Set
        End Property

        Property Operation() As Operation
            Get
                Return pOperation
            End Get
            Set(value As Operation)
                pOperation = value
            End Set
        End Property
        Property Values() As List(Of String)
            Get
                Return pValues
            End Get
            Set(value As List(Of String))
                pValues = value
            End Set
        End Property

        Property LinkData() As List(Of linkData)
            Get
                Return pLinkData
            End Get
            Set(value As List(Of linkData))
                pLinkData = value
            End Set
        End Property


        Public Function GetValue(Field As String) As String
            Field = Field.ToUpper
            For i As Integer = 0 To pNames.Count - 1
                If pNames(i).ToUpper = Field Then Return pValues(i)

            Next i

            Return ""
        End Function

        Public Sub SetValue(Field As String, Value As String)
            Field = Field.ToUpper
            For i As Integer = 0 To pNames.Count - 1
                If pNames(i).ToUpper = Field Then pValues(i) = Value

            Next i

        End Sub
    End Class

    Public Class LinkData
        Private pNumber As Integer
        Private pRecord As Integer
        Private pValues As New List(Of String)

        Property Number() As Integer
            Get
                Return pNumber
            End Get
            Set(value As Integer)
                pNumber = value
            End Set
        End Property
        Property Record() As Integer
            Get
                Return pRecord
            End Get
            Set(value As Integer)
                pRecord = value
            End Set
        End Property
        Property Values() As List(Of String)
            Get
                Return pValues
            End Get
            Set(value As List(Of String))
                pValues = value
            End Set
        End Property
    End Class


    Property Types() As List(Of Integer)
        Get
            Return PTypes
        End Get
        Set(value As List(Of Integer))
            PTypes = value
        End Set
    End Property
    Property Records() As List(Of Record)
        Get
            Return PRecords
        End Get
        Set(value As List(Of Record))
            PRecords = value
        End Set
    End Property

    Private pTable As String = ""
    Property Table() As String
        Get
            Return pTable
        End Get
        Set(value As String)
            pTable = value
        End Set
    End Property
    Private pFile As String = ""
    Property File() As String
        Get
            Return pFile
        End Get
        Set(value As String)
            pFile = value
        End Set
    End Property

    Property TableDescription() As String
        Get
            Return pTableDescription
        End Get
        Set(value As String)
            pTableDescription = value
        End Set
    End Property

    Friend Property EnlaceData As List(Of NSFile.GetData)

    Private pTableDir As String = ""
    Property TableDir() As String
        Get
            Return pTableDir
        End Get
        Set(value As String)
            pTableDir = value
        End Set
    End Property

    Private pCodeBase As String = ""
    Property CodeBase() As String
        Get
            Return pCodeBase
        End Get
        Set(value As String)
            pCodeBase = value
        End Set
    End Property


    Private pFields As New List(Of Object)

    Property Fields() As List(Of Object)
        Get
            Return pFields
        End Get
        Set(value As List(Of Object))
            pFields = value
        End Set
    End Property

    Private pLengths As New List(Of Integer)
    Property Lengths() As List(Of Integer)
        Get
            Return pLengths
        End Get
        Set(value As List(Of Integer))
            pLengths = value
        End Set
    End Property

    Private pNames As New List(Of String)
    Property Names() As List(Of String)
        Get
            Return pNames
        End Get
        Set(value As List(Of String))
            pNames = value
        End Set
    End Property

    Public Function Get_JSON() As String
        Dim r As New Web.Script.Serialization.JavaScriptSerializer
        r.MaxJsonLength = Int32.MaxValue
        Return r.Serialize(Me)
    End Function

    Public Function Set_JSON(Optional ByVal JSON As String = "") As NSInfo
        If JSON = "" Then Return New NSInfo
        Dim ser As New Web.Script.Serialization.JavaScriptSerializer
        ser.MaxJsonLength = Int32.MaxValue
        Dim ROB As NSInfo = ser.Deserialize(Of NSInfo)(JSON)

        Dim List As New List(Of Object)

        For Each value In ROB.Fields
            If IsNumeric(value.tostring) Then List.Add(CInt(value.tostring)) Else List.Add(value.tostring)
        Next value

        ROB.Fields = List
        Return ROB

    End Function

End Class


Public Class PutNSFJson
    Sub New(JsonText As String)
        If JsonText = "" Then Exit Sub
        Dim NewInfo As New NSInfo
        Dim Info = NewInfo.Set_JSON(JsonText)
        PutJson(Info)
    End Sub

    Sub New(info As NSInfo)
        PutJson(info)
    End Sub

    Private Sub PutJson(info As NSInfo)

        Dim NSF As New NSFile("", "", False)

        Try
            If info.TableDir > "" Then
                NSF.OpenFile(info.File, info.TableDir)
            Else
                Dim TemAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(info.CodeBase)
                NSF.OpenFile(info.File, TemAssembly)
            End If

            NSF.PutNSFJson(info)
        Finally
            NSF.CloseDB()
        End Try

    End Sub

End Class
