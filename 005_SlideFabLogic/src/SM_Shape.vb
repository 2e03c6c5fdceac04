' SM_Shape wraps one PowerPoint shape and loads its export settings from tags stored on that
' shape. The constructor reads each tag with PowerpointFunctions.ReadTag. It parses enum names,
' turns text into booleans by comparing strings, and uses defaults when a tag is blank. Chart
' options are kept in two-element arrays, with index 0 for the primary setting and index 1 for the
' secondary. Two shared helpers say which export modes take resizing and which take scaling. Slide
' and Shape are excluded from XML serialization, so a deserialized instance has neither until they
' are assigned again.
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop
Imports GarveVio
Imports GarveVio.AltaVel

<Serializable()>
 Partial Public Class SM_Shape

    ''' <summary>
    ''' Common start of every tag name from here through TAG_AdjustWaterfallScale.
    ''' </summary>
    Public Const TAG_Prefix As String = "SLIDEFAB_"
    Public Const TAG_ResizeMode As String = "SLIDEFAB_RESIZEMODE"
    Public Const TAG_ExportMode As String = "SLIDEFAB_EXPORTMODE"
    Public Const TAG_HorizontalAlignment As String = "SLIDEFAB_HORIZONTALALIGNMENT"
    Public Const TAG_VerticalAlignment As String = "SLIDEFAB_VERTICALALIGNMENT"
    Public Const TAG_ShapeSource As String = "SLIDEFAB_SHAPESOURCE"
    Public Const TAG_ShapeCondition As String = "SLIDEFAB_SHAPECONDITION"
    Public Const TAG_ShapeConditionMetActionDelete As String = "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE"
    Public Const TAG_IgnoreTableHeader As String = "SLIDEFAB_IGNORETABLEHEADER"
    Public Const TAG_BreakLink As String = "SLIDEFAB_BREAKLINK"
    Public Const TAG_EnableScaling As String = "SLIDEFAB_ENABLESCALING"
    Public Const TAG_ScaleX As String = "SLIDEFAB_SCALEX"
    Public Const TAG_ScaleY As String = "SLIDEFAB_SCALEY"
    Public Const TAG_ScaleXAnchor As String = "SLIDEFAB_SCALEX_ANCHOR"
    Public Const TAG_ScaleYAnchor As String = "SLIDEFAB_SCALEY_ANCHOR"
    Public Const TAG_RemoveEmptyTableRows As String = "SLIDEFAB_REMOVEEMPTYTABLEROWS"
    Public Const TAG_RemoveEmptyTableColumns As String = "SLIDEFAB_REMOVEEMPTYTABLECOLUMNS"
    Public Const TAG_RemoveEmptyChartColumnsPrimary As String = "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSPRIMARY"
    Public Const TAG_RemoveEmptyChartRowsPrimary As String = "SLIDEFAB_REMOVEEMPTYCHARTROWSPRIMARY"
    Public Const TAG_SortChartSeriesRowsPrimary As String = "SLIDEFAB_SORTCHARTSERIESROWSPRIMARY"
    Public Const TAG_SortChartSeriesColumnsPrimary As String = "SLIDEFAB_SORTCHARTSERIESCOLUMNSPRIMARY"
    Public Const TAG_RemoveEmptyChartColumnsSecondary As String = "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSSECONDARY"
    Public Const TAG_RemoveEmptyChartRowsSecondary As String = "SLIDEFAB_REMOVEEMPTYCHARTROWSSECONDARY"
    Public Const TAG_SortChartSeriesRowsSecondary As String = "SLIDEFAB_SORTCHARTSERIESROWSSECONDARY"
    Public Const TAG_SortChartSeriesColumnsSecondary As String = "SLIDEFAB_SORTCHARTSERIESCOLUMNSSECONDARY"
    Public Const TAG_OriginalPlaceholderType As String = "SLIDEFAB_ORIGINALPLACEHOLDERTYPE"
    ''' <summary>
    ''' These four names shorten DIRECTION to DIR. The constructor reads their values as integers,
    ''' not as enum names.
    ''' </summary>
    Public Const TAG_SortChartSeriesRowsDirectionPrimary As String = "SLIDEFAB_SORTCHARTSERIESROWSDIRPRIMARY"
    Public Const TAG_SortChartSeriesColumnsDirectionPrimary As String = "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRPRIMARY"
    Public Const TAG_SortChartSeriesRowsDirectionSecondary As String = "SLIDEFAB_SORTCHARTSERIESROWSDIRSECONDARY"
    Public Const TAG_SortChartSeriesColumnsDirectionSecondary As String = "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRSECONDARY"
    Public Const TAG_AdjustWaterfallScale As String = "SLIDEFAB_ADJUSTWATERFALLSCALE"

    ''' <summary>
    ''' "SLIDEFABPP_" does not begin with "SLIDEFAB_", because the letter after SLIDEFAB differs. A
    ''' prefix test on TAG_Prefix will therefore not match the post-processing tags below.
    ''' </summary>
    Public Const TAG_Prefix_PP As String = "SLIDEFABPP_"
    Public Const TAG_ValueAxisMaximumScale As String = "SLIDEFABPP_VALUEMAXSCALE"
    Public Const TAG_ValueAxisMinimumScale As String = "SLIDEFABPP_VALUEMINSCALE"
    Public Const TAG_PostProcessingForShape As String = "SLIDEFABPP_PPFORSHAPE"

    ''' <summary>
    ''' Backing field for the Shape property. The constructor writes it first, so the later reads
    ''' through Shape see the same object as sh.
    ''' </summary>
    Private _shape As PowerPoint.Shape

    Public Property Name As String
    Public Property ID As Integer
    Public Property SourceAddress As String
    Public Property ConditionAddress As String
    Public Property ConditionMetActionDelete As Boolean
    Public Property IgnoreTableHeader As Boolean
    Public Property IfTableRemoveEmptyRows As Boolean
    Public Property IfTableRemoveEmptyColumns As Boolean
    Public Property BreakLink As Boolean
    Public Property EnableScaling As Boolean
    Public Property ScaleXAddress As String
    Public Property ScaleYAddress As String

    Public Property ScaleXAnchor As SM_ScaleXAnchor
    Public Property ScaleYAnchor As SM_ScaleYAnchor
    ''' <summary>
    ''' Each of these six arrays gets exactly two elements in the constructor: index 0 holds the
    ''' primary setting and index 1 the secondary.
    ''' </summary>
    Public Property SortChartSeriesRows As String()
    Public Property SortChartSeriesColumns As String()
    Public Property IfChartRemoveEmptyRows As Boolean()
    Public Property IfChartRemoveEmptyColumns As Boolean()
    Public Property SortChartSeriesRowsDirection As Excel.XlSortOrder()
    Public Property SortChartSeriesColumnsDirection As Excel.XlSortOrder()

    ''' <summary>
    ''' These initializers run before the constructor body. If construction fails before a property
    ''' is assigned, that property keeps the value given here. ScaleXAnchor and ScaleYAnchor have no
    ''' initializer, so they stay at their enum's zero value in that case.
    ''' </summary>
    Public Property ResizeMode As SM_ResizeMode = SM_ResizeMode.ScaleToFit
    Public Property ExportMode As SM_ExportMode = SM_ExportMode.NotSet
    Public Property HorizontalAlignment As SM_HorizontalAlignment = SM_HorizontalAlignment.Left
    Public Property VerticalAlignment As SM_VerticalAlignment = SM_VerticalAlignment.Top

    ''' <summary>
    ''' Every step sits inside one Try. An exception from any step skips all later assignments,
    ''' including Slide, and is never passed to the caller; it is only logged, and only when a
    ''' logger is supplied.
    ''' </summary>
    Public Sub New(ByRef sh As PowerPoint.Shape, smsl As SM_Slide, Optional ByVal log As HSLogger = Nothing)
        Try
            _shape = sh
            Name = sh.Name
            ID = sh.Id
            ' A tag that is empty or only whitespace falls back to the default. Enum.Parse accepts
            ' a member name or a number, so "ScaleToFit" gives SM_ResizeMode.ScaleToFit; an
            ' unknown name throws and ends construction at this point.
            Dim v As String = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ResizeMode)
            If v.Trim().Length > 0 Then
                ResizeMode = CType(System.Enum.Parse(GetType(SM_ResizeMode), v), SM_ResizeMode)
            Else
                ' The resize and export defaults are worked out from the shape itself, while the
                ' alignment defaults below take no argument.
                ResizeMode = GetDefaultResizeMode(sh)
            End If

            v = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ExportMode)
            If v.Trim().Length > 0 Then
                ExportMode = CType(System.Enum.Parse(GetType(SM_ExportMode), v), SM_ExportMode)
            Else
                ExportMode = GetDefaultExportMode(sh)
            End If

            v = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_HorizontalAlignment)
            If v.Trim().Length > 0 Then
                HorizontalAlignment = CType(System.Enum.Parse(GetType(SM_HorizontalAlignment), v), SM_HorizontalAlignment)
            Else
                HorizontalAlignment = GetDefaultHorizontalAlignment()
            End If

            v = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_VerticalAlignment)
            If v.Trim().Length > 0 Then
                VerticalAlignment = CType(System.Enum.Parse(GetType(SM_VerticalAlignment), v), SM_VerticalAlignment)
            Else
                VerticalAlignment = GetDefaultVerticalAlignment()
            End If

            SourceAddress = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ShapeSource)
            ConditionAddress = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ShapeCondition)

            ' Only a tag whose text equals True.ToString, "True", gives True here. An empty or
            ' missing tag gives False.
            IgnoreTableHeader = (True.ToString = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_IgnoreTableHeader))
            IfTableRemoveEmptyRows = (True.ToString = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_RemoveEmptyTableRows))
            IfTableRemoveEmptyColumns = (True.ToString = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_RemoveEmptyTableColumns))
            ' The test here is the reverse of the one above: any text other than "False",
            ' including an empty tag, gives True. Delete-on-condition and break-link are therefore
            ' on unless a tag explicitly turns them off.
            ConditionMetActionDelete = (False.ToString <> PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ShapeConditionMetActionDelete))
            BreakLink = (False.ToString <> PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_BreakLink))

            EnableScaling = (True.ToString = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_EnableScaling))
            ' The scale addresses are kept as raw tag text, just like the source and condition
            ' addresses.
            ScaleXAddress = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ScaleX)
            ScaleYAddress = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ScaleY)

            v = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ScaleXAnchor)
            If v.Trim().Length > 0 Then
                ScaleXAnchor = CType(System.Enum.Parse(GetType(SM_ScaleXAnchor), v), SM_ScaleXAnchor)
            Else
                ' A missing anchor tag means None, not an error.
                ScaleXAnchor = SM_ScaleXAnchor.None
            End If

            v = PowerpointFunctions.ReadTag(sh, SM_Shape.TAG_ScaleYAnchor)
            If v.Trim().Length > 0 Then
                ScaleYAnchor = CType(System.Enum.Parse(GetType(SM_ScaleYAnchor), v), SM_ScaleYAnchor)
            Else
                ScaleYAnchor = SM_ScaleYAnchor.None
            End If

            Dim barr As Boolean()
            ' Reads go through the Shape property instead of sh. It returns _shape, which was set
            ' to sh at the start of the constructor, so both refer to the same object.
            barr = {CBool(True.ToString = PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_RemoveEmptyChartRowsPrimary)), CBool(True.ToString = PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_RemoveEmptyChartRowsSecondary))}
            IfChartRemoveEmptyRows = barr
            barr = {CBool(True.ToString = PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_RemoveEmptyChartColumnsPrimary)), CBool(True.ToString = PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_RemoveEmptyChartColumnsSecondary))}
            IfChartRemoveEmptyColumns = barr
            Dim s As String()
            ' The sort settings keep the raw tag text without parsing it. An empty tag leaves an
            ' empty string in that slot.
            s = {CStr(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesRowsPrimary)), CStr(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesRowsSecondary))}
            SortChartSeriesRows = s
            s = {CStr(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesColumnsPrimary)), CStr(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesColumnsSecondary))}
            SortChartSeriesColumns = s

            ' Both directions start as ascending. Each slot is overwritten only when its tag
            ' converts to an integer; for example, a tag of "2" stores 2, which is xlDescending in
            ' Excel's XlSortOrder. An empty or non-numeric tag makes CInt throw, and the inner Try
            ' keeps ascending for that slot without aborting the rest.
            Dim sort1 = {Excel.XlSortOrder.xlAscending, Excel.XlSortOrder.xlAscending}
            ' The property holds the same array as sort1, so the indexed writes below change the
            ' stored array in place.
            SortChartSeriesRowsDirection = sort1
            Try
                SortChartSeriesRowsDirection(0) = CInt(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesRowsDirectionPrimary))
            Catch ex As Exception
            End Try
            Try
                SortChartSeriesRowsDirection(1) = CInt(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesRowsDirectionSecondary))
            Catch ex As Exception
            End Try

            ' The column directions follow the same rule: each slot defaults to ascending and is
            ' replaced by its tag only when the tag is numeric.
            Dim sort2 = {Excel.XlSortOrder.xlAscending, Excel.XlSortOrder.xlAscending}
            SortChartSeriesColumnsDirection = sort2
            Try
                SortChartSeriesColumnsDirection(0) = CInt(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesColumnsDirectionPrimary))
            Catch ex As Exception
            End Try
            Try
                SortChartSeriesColumnsDirection(1) = CInt(PowerpointFunctions.ReadTag(Shape, SM_Shape.TAG_SortChartSeriesColumnsDirectionSecondary))
            Catch ex As Exception
            End Try

            ' Slide is set last, so it stays Nothing if any earlier step threw.
            Slide = smsl
        Catch ex As Exception
            If Not IsNothing(log) Then
                ' Only this one exception is recorded. The failures caught by the inner direction
                ' Try blocks are dropped without logging.
                log.Log(New LogEntry(LoggingEventType.Exception, (New JSONLogEntryException("Initializing SM_Shape object failed", ex)).Serialize(), ex))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True for Filename, Picture, Shape and ExcelChart. Text is left out here but accepted by
    ''' ScalingApplicable, and ExcelChart is the other way round. NotSet gives False from both.
    ''' </summary>
    Public Shared Function ResizeModeApplicable(ByVal r As SM_ExportMode) As Boolean
        Return (r = SM_ExportMode.Filename OrElse r = SM_ExportMode.Picture OrElse r = SM_ExportMode.Shape OrElse r = SM_ExportMode.ExcelChart)
    End Function

    Public Shared Function ScalingApplicable(ByVal r As SM_ExportMode) As Boolean
        Return (r = SM_ExportMode.Filename OrElse r = SM_ExportMode.Picture OrElse r = SM_ExportMode.Shape OrElse r = SM_ExportMode.Text)
    End Function

    ''' <summary>
    ''' Not written by XmlSerializer, so after deserialization the owning slide must be reattached.
    ''' </summary>
    <XmlIgnore()>
    Public Property Slide As SM_Slide

    <XmlIgnore()>
    Public Property Shape As PowerPoint.Shape
        Get
            Return _shape
        End Get
        Set(ByVal value As PowerPoint.Shape)
            _shape = value
        End Set
    End Property

End Class
