' Stand-in for the PowerPoint object model (Microsoft.Office.Interop.PowerPoint): charts, fills,
' lines, borders, links, actions and the other formatting objects. They hold what is set on them;
' nothing is drawn here, and a chart's data workbook is whatever is set as ChartData.Workbook.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpBorderType
        ppBorderTop = 1
        ppBorderLeft = 2
        ppBorderBottom = 3
        ppBorderRight = 4
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
        xlSeriesAxis = 3
    End Enum

    Public Enum XlRowCol
        xlRows = 1
        xlColumns = 2
    End Enum

    Public Enum XlDataLabelsType
        xlDataLabelsShowValue = 2
    End Enum

    Public Enum PpActionType
        ppActionNone = 0
        ppActionHyperlink = 7
    End Enum

    Public Enum PpUpdateOption
        ppUpdateOptionManual = 1
        ppUpdateOptionAutomatic = 2
    End Enum

    Public Enum PpMouseActivation
        ppMouseClick = 1
    End Enum

    ''' <summary>A colour by its RGB value, as the Office core one.</summary>
    Public Class ColorFormat
        Inherits Microsoft.Office.Core.ColorFormat

        Public Sub New()
        End Sub

        Friend Sub New(getter As Func(Of Integer), setter As Action(Of Integer))
            MyBase.New(getter, setter)
        End Sub
    End Class

    Public Class FillFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public ReadOnly Property BackColor As New ColorFormat
        Public ReadOnly Property GradientStops As New GradientStops
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Transparency As Single
        Public Property GradientAngle As Single

        ''' <summary>
        ''' The body is empty, so nothing changes, where PowerPoint makes the fill a uniform solid
        ''' colour.
        ''' </summary>
        Public Sub Solid()
        End Sub

        ''' <summary>
        ''' Style and Variant are ignored and nothing changes, where PowerPoint turns the fill into
        ''' a two-colour gradient.
        ''' </summary>
        Public Sub TwoColorGradient(Style As MsoGradientStyle, [Variant] As Integer)
        End Sub
    End Class

    Public Class LineFormat
        Public ReadOnly Property ForeColor As New ColorFormat
        Public ReadOnly Property BackColor As New ColorFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property DashStyle As MsoLineDashStyle = MsoLineDashStyle.msoLineSolid
        Public Property Style As MsoLineStyle = MsoLineStyle.msoLineSingle
        Public Property Transparency As Single
        Public Property Weight As Single = 1
    End Class

    ''' <summary>The borders of a table cell, by PpBorderType.</summary>
    Public Class Borders
        Private ReadOnly lines As New Dictionary(Of PpBorderType, LineFormat)

        Default Public ReadOnly Property Item(BorderType As PpBorderType) As LineFormat
            Get
                If Not lines.ContainsKey(BorderType) Then lines(BorderType) = New LineFormat
                Return lines(BorderType)
            End Get
        End Property
    End Class

    Public Class ParagraphFormat
        Public Property Alignment As PpParagraphAlignment = PpParagraphAlignment.ppAlignLeft
    End Class

    ''' <summary>The link of a shape: for a chart, a workbook's path, optionally followed by
    ''' "!" and the sheet that holds its data (else the first sheet).</summary>
    Public Class LinkFormat
        Private ReadOnly owner As Shape

        Friend Sub New(owner As Shape)
            Me.owner = owner
        End Sub

        ''' <summary>"NULL" for a shape that is not linked, as the callers test.</summary>
        Public Property SourceFullName As String = "NULL"
        Public Property AutoUpdate As PpUpdateOption = PpUpdateOption.ppUpdateOptionManual

        ''' <summary>A linked chart takes its data afresh from the source's sheet.</summary>
        Public Sub Update()
            If SourceFullName = "NULL" OrElse owner.Chart Is Nothing Then Return
            Dim parts As String() = SourceFullName.Split("!"c)
            If Not IO.File.Exists(parts(0)) Then Throw New COMException("The linked file isn't available: " & parts(0))
            Using book As New ClosedXML.Excel.XLWorkbook(parts(0))
                Dim ws = If(parts.Length > 1, book.Worksheet(parts(1)), book.Worksheet(1))
                Dim used = ws.RangeUsed()
                Dim grid As New List(Of List(Of Object))
                If used IsNot Nothing Then
                    For r As Integer = 1 To used.LastRow().RowNumber()
                        grid.Add(Enumerable.Range(1, used.LastColumn().ColumnNumber()).Select(Function(c) ws.Cell(r, c).Value).Select(Function(v) If(v.IsBlank, Nothing, If(v.IsNumber, CObj(v.GetNumber()), CObj(v.ToString())))).ToList())
                    Next
                End If
                owner.Chart.ChartData.Workbook = Nothing
                owner.Chart.ChartData.Grid = grid
            End Using
        End Sub

        ''' <summary>The shape keeps what it shows; a chart's data is its own from then on.</summary>
        Public Sub BreakLink()
            SourceFullName = "NULL"
            If owner.Chart IsNot Nothing Then owner.Chart.ChartData.IsLinked = False
        End Sub
    End Class

    Public Class Hyperlink
        Public Property Address As String = ""
    End Class

    Public Class ActionSetting
        Public Property Action As PpActionType = PpActionType.ppActionNone
        Public ReadOnly Property Hyperlink As New Hyperlink
    End Class

    Public Class PictureFormat
        Public Property CropLeft As Single
        Public Property CropRight As Single
        Public Property CropTop As Single
        Public Property CropBottom As Single
    End Class

    Public Class CustomLayout
        Public Property Name As String = ""
    End Class

    Public Class CustomLayouts
        Private ReadOnly list As New List(Of CustomLayout)

        Public Function Add(Index As Integer) As CustomLayout
            Dim layout As New CustomLayout
            list.Insert(Math.Max(0, Math.Min(Index - 1, list.Count)), layout)
            Return layout
        End Function
    End Class

    ''' <summary>Some shapes, as Paste hands them back.</summary>
    Public Class ShapeRange
        Inherits StandInCollection(Of Shape)

        Friend Sub New(shapes As IEnumerable(Of Shape))
            MyBase.New(shapes.ToList())
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                Return ItemAt(List, CInt(Index))
            End Get
        End Property
    End Class

    ''' <summary>The data of a chart. Activate opens it as a workbook of a new Excel stand-in
    ''' (sheet 1 holds the data, from A1); the file format keeps that sheet's cells.</summary>
    Public Class ChartData
        Friend Grid As New List(Of List(Of Object))
        Public Property IsLinked As Boolean
        Public Property Workbook As Object

        ''' <summary>Closing the workbook keeps its data in the chart.</summary>
        Public Sub Activate()
            If Workbook IsNot Nothing Then Return
            Dim book = New Microsoft.Office.Interop.Excel.Application().Workbooks.Add()
            Workbook = book
            book.Closing = Sub()
                               Grid = ReadGrid()
                               Workbook = Nothing
                           End Sub
            Dim ws As Object = Workbook.Worksheets(1)
            For r As Integer = 0 To Grid.Count - 1
                For c As Integer = 0 To Grid(r).Count - 1
                    If Grid(r)(c) IsNot Nothing Then ws.Cells(r + 1, c + 1).Value2 = Grid(r)(c)
                Next
            Next
        End Sub

        ''' <summary>The cells of sheet 1 from A1 to the end of its used range.</summary>
        Friend Function ReadGrid() As List(Of List(Of Object))
            If Workbook Is Nothing Then Return Grid
            Dim ws As Object = Workbook.Worksheets(1)
            Dim used As Object = ws.UsedRange
            Dim result As New List(Of List(Of Object))
            For r As Integer = 1 To CInt(used.Row) + CInt(used.Rows.Count) - 1
                Dim row As New List(Of Object)
                For c As Integer = 1 To CInt(used.Column) + CInt(used.Columns.Count) - 1
                    row.Add(ws.Cells(r, c).Value2)
                Next
                result.Add(row)
            Next
            Return result
        End Function
    End Class

    Public Class ChartFont
        Public Property Name As Object
        Public Property Size As Object
        Public Property Bold As Object
        Public Property Italic As Object
        Public Property Underline As Object
        Public Property Strikethrough As Object
        Public Property Subscript As Object
        Public Property Superscript As Object
        Public Property Shadow As Object
        Public Property Color As Object
    End Class

    Public Class ChartCharacters
        Public ReadOnly Property Font As New ChartFont
    End Class

    Public Class ChartTitle
        Public Property Caption As String = ""
        Public Property Text As String = ""

        ''' <summary>
        ''' Start and Length are ignored and each call returns a fresh ChartCharacters. Font
        ''' settings made through it are therefore lost, unlike PowerPoint, which applies them to
        ''' those characters of the title.
        ''' </summary>
        Public ReadOnly Property Characters(Optional Start As Integer = -1, Optional Length As Integer = -1) As ChartCharacters
            Get
                Return New ChartCharacters
            End Get
        End Property
    End Class

    Public Class AxisTitle
        Public Property Caption As String = ""
        Public Property Text As String = ""
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public ReadOnly Property AxisTitle As New AxisTitle
        Public Property MaximumScale As Double
        Public Property MinimumScale As Double
    End Class

    Public Class ChartArea
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class PlotArea
        Public Property Left As Double
        Public Property Top As Double
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class Interior
        Public Property Color As Object
        Public Property InvertIfNegative As Object
    End Class

    Public Class DataLabel
        Public Property Caption As String = ""

        ''' <summary>
        ''' The body is empty, so the label stays and the point's HasDataLabel is unchanged, where
        ''' PowerPoint removes the data label.
        ''' </summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class Point
        Public Property HasDataLabel As Boolean
        Public ReadOnly Property DataLabel As New DataLabel
        Public Property IsTotal As Boolean
        Public ReadOnly Property Interior As New Interior

        ''' <summary>
        ''' Type is ignored; only HasDataLabel is set. In PowerPoint, Type chooses what the labels
        ''' show.
        ''' </summary>
        Public Sub ApplyDataLabels(Optional Type As XlDataLabelsType = XlDataLabelsType.xlDataLabelsShowValue)
            HasDataLabel = True
        End Sub
    End Class

    ''' <summary>The points of a series (Count as set through Values).</summary>
    Public Class Points
        Inherits StandInCollection(Of Point)

        Default Public ReadOnly Property Item(Index As Integer) As Point
            Get
                Return ItemAt(List, Index)
            End Get
        End Property
    End Class

    ''' <summary>A series of a chart; Formula is its =SERIES(name,x,y,n) text.</summary>
    Public Class Series
        Friend Owner As Chart
        Public Property Name As String = ""
        Public Property Formula As String = ""
        Public Property Values As Object
        Public Property XValues As Object
        Public Property BubbleSizes As Object
        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary
        Public Property IsFiltered As Boolean
        Public ReadOnly Property Points As New Points

        Public Sub Delete()
            Owner?.SeriesList.Remove(Me)
        End Sub
    End Class

    ''' <summary>The series of a chart, by 1-based index.</summary>
    Public Class SeriesCollection
        Inherits StandInCollection(Of Series)
        Private ReadOnly chart As Chart

        Friend Sub New(chart As Chart)
            MyBase.New(chart.SeriesList)
            Me.chart = chart
        End Sub

        ''' <summary>
        ''' Index goes through CInt, so only a number works here and a series name fails the
        ''' conversion, while PowerPoint also accepts a series name.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As Series
            Get
                Return ItemAt(chart.SeriesList, CInt(Index))
            End Get
        End Property

        Public Function NewSeries() As Series
            Dim s As New Series With {.Owner = chart}
            chart.SeriesList.Add(s)
            Return s
        End Function
    End Class

    Public Class FullSeriesCollection
        Inherits SeriesCollection

        Friend Sub New(chart As Chart)
            MyBase.New(chart)
        End Sub
    End Class

    Public Class ChartCategory
        Public Property Name As String = ""
        Public Property IsFiltered As Boolean
    End Class

    Public Class CategoryCollection
        Inherits StandInCollection(Of ChartCategory)

        Default Public ReadOnly Property Item(Index As Integer) As ChartCategory
            Get
                Return ItemAt(List, Index)
            End Get
        End Property
    End Class

    Public Class ChartGroup
        Public Property AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary
        Private ReadOnly categories As New CategoryCollection

        Public Function FullCategoryCollection(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return categories
            Return categories(CInt(Index))
        End Function
    End Class

    Public Class ChartGroups
        Inherits StandInCollection(Of ChartGroup)

        Default Public ReadOnly Property Item(Index As Object) As ChartGroup
            Get
                Return ItemAt(List, CInt(Index))
            End Get
        End Property
    End Class

    ''' <summary>A chart: its series, groups, axes, title and data; nothing is drawn.</summary>
    Public Class Chart
        Friend ReadOnly SeriesList As New List(Of Series)
        Private ReadOnly groups As New ChartGroups
        Private ReadOnly axesByKey As New Dictionary(Of Integer, Axis)

        Public Sub New()
            groups.List.Add(New ChartGroup)
        End Sub

        Public Property ChartType As XlChartType = XlChartType.xlColumnClustered
        Public Property HasTitle As Boolean
        Public Property PlotBy As XlRowCol = XlRowCol.xlColumns
        Public Property HasPivotFields As Boolean
        Public ReadOnly Property ChartTitle As New ChartTitle
        Public ReadOnly Property ChartArea As New ChartArea
        Public ReadOnly Property PlotArea As New PlotArea
        Public ReadOnly Property ChartData As New ChartData

        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            Dim c As New SeriesCollection(Me)
            If Index Is Nothing Then Return c
            Return c(Index)
        End Function

        Public Function FullSeriesCollection(Optional Index As Object = Nothing) As Object
            Dim c As New FullSeriesCollection(Me)
            If Index Is Nothing Then Return c
            Return c(Index)
        End Function

        Public Function ChartGroups(Optional Index As Object = Nothing) As Object
            If Index Is Nothing Then Return groups
            Return groups(Index)
        End Function

        ''' <summary>
        ''' An axis is created on the first request for any type and group pair, where PowerPoint
        ''' raises an error for an axis the chart does not have. With no Type given, this returns
        ''' the primary value axis rather than the Axes collection PowerPoint returns.
        ''' </summary>
        Public Function Axes(Optional Type As XlAxisType = XlAxisType.xlValue, Optional AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Axis
            Dim key As Integer = CInt(Type) * 10 + CInt(AxisGroup)
            If Not axesByKey.ContainsKey(key) Then axesByKey(key) = New Axis
            Return axesByKey(key)
        End Function

        ''' <summary>No chart templates here: a template file that is missing is an error.</summary>
        Public Sub ApplyChartTemplate(FileName As String)
            ' Only the file's existence is checked; an existing template changes nothing, unlike
            ' PowerPoint, which applies its formatting to the chart.
            If Not IO.File.Exists(FileName) Then Throw New COMException("Chart template not found: " & FileName)
        End Sub
    End Class

End Namespace
