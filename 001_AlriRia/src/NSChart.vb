''' <summary>
''' Holds a chart's whole description (layout and colour settings, titles, series, groups of valued
''' bars and toolbar buttons) and turns it into JSON. Callers set the public fields and call the Add
''' methods, which append to the lists in call order. They then read JSON. JSON runs
''' JavaScriptSerializer over the object, so every public field and nested list is written out. A
''' private flag stops the JSON property from serializing itself again while that pass is running.
''' </summary>
<Serializable()>
Public Class NSChart
    'Properties
    Public id As String = "NSCHART"
    Public Top As String = ""
    Public Left As String = ""
    Public Right As String = ""
    Public Height As String = ""
    Public Width As String = ""
    Public Bottom As String = ""
    Public FullScreen As Boolean = False
    Public CenterScreen As Boolean = False
    Public ShowGroupLegends As Boolean = True
    Public columnWidth As Double = 0.9         'Valor de 0 a 1
    Public padding As String = "70 10 60 60"           'Top, Right, Bottom, Left
    Public groupFont As String = "14px sans-serif"
    Public groupFillStyle As String = "green"
    Public BGColor As String = "white"
    Public BGGradientColor As String = ""
    Public BGGradientVertical As Boolean = True
    Public Funct As String = ""
    Public ASPXPage As String = ""
    Public HiddenData As String = ""

    ''' <summary>
    ''' JavaScriptSerializer writes this enum as its number, so Bar, Line, Pie and Donut appear as
    ''' 0, 1, 2 and 3.
    ''' </summary>
    Public ChartType As ChartTypes = ChartTypes.Bar
    Public PieChartColors As String = ""    'Set list of colors
    Public DonutHoleSize As Single = 0.5
    Public Caption As String = ""

    'Collections
    Public Buttons As New List(Of Button)
    Public Groups As New List(Of Group)
    Public ListOfSeries As New List(Of Series)
    Public Titles As New List(Of Title)


    ''' <summary>
    ''' True except while JSON is serializing the object, and the JSON getter checks it to avoid
    ''' recursion.
    ''' </summary>
    Private Outside As Boolean = True

    ''' <summary>
    ''' The serializer reads public properties, so it calls this getter again from inside Serialize.
    ''' At that point Outside is False and the inner call returns an empty string instead of
    ''' recursing without end. The output therefore carries "JSON":"". If Serialize throws, Outside
    ''' is never set back to True and later reads return an empty string.
    ''' </summary>
    Public ReadOnly Property JSON As String
        Get
            If Outside Then
                Outside = False
                Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
                Dim O As String = serializer.Serialize(Me)
                Outside = True
                Return O
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' The position parameter is a plain Integer that defaults to Position.Top (0), so a value
    ''' outside 0 to 3 is stored unchanged.
    ''' </summary>
    Public Sub AddTitle(text As String, Optional position As Integer = Position.Top,
                        Optional font As String = "1em Comic Sans MS", Optional fillStyle As String = "black")
        Dim p = New Title With {.Text = text, .Position = position, .Font = font, .FillStyle = fillStyle}
        Titles.Add(p)
    End Sub
    Public Sub AddSeries(title As String, color As String, Optional gradientColor As String = "", Optional Active As Boolean = True)
        ' Active is kept as the text "true" or "false" rather than a Boolean, so the JSON carries
        ' a string. For example, AddSeries("Sales", "red") stores Active = "true".
        Dim ac As String = CStr(IIf(Active, "true", "false"))
        Dim s As New Series With {.Active = ac, .Color = color, .GradientColor = gradientColor, .Title = title}
        ListOfSeries.Add(s)
    End Sub
    ''' <summary>
    ''' The list holds the Group reference itself. Values added to that group afterwards still
    ''' appear in JSON, because serialization happens only when JSON is read.
    ''' </summary>
    Public Sub AddGroup(Group As Group)
        Groups.Add(Group)
    End Sub
    ''' <summary>
    ''' Turns PieChartColors, a comma-separated list, into hex colours. Entries beginning with "#"
    ''' pass through untouched. Other entries are trimmed and looked up by name. For example,
    ''' "red,blue" becomes "#FF0000,#0000FF".
    ''' </summary>
    Private Function GetPieChartColors() As String
        If Me.PieChartColors <> "" Then
            Dim c() = Me.PieChartColors.Split(","c)
            For i = 0 To c.GetUpperBound(0)
                If Not c(i).StartsWith("#") Then
                    Dim r = Drawing.Color.FromName(c(i).Trim)
                    If r.IsKnownColor Then
                        ' Only R, G and B are written, so any alpha part of the known colour is
                        ' dropped.
                        c(i) = "#" & r.R.ToString("X2") & r.G.ToString("X2") & r.B.ToString("X2")
                    Else
                        Stop
                    End If
                End If
            Next
            Return String.Join(",", c)
        Else
            'Contruimos una lista de colores
            Dim l As New List(Of String)
            ' With no list given, the default list is every standard value of the Color type
            ' converter, in the order the converter yields them.
            For Each Color In System.ComponentModel.TypeDescriptor.GetConverter(GetType(Drawing.Color)).GetStandardValues
                Dim c = DirectCast(Color, Drawing.Color)
                Dim n As String = c.ToKnownColor.ToString
                ' Skips the UI system colours whose names contain ACTIVE, CONTROL, MENU or WINDOW,
                ' such as ControlText or MenuText. Other names are kept.
                If Not (n.ToUpper.Contains("ACTIVE") Or n.ToUpper.Contains("CONTROL") Or n.ToUpper.Contains("MENU") Or n.ToUpper.Contains("WINDOW")) Then
                    l.Add("#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2"))
                End If
            Next
            Return String.Join(",", l)
        End If
    End Function

    ''' <summary>
    ''' Funct and Funct2 are copied only when non-empty, so otherwise they keep the Button default
    ''' "". Their Length is read directly, so passing Nothing for either one throws.
    ''' </summary>
    Public Sub AddButton(Description As String, ImageURL As String, Optional JavascriptFunction As String = "", Optional Funct As String = "", Optional Funct2 As String = "")
        Dim b As New Button With {.Description = Description, .ImageURL = ImageURL, .JavascriptFunction = JavascriptFunction}
        If Funct.Length > 0 Then b.Funct = Funct
        If Funct2.Length > 0 Then b.Funct2 = Funct2
        Buttons.Add(b)
    End Sub

    Public Sub AddButton(Description As String, Icon As DefaultIcons, Optional JavascriptFunction As String = "", Optional Funct As String = "", Optional Funct2 As String = "")
        ' Unlike the image-URL overload, an empty function is replaced by the two-character text
        ' '' rather than left empty.
        If JavascriptFunction = "" Then
            JavascriptFunction = "''"
        End If
        ' The image name is "Default-" plus the icon's number, so DefaultIcons.Save gives
        ' "Default-112".
        Dim b As New Button With {.Description = Description, .ImageURL = "Default-" & CInt(Icon), .JavascriptFunction = JavascriptFunction}
        If Funct.Length > 0 Then b.Funct = Funct
        If Funct2.Length > 0 Then b.Funct2 = Funct2
        Buttons.Add(b)
    End Sub
    Public Sub AddButton(Description As String, Icon As DefaultIcons, ShowChart As ChartTypes)
        ' JavascriptFunction is left as "", and Funct carries the chart type's number.
        ' ChartTypes.Pie gives "ShowChart,2".
        Dim b As New Button With {.Description = Description, .ImageURL = "Default-" & CInt(Icon), .Funct = "ShowChart," & CInt(ShowChart)}
        Buttons.Add(b)
    End Sub


    ''' <summary>
    ''' One caption line. Position holds a Position value as an integer.
    ''' </summary>
    <Serializable()> Public Class Title
        Public Text As String
        Public Position As Integer
        Public Font As String
        Public FillStyle As String
    End Class
    ''' <summary>
    ''' One series entry. Active holds the text produced by AddSeries, not a Boolean.
    ''' </summary>
    <Serializable()> Public Class Series
        Public Title As String
        Public Color As String
        Public GradientColor As String
        Public Active As String

    End Class
    ''' <summary>
    ''' A named group of bars. Each Bar records a series name and a value, and nothing here checks
    ''' that name against ListOfSeries.
    ''' </summary>
    <Serializable()> Public Class Group
        Public Title As String = ""
        Public Bars As New List(Of Bar)
        ''' <summary>
        ''' The tooltip argument is stored in the Bar's Label field. Bars keep the order in which
        ''' they were added.
        ''' </summary>
        Public Sub AddValue(series As String, value As Double, Optional tooltip As String = "", Optional ReturnValue As String = "")
            Dim s As New Bar With {.Series = series, .Value = value, .Label = tooltip, .ReturnValue = ReturnValue}
            Bars.Add(s)
        End Sub

        <Serializable()> Public Class Bar
            Public Series As String
            Public Value As Double
            Public Label As String
            Public ReturnValue As String
        End Class

    End Class
    ''' <summary>
    ''' The ImageURL and Funct formats are set by the AddButton overloads above.
    ''' </summary>
    <Serializable()> Public Class Button
        Public Description As String = ""
        Public ImageURL As String = ""
        Public JavascriptFunction As String = ""
        Public Funct As String = ""
        Public Funct2 As String = ""

    End Class
    ''' <summary>
    ''' The numbers 0 to 3 are what AddTitle stores in Title.Position.
    ''' </summary>
    Enum Position
        Top
        Right
        Bottom
        Left
    End Enum
    ''' <summary>
    ''' Numbers 0 to 3 appear both in the serialized ChartType and in the "ShowChart,N" text built
    ''' by AddButton.
    ''' </summary>
    Enum ChartTypes
        Bar
        Line
        Pie
        Donut
    End Enum

    ''' <summary>
    ''' The explicit numbers 1 to 152 become the "Default-N" image names. Renumbering an entry
    ''' changes the name emitted for that icon.
    ''' </summary>
    Enum DefaultIcons
        About = 1
        Add = 2
        Agenda = 3
        ArrowDown = 4
        ArrowLeft = 5
        ArrowRight = 6
        ArrowUp = 7
        Bag = 8
        Balance = 9
        Calculate = 10
        Calendar = 11
        CalendarApointments = 12
        CalendarDelete = 13
        CalendarOk = 14
        CalendarOthers = 15
        Cancel = 16
        Cart = 17
        Change = 18
        ChartBarH1 = 19
        ChartBarH2 = 20
        ChartBarV1 = 21
        ChartBarV2 = 22
        ChartBarV3 = 23
        ChartLine1 = 24
        ChartLine2 = 25
        ChartPie1 = 26
        ChartPie2 = 27
        Clock = 28
        ClockAdd = 29
        ClockDelete = 30
        ClockIn = 31
        ClockInEdit = 32
        ClockOk = 33
        ClockPending = 34
        Close = 35
        Colors1 = 36
        Colors2 = 37
        Complete = 38
        Consult = 39
        Contract = 40
        ContractConfiguration = 41
        Copy = 42
        Course = 43
        Cut = 44
        Delete = 45
        Departments = 46
        Design = 47
        Download = 48
        Estimate = 49
        EstimateHistory = 50
        EstimateNew = 51
        Excel = 52
        ExcelUpload = 53
        Favorites = 54
        FavoritesDelete = 55
        FavortiesAdd = 56
        Finances = 57
        FinancesEdit = 58
        FinancesHistory = 59
        Format = 60
        Graph = 61
        Grid = 62
        Grid2 = 63
        GridAdd = 64
        Help = 65
        Home = 66
        HRHolidayRequest = 67
        HRRequests = 68
        IdeaLightBulb = 69
        InvocieDelete = 70
        Invoice = 71
        InvoiceEdit = 72
        InvoiceNew = 73
        InvoiceSearch = 74
        Key = 75
        Landscape = 76
        Language = 77
        Lock = 78
        LockGreen = 79
        LockRed = 80
        MagicWand = 81
        Mail = 82
        MailDelete = 83
        MailOk = 84
        MailPending = 85
        MailRecieve = 86
        MinusOne = 87
        MoneyBag = 88
        NewDocument = 89
        News = 90
        [New] = 91
        Notes = 92
        NotesEdit = 93
        NotesLast = 94
        Off = 95
        Ok = 96
        [On] = 97
        Open = 98
        Paste = 99
        PDF = 100
        Photo = 101
        PinnedNote = 102
        Plan = 103
        PlusOne = 104
        Print = 105
        Printer2 = 106
        Product = 107
        ProfileData = 108
        RealEstate = 109
        Replace = 110
        Rubber = 111
        Save = 112
        Scan = 113
        Search = 114
        SearchAdd = 115
        SearchArchive = 116
        SearchDocument = 117
        SearchImport = 118
        SearchList = 119
        Send = 120
        SpanishRevenue = 121
        Start = 122
        [Stop] = 123
        Sugestion = 124
        Sums = 125
        TechnicalAsistanceFile = 126
        TechnicalAsistanceHistory = 127
        TechnicalAsistanceNew = 128
        TecnicalAsistance = 129
        Tools = 130
        Trash = 131
        Undo = 132
        Update = 133
        Upload = 134
        UserAbsenteeism = 135
        UserData = 136
        UserDelete = 137
        UserDetails = 138
        UserEdit = 139
        UserGraph = 140
        UserHR = 141
        UserNew = 142
        UserQualityControl = 143
        UserSupport = 144
        Vacation = 145
        VacationOk = 146
        Video = 147
        Visualize = 148
        Warning = 149
        Word = 150
        World = 151
        Zip = 152
    End Enum
End Class
