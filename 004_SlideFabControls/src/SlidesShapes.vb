' A WPF user control that shows and edits the settings a presentation keeps as SLIDEFAB_ tags on
' the selected PowerPoint shape and slide. Assigning ActiveShapes or ActiveSlides reads each tag
' into a bindable property, using defaults for missing tags. In Excel chart mode it also fills the
' series and category sort lists from the chart that the source address resolves to in the
' workbook returned by WBCallBack. User input flows back the other way: each click, selection and
' address handler writes one tag to ActiveShape or ActiveSlide. Read-only visibility properties
' are derived from the loaded flags and the export mode, and the setters raise PropertyChanged for
' them so the view re-reads them. The eight reference edits get their host, callbacks and
' PowerPoint application from this control's setters.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports GarveVio
Imports RenleDex
Imports Core = Microsoft.Office.Interop
Imports SlideFabLogic

Public Class SlidesShapes : Inherits UserControlLocalizable : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shadows hides any same-named event of UserControlLocalizable. Every RaiseEvent in both
    ''' partial parts goes to this event, and because DataContext is the control itself, bindings
    ''' subscribe to it through INotifyPropertyChanged.
    ''' </summary>
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Forwards GotFocus from the eight reference edits with the focused edit as sender, so a
    ''' listener can tell which edit became active.
    ''' </summary>
    Public Event ReferenceEditGotFocus As EventHandler

    ''' <summary>
    ''' Assigned only in the constructor. The same object is also handed to Notifications there.
    ''' </summary>
    Public Property LicenseValidation As LicenseValidation

    ''' <summary>
    ''' Backing fields for the three callback properties. Their setters also push the value into
    ''' each reference edit, so a field holds only what the getter returns.
    ''' </summary>
    Private _ExcelSelectionInsert As Action(Of RenleDex.ReferenceEdit)
    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
    Private _AutoCompleteSuggestionSetCallback As RenleDex.ReferenceEdit.GetAutoCompleteSuggestionSetDelegate

    ''' <summary>
    ''' Hands the same delegate to all eight reference edits before storing it. The getter returns
    ''' the stored delegate, so a callback later set directly on one edit is not seen here.
    ''' </summary>
    Public Property ExcelSelectionInsert As Action(Of RenleDex.ReferenceEdit)
        Set(value As Action(Of RenleDex.ReferenceEdit))
            ShapeSource.ExcelSelectionInsertCallback = value
            ShapeCondition.ExcelSelectionInsertCallback = value
            SlideLoopCount.ExcelSelectionInsertCallback = value
            SlideLoopIterator.ExcelSelectionInsertCallback = value
            SlideCondition.ExcelSelectionInsertCallback = value
            SlideNotes.ExcelSelectionInsertCallback = value
            ScaleX.ExcelSelectionInsertCallback = value
            ScaleY.ExcelSelectionInsertCallback = value
            _ExcelSelectionInsert = value
        End Set
        Get
            Return _ExcelSelectionInsert
        End Get
    End Property

    ''' <summary>
    ''' InitializeComponent must run before anything else here, because the named edits and
    ''' Notifications it creates are used on the following lines. DataContext = Me makes every XAML
    ''' binding resolve against this control's own properties.
    ''' </summary>
    Public Sub New(locale As String, ByRef licenseValidation As LicenseValidation)
        MyBase.New(locale)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DataContext = Me
        Me.LicenseValidation = licenseValidation
        ' These are the starting values before any shape is chosen. The resize mode starts at 4;
        ' the no-selection branch of ActiveShapes later sets 0.
        ActiveShapeResizeMode = 4
        ActiveShapeChartType = 0
        ActiveShapeExportMode = 0
        ActiveShapeScaleXAnchor = 0
        ActiveShapeScaleYAnchor = 0
        ActiveShapeHorizontalAlignment = 0
        ActiveShapeVerticalAlignment = 0
        ' The four lists must exist before the first ActiveShapes assignment, because that setter
        ' calls Clear on them unconditionally.
        ChartRangeSortSeriesColumnsCollectionPrimary = New ObservableCollection(Of String)
        ChartRangeSortSeriesRowsCollectionPrimary = New ObservableCollection(Of String)
        ChartRangeSortSeriesColumnsCollectionSecondary = New ObservableCollection(Of String)
        ChartRangeSortSeriesRowsCollectionSecondary = New ObservableCollection(Of String)
        ' Later locale changes reach Notifications through the shadowing Locale property below.
        Notifications.Locale = locale
        Notifications.LicenseValidation = licenseValidation
        ' These are the same eight edits that GetReferenceEdits returns and that the callback and
        ' PPT setters update.
        ShapeSource.Host = Me
        ShapeCondition.Host = Me
        SlideLoopCount.Host = Me
        SlideLoopIterator.Host = Me
        SlideCondition.Host = Me
        SlideNotes.Host = Me
        ScaleX.Host = Me
        ScaleY.Host = Me

        ' Focus from every edit is funnelled into the single ReferenceEditGotFocus event.
        AddHandler ShapeSource.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler ShapeCondition.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler SlideLoopCount.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler SlideLoopIterator.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler SlideCondition.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler SlideNotes.GotFocus, AddressOf ReferenceEditGotFocusAction
        ' Only ShapeSource has a validity-changed handler. When its check result changes, the
        ' whole shape state is reloaded, because the source address decides which chart lists and
        ' chart visibilities apply.
        AddHandler ShapeSource.RangeValidityChanged, AddressOf ShapeSource_RangeValidityChanged
        ' The edit is given CustomRangeValidity_ShapeSource as its extra check. That function
        ' reads the current export mode, so the same address can pass in one mode and fail in
        ' another.
        ShapeSource.CustomRangeValidityCheckSet = AddressOf CustomRangeValidity_ShapeSource
        AddHandler ScaleX.GotFocus, AddressOf ReferenceEditGotFocusAction
        AddHandler ScaleY.GotFocus, AddressOf ReferenceEditGotFocusAction
    End Sub

    ''' <summary>
    ''' Reassigning the same range runs the whole ActiveShapes setter again. Tags are re-read, cha
    ''' is looked up again in the current workbook, and the series and category lists are rebuilt.
    ''' </summary>
    Private Sub ShapeSource_RangeValidityChanged(sender As Object, e As EventArgs)
        ActiveShapes = ActiveShapes
    End Sub

    ''' <summary>
    ''' Shadows the base Locale so that a change also reaches Notifications. Setting Locale through
    ''' a reference typed as the base class calls the base member and skips this forward.
    ''' </summary>
    Public Shadows Property Locale As String
        Get
            Return MyBase.Locale
        End Get
        Set(value As String)
            MyBase.Locale = value
            Notifications.Locale = value
        End Set
    End Property

    Private Sub ReferenceEditGotFocusAction(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ReferenceEditGotFocus(sender, e)
    End Sub

    ''' <summary>
    ''' Each read invokes WBCallBack again, so the workbook is looked up fresh every time. With no
    ''' callback set it returns Nothing, which ChartHandlingVisibilitySecondary tests for.
    ''' </summary>
    Public ReadOnly Property WB As Core.Excel.Workbook
        Get
            If Not IsNothing(WBCallBack) Then
                Return WBCallBack.Invoke
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stores the delegate and copies it into all eight edits, so they resolve the same workbook
    ''' this control does.
    ''' </summary>
    Public Property WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(value As ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
            ShapeSource.WBCallBack = value
            ShapeCondition.WBCallBack = value
            SlideLoopCount.WBCallBack = value
            SlideLoopIterator.WBCallBack = value
            SlideCondition.WBCallBack = value
            SlideNotes.WBCallBack = value
            ScaleX.WBCallBack = value
            ScaleY.WBCallBack = value
        End Set
    End Property

    ''' <summary>
    ''' Same fan-out as WBCallBack, for the autocomplete suggestion source of every edit.
    ''' </summary>
    Public Property AutoCompleteSuggestionSetCallback As RenleDex.ReferenceEdit.GetAutoCompleteSuggestionSetDelegate
        Get
            Return _AutoCompleteSuggestionSetCallback
        End Get
        Set(value As RenleDex.ReferenceEdit.GetAutoCompleteSuggestionSetDelegate)
            _AutoCompleteSuggestionSetCallback = value
            ShapeSource.AutoCompleteSuggestionSetCallback = value
            ShapeCondition.AutoCompleteSuggestionSetCallback = value
            SlideLoopCount.AutoCompleteSuggestionSetCallback = value
            SlideLoopIterator.AutoCompleteSuggestionSetCallback = value
            SlideCondition.AutoCompleteSuggestionSetCallback = value
            SlideNotes.AutoCompleteSuggestionSetCallback = value
            ScaleX.AutoCompleteSuggestionSetCallback = value
            ScaleY.AutoCompleteSuggestionSetCallback = value
        End Set
    End Property

    ''' <summary>
    ''' Same fan-out for the PowerPoint application. The backing field _PPT is declared below with
    ''' the other private state.
    ''' </summary>
    Public Property PPT As Core.PowerPoint.Application
        Get
            Return _PPT
        End Get
        Set(value As Core.PowerPoint.Application)
            _PPT = value
            ShapeSource.PPT = value
            ShapeCondition.PPT = value
            SlideLoopCount.PPT = value
            SlideLoopIterator.PPT = value
            SlideCondition.PPT = value
            SlideNotes.PPT = value
            ScaleX.PPT = value
            ScaleY.PPT = value
        End Set
    End Property

    ''' <summary>
    ''' The single selected slide, or Nothing when ActiveSlides holds zero or several slides. All
    ''' slide tag handlers write to it.
    ''' </summary>
    Private ActiveSlide As Core.PowerPoint.Slide
    ''' <summary>
    ''' Chart found for the shape source in Excel chart mode, otherwise Nothing; the chart visibility
    ''' properties read it.
    ''' </summary>
    Private cha As Core.Excel.Chart
    Private _PPT As Core.PowerPoint.Application
    ''' <summary>
    ''' Both flags come from the primary axes of cha while ActiveShapes loads. A category axis whose
    ''' ScaleType can be read sets chartHasCategoryLikeValueAxis; one whose ScaleType throws sets
    ''' chartHasCategoryAxis. Both are reset to False on every selection change, and only the chart
    ''' handling visibility properties read them.
    ''' </summary>
    Private chartHasCategoryLikeValueAxis As Boolean
    Private chartHasCategoryAxis As Boolean

    ''' <summary>
    ''' Registered without metadata, so the value is False until ActiveShapes changes it. The CLR
    ''' setter raises its own name, the derived IsShapeControlsEnabledAndNotLinked, and then
    ''' ShapeControlsEnabled or ShapeControlsDisabled depending on the value. Calling SetValue
    ''' directly raises none of these.
    ''' </summary>
    Public Shared ReadOnly _ShapeControlsEnabled As DependencyProperty = DependencyProperty.Register("IsShapeControlsEnabled", GetType(Boolean), GetType(SlidesShapes))
    Public Property IsShapeControlsEnabled As Boolean
        Get
            Return GetValue(_ShapeControlsEnabled)
        End Get
        Set(value As Boolean)
            SetValue(_ShapeControlsEnabled, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsShapeControlsEnabled"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsShapeControlsEnabledAndNotLinked"))
            If value Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeControlsEnabled"))
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeControlsDisabled"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the dependency property directly and combines it with the linked-element flag. For
    ''' example, controls enabled on a linked element gives False. It is raised again at the end of
    ''' a shape load because the linked flag changes there.
    ''' </summary>
    Public ReadOnly Property IsShapeControlsEnabledAndNotLinked As Boolean
        Get
            Return GetValue(_ShapeControlsEnabled) AndAlso Not ExportModeLinkedElementVisibility
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as IsShapeControlsEnabled for the slide group, without a derived not-linked
    ''' property.
    ''' </summary>
    Public Shared ReadOnly _SlideControlsEnabled As DependencyProperty = DependencyProperty.Register("IsSlideControlsEnabled", GetType(Boolean), GetType(SlidesShapes))
    Public Property IsSlideControlsEnabled As Boolean
        Get
            Return GetValue(_SlideControlsEnabled)
        End Get
        Set(value As Boolean)
            SetValue(_SlideControlsEnabled, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSlideControlsEnabled"))
            If value Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideControlsEnabled"))
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideControlsDisabled"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The single selected shape, or Nothing for no selection or several shapes. Every shape tag
    ''' handler writes to it, and the waterfall and link-warning visibilities read it.
    ''' </summary>
    Private ActiveShape As Core.PowerPoint.Shape
    ''' <summary>
    ''' Holds the range as given even when it contains several shapes; ActiveShape is set only for a
    ''' single shape.
    ''' </summary>
    Private _ActiveShapes As Core.PowerPoint.ShapeRange

    ''' <summary>
    ''' With exactly one shape, that shape becomes ActiveShape and every SLIDEFAB_ tag is read into
    ''' its property. Any other input, including Nothing and a range of several shapes, takes the
    ''' else branch, which resets the panel to neutral values. ShapeRange indexes start at 1, so
    ''' value(1) is the only shape.
    ''' </summary>
    Public Property ActiveShapes As Core.PowerPoint.ShapeRange
        Get
            Return _ActiveShapes
        End Get
        Set(value As Core.PowerPoint.ShapeRange)
            _ActiveShapes = value
            ' Sort state from the previous selection is cleared first. The lists are emptied in
            ' place, so the instances created in the constructor stay the ones the combo boxes are
            ' bound to. The previous shape is let go first, so the sort combo boxes that this empties
            ' write no empty sort tag to it.
            ActiveShape = Nothing
            chartHasCategoryAxis = False
            chartHasCategoryLikeValueAxis = False
            ChartRangeSortSeriesColumnsPrimary = Nothing
            ChartRangeSortSeriesRowsPrimary = Nothing
            ChartRangeSortSeriesColumnsCollectionPrimary.Clear
            ChartRangeSortSeriesRowsCollectionPrimary.Clear
            ChartRangeSortSeriesColumnsSecondary = Nothing
            ChartRangeSortSeriesRowsSecondary = Nothing
            ChartRangeSortSeriesColumnsCollectionSecondary.Clear
            ChartRangeSortSeriesRowsCollectionSecondary.Clear

            ' value.Count is evaluated only when value is not Nothing, because AndAlso
            ' short-circuits.
            If Not IsNothing(value) AndAlso value.Count = 1 Then
                ActiveShape = value(1)
                IsShapeControlsEnabled = True

                ' A missing tag falls back to a default chosen from the shape. A Visual Basic
                ' string comparison treats Nothing as empty text, so an absent tag and an empty
                ' tag both take the default branch. A present tag must hold the enum's number,
                ' since CInt converts it.
                Dim resizeMode As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_RESIZEMODE")
                If resizeMode <> Nothing Then
                    ActiveShapeResizeMode = CInt(resizeMode)
                Else
                    ActiveShapeResizeMode = SM_Shape.GetDefaultResizeMode(ActiveShape)
                End If

                ' Reset before the tag is read, so a shape without the tag starts from 0 instead
                ' of keeping the previous shape's mode.
                ActiveShapeExportMode = 0

                Dim exportMode As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_EXPORTMODE")
                If exportMode <> Nothing Then
                    ActiveShapeExportMode = CInt(exportMode)
                End If

                ' AndAlso binds tighter than OrElse, so the test reads: Text mode, or
                ' LinkedElement mode on a shape that is not a linked element, or Chart mode on a
                ' shape that is one. Any of these stored modes is replaced by the shape's default;
                ' for example, a LinkedElement tag on a plain text box is not kept. Only the
                ' property changes here; the tag keeps its old value until a handler writes a new
                ' one.
                If ActiveShapeExportMode = SM_Shape.SM_ExportMode.Text OrElse
                        ActiveShapeExportMode = SM_Shape.SM_ExportMode.LinkedElement AndAlso Not SM_Shape.IsLinkedElement(ActiveShape) OrElse
                        ActiveShapeExportMode = SM_Shape.SM_ExportMode.Chart AndAlso SM_Shape.IsLinkedElement(ActiveShape) Then
                    ActiveShapeExportMode = SM_Shape.GetDefaultExportMode(ActiveShape)
                End If

                ' Alignment tags follow the same rule as the resize mode: an absent or empty tag
                ' gives the default from SM_Shape, and other text is converted with CInt.
                Dim horizontalAlignmentMode As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_HORIZONTALALIGNMENT")
                If horizontalAlignmentMode <> Nothing Then
                    ActiveShapeHorizontalAlignment = CInt(horizontalAlignmentMode)
                Else
                    ActiveShapeHorizontalAlignment = SM_Shape.GetDefaultHorizontalAlignment()
                End If

                Dim verticalAlignmentMode As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_VERTICALALIGNMENT")
                If verticalAlignmentMode <> Nothing Then
                    ActiveShapeVerticalAlignment = CInt(verticalAlignmentMode)
                Else
                    ActiveShapeVerticalAlignment = SM_Shape.GetDefaultVerticalAlignment()
                End If

                ' The scale anchors have no shape-based default; an absent or empty tag means 0.
                Dim scaleXAnchor As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SCALEX_ANCHOR")
                If scaleXAnchor <> Nothing Then
                    ActiveShapeScaleXAnchor = CInt(scaleXAnchor)
                Else
                    ActiveShapeScaleXAnchor = 0
                End If

                Dim scaleYAnchor As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SCALEY_ANCHOR")
                If scaleYAnchor <> Nothing Then
                    ActiveShapeScaleYAnchor = CInt(scaleYAnchor)
                Else
                    ActiveShapeScaleYAnchor = 0
                End If

                ' The edit's text-change event is switched off around each programmatic address
                ' load and switched back on right after, so filling the edit from the tag is not
                ' handled as typing. Every branch that loads an address uses the same off, set, on
                ' sequence.
                ShapeSource.TextChangedEventEnabled = False
                ShapeSourceAddress = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SHAPESOURCE")
                ShapeSource.TextChangedEventEnabled = True

                ShapeCondition.TextChangedEventEnabled = False
                ' The condition and both scale addresses load the same way. A missing tag gives an
                ' empty edit.
                ShapeConditionAddress = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SHAPECONDITION")
                ShapeCondition.TextChangedEventEnabled = True

                ScaleX.TextChangedEventEnabled = False
                ScaleXAddress = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SCALEX")
                ScaleX.TextChangedEventEnabled = True

                ScaleY.TextChangedEventEnabled = False
                ScaleYAddress = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SCALEY")
                ScaleY.TextChangedEventEnabled = True

                ' Two defaults meet here. Delete and BreakLink compare against False.ToString, so
                ' they are True unless the tag reads exactly False, and a shape without the tag
                ' shows True. The other flags compare against True.ToString and are True only for
                ' a tag reading exactly True. The check box handlers write these same two strings.
                ShapeConditionMetActionDelete = False.ToString <> PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE")
                IgnoreTableHeader = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_IGNORETABLEHEADER")
                AdjustWaterfallScale = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_ADJUSTWATERFALLSCALE")
                RemoveEmptyTableRows = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYTABLEROWS")
                RemoveEmptyTableColumns = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYTABLECOLUMNS")
                EnableScaling = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_ENABLESCALING")
                BreakLink = False.ToString <> PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_BREAKLINK")
                ' Cleared on every load, so a chart found for the previous shape cannot drive this
                ' shape's chart visibility properties.
                cha = Nothing

                ' Series and category lists are built only in Excel chart mode, and only when the source
                ' address resolves to a chart in the workbook.
                If ActiveShapeExportMode = SM_Shape.SM_ExportMode.ExcelChart Then
                    ' If the address resolves to no chart, cha stays Nothing and no series,
                    ' categories, remove-empty flags, sort directions or axis flags are loaded for
                    ' this shape.
                    cha = RangeFunctions.GetChartFromString(WB, ShapeSourceAddress)

                    If Not IsNothing(cha) Then
                        ' The stored sort keys are the number part of a combo entry; for example,
                        ' 2: Revenue is stored as 2. Below they are compared with the running
                        ' index to preselect the entry.
                        Dim orderKeyRowsPrimary As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSPRIMARY")
                        Dim orderKeyColumnsPrimary As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSPRIMARY")
                        ' Remove-empty flags use the True.ToString rule, so a missing tag means
                        ' False.
                        RemoveEmptyExcelChartRowsPrimary = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTROWSPRIMARY")
                        RemoveEmptyExcelChartColumnsPrimary = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSPRIMARY")

                        Dim orderDirKeyRowsPrimaryString As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSDIRPRIMARY")
                        Dim orderDirKeyColumnsPrimaryString As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRPRIMARY")

                        If orderDirKeyRowsPrimaryString <> Nothing Then 'older campaigns without this tag
                            ChartRangeSortDirectionRowsPrimary = CInt(orderDirKeyRowsPrimaryString)
                        Else
                            ChartRangeSortDirectionRowsPrimary = Core.Excel.XlSortOrder.xlAscending
                        End If

                        If orderDirKeyColumnsPrimaryString <> Nothing Then 'older campaigns without this tag
                            ChartRangeSortDirectionColumnsPrimary = CInt(orderDirKeyColumnsPrimaryString)
                        Else
                            ChartRangeSortDirectionColumnsPrimary = Core.Excel.XlSortOrder.xlAscending
                        End If

                        ' Only primary-axis series are numbered, from 1, in FullSeriesCollection
                        ' order. With A on the primary axis, B on the secondary and C on the
                        ' primary, the list is 1: A and 2: C. A series whose AxisGroup or Name
                        ' raises NotImplementedException is neither listed nor counted.
                        Dim iterator As Integer = 1
                        For Each series As Core.Excel.Series In cha.FullSeriesCollection
                            Try
                                If series.AxisGroup = Core.Excel.XlAxisGroup.xlPrimary Then
                                    ChartRangeSortSeriesColumnsCollectionPrimary.Add(iterator & ": " & series.Name)

                                    ' Only a stored key equal to this series' number preselects
                                    ' it. A key larger than the number of primary series leaves
                                    ' the selection empty.
                                    If orderKeyColumnsPrimary = CStr(iterator) Then
                                        ChartRangeSortSeriesColumnsPrimary = iterator & ": " & series.Name
                                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsPrimary"))
                                    End If

                                    iterator += 1
                                End If
                            Catch ex As NotImplementedException
                                'do not add to list; skip
                            End Try
                        Next

                        ' Categories come from each chart group's full category collection. The
                        ' index i counts every category, named or not, so an unreadable name
                        ' leaves a gap: names A, unreadable, C give 1: A and 3: C. Each primary
                        ' group adds its own entries numbered from 1, so two primary groups can
                        ' list the same numbers twice.
                        Dim chartGroups As Core.Excel.ChartGroups = cha.ChartGroups
                        If chartGroups.Count > 0 Then
                            For groupIndex As Integer = 1 To chartGroups.Count
                                Dim chartGroup As Core.Excel.ChartGroup = chartGroups.Item(groupIndex)
                                Dim numberOfCategories As Integer = CType(chartGroup.FullCategoryCollection, Core.Excel.CategoryCollection).Count
                                For i As Integer = 1 To numberOfCategories
                                    If chartGroup.AxisGroup = Core.Excel.XlAxisGroup.xlPrimary Then
                                        Dim category As Core.Excel.ChartCategory = CType(chartGroup.FullCategoryCollection, Core.Excel.CategoryCollection).Item(i)

                                        Dim catHasName As Boolean = True
                                        ' Name is read once as a probe. Any exception marks the
                                        ' category as unnamed, and it gets no list entry.
                                        Try
                                            Dim name As String = category.Name
                                        Catch ex As Exception
                                            catHasName = False
                                        End Try

                                        If catHasName Then
                                            ChartRangeSortSeriesRowsCollectionPrimary.Add(i & ": " & category.Name)
                                            ' Matching is done on the index i, so a stored key
                                            ' keeps pointing at the same position even after the
                                            ' category is renamed.
                                            If orderKeyRowsPrimary = CStr(i) Then
                                                ChartRangeSortSeriesRowsPrimary = i & ": " & category.Name
                                                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRowsPrimary"))
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If

                        'secondary
                        If ChartHelper.ChartHasSecondaryAxis(cha) Then
                            ' The secondary lists and settings are loaded only when ChartHelper
                            ' reports a secondary axis. Otherwise the secondary selections and
                            ' lists stay as they were cleared at the top of the setter.
                            Dim orderKeyRowsSecondary As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSSECONDARY")
                            Dim orderKeyColumnsSecondary As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSSECONDARY")
                            RemoveEmptyExcelChartRowsSecondary = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTROWSSECONDARY")
                            RemoveEmptyExcelChartColumnsSecondary = True.ToString = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSSECONDARY")

                            Dim orderDirKeyRowsSecondaryString As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSDIRSECONDARY")
                            Dim orderDirKeyColumnsSecondaryString As String = PowerpointFunctions.ReadTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRSECONDARY")

                            ' As on the primary axis, a missing direction tag means ascending.
                            If orderDirKeyRowsSecondaryString <> Nothing Then
                                ChartRangeSortDirectionRowsSecondary = CInt(orderDirKeyRowsSecondaryString)
                            Else
                                ChartRangeSortDirectionRowsSecondary = Core.Excel.XlSortOrder.xlAscending
                            End If

                            If orderDirKeyColumnsSecondaryString <> Nothing Then
                                ChartRangeSortDirectionColumnsSecondary = CInt(orderDirKeyColumnsSecondaryString)
                            Else
                                ChartRangeSortDirectionColumnsSecondary = Core.Excel.XlSortOrder.xlAscending
                            End If

                            ' Secondary series have their own numbering from 1 and count only
                            ' secondary-axis series. A stored secondary key therefore refers to a
                            ' position among secondary series, not in the whole chart.
                            Dim secondaryIterator As Integer = 1
                            For Each series As Core.Excel.Series In cha.FullSeriesCollection
                                If series.AxisGroup = Core.Excel.XlAxisGroup.xlSecondary Then
                                    ChartRangeSortSeriesColumnsCollectionSecondary.Add(secondaryIterator & ": " & series.Name)

                                    If orderKeyColumnsSecondary = CStr(secondaryIterator) Then
                                        ChartRangeSortSeriesColumnsSecondary = secondaryIterator & ": " & series.Name
                                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsSecondary"))
                                    End If

                                    secondaryIterator += 1
                                End If
                            Next

                            ' Same category walk as for the primary axis, limited to secondary
                            ' groups, with the same gaps for categories whose name cannot be read.
                            Dim secondaryChartGroups As Core.Excel.ChartGroups = cha.ChartGroups
                            If secondaryChartGroups.Count > 0 Then
                                For groupIndex As Integer = 1 To secondaryChartGroups.Count
                                    Dim chartGroup As Core.Excel.ChartGroup = secondaryChartGroups.Item(groupIndex)
                                    Dim numberOfCategories As Integer = CType(chartGroup.FullCategoryCollection, Core.Excel.CategoryCollection).Count
                                    For i As Integer = 1 To numberOfCategories
                                        If chartGroup.AxisGroup = Core.Excel.XlAxisGroup.xlSecondary Then
                                            Dim category As Core.Excel.ChartCategory = CType(chartGroup.FullCategoryCollection, Core.Excel.CategoryCollection).Item(i)
                                            Dim catHasName As Boolean = True
                                            Try
                                                Dim name As String = category.Name
                                            Catch ex As Exception
                                                catHasName = False
                                            End Try

                                            If catHasName Then
                                                ChartRangeSortSeriesRowsCollectionSecondary.Add(i & ": " & category.Name)

                                                If orderKeyRowsSecondary = CStr(i) Then
                                                    ChartRangeSortSeriesRowsSecondary = i & ": " & category.Name
                                                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRows"))
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        End If

                        ' Only primary axes are inspected, and value axes are skipped. A category
                        ' axis with a readable ScaleType sets chartHasCategoryLikeValueAxis, which
                        ' hides row and column handling; one that throws sets
                        ' chartHasCategoryAxis, which ChartHandlingVisibilityPrimary requires.
                        ' With several category axes, both flags can end up True.
                        For Each Axis As Core.Excel.Axis In cha.Axes(, Core.Excel.XlAxisGroup.xlPrimary)
                            If Not Axis.Type = Core.Excel.XlAxisType.xlValue Then
                                If Axis.Type = Core.Excel.XlAxisType.xlCategory Then
                                    Try
                                        Dim scale = Axis.ScaleType()
                                        chartHasCategoryLikeValueAxis = True
                                    Catch ex As Exception
                                        chartHasCategoryAxis = True
                                    End Try
                                End If
                            End If
                        Next
                    End If
                End If

                ' The shape kind flags are set after all tags are read, and each setter raises the
                ' export mode visibilities. HasChart counts as False for a linked element, so a
                ' linked chart gets ExportModeChartVisibility False and
                ' ExportModeLinkedElementVisibility True.
                ActiveShapeHasTable = ActiveShape.HasTable
                ActiveShapeHasLinkedElement = SM_Shape.IsLinkedElement(ActiveShape)
                ActiveShapeHasTextFrame = ActiveShape.HasTextFrame
                ActiveShapeHasChart = ActiveShape.HasChart AndAlso Not SM_Shape.IsLinkedElement(ActiveShape)

                ' These names are raised again together with the chart handling visibilities and
                ' IsShapeControlsEnabledAndNotLinked. Those depend on cha, the axis flags and the
                ' linked flag, all of which this load has just changed.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasTable"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasLinkedElement"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasTextFrame"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasChart"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartColumnHandlingVisibility"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRowHandlingVisibility"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilityPrimary"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilitySecondary"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsShapeControlsEnabledAndNotLinked"))
            Else
                ' With no single shape, everything goes back to neutral values. Delete, BreakLink
                ' and EnableScaling take the same values that a shape without those tags would
                ' load: True, True and False.
                ActiveShape = Nothing
                IsShapeControlsEnabled = False
                ShapeSource.TextChangedEventEnabled = False
                ' The addresses are cleared with the same text-change suppression used when
                ' loading, so emptying the edits is not handled as typing.
                ShapeSourceAddress = Nothing
                ShapeSource.TextChangedEventEnabled = True
                ShapeCondition.TextChangedEventEnabled = False
                ShapeConditionAddress = Nothing
                ShapeCondition.TextChangedEventEnabled = True
                ScaleX.TextChangedEventEnabled = False
                ScaleXAddress = Nothing
                ScaleX.TextChangedEventEnabled = True
                ScaleY.TextChangedEventEnabled = False
                ScaleYAddress = Nothing
                ScaleY.TextChangedEventEnabled = True
                ShapeConditionMetActionDelete = True
                BreakLink = True
                EnableScaling = False
                ' Each of these setters calls RaiseExportModeEvents, so the export mode options
                ' refresh for the empty selection.
                ActiveShapeHasTable = False
                ActiveShapeHasLinkedElement = False
                ActiveShapeHasTextFrame = False
                ActiveShapeHasChart = False
                ActiveShapeChartType = 0
                ActiveShapeExportMode = 0
                ActiveShapeResizeMode = 0
                ActiveShapeScaleXAnchor = 0
                ActiveShapeScaleYAnchor = 0
                ActiveShapeHorizontalAlignment = 0
                ActiveShapeVerticalAlignment = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list on every call, always in this order. SetRangeValidityCheck walks this
    ''' list, so an edit left out of it would get no range check.
    ''' </summary>
    Public Function GetReferenceEdits() As List(Of RenleDex.ReferenceEdit)
        Return New List(Of RenleDex.ReferenceEdit) From {ShapeSource, ShapeCondition, SlideLoopIterator, SlideLoopCount, SlideCondition, SlideNotes, ScaleX, ScaleY}
    End Function

    Private _ActiveSlides As Core.PowerPoint.SlideRange
    ''' <summary>
    ''' Follows the same load pattern as ActiveShapes for slides. Exactly one slide enables the
    ''' slide controls and reads its four address tags; anything else, including Nothing, disables
    ''' them and clears the addresses.
    ''' </summary>
    Public Property ActiveSlides As Core.PowerPoint.SlideRange
        Get
            Return _ActiveSlides
        End Get
        Set(value As Core.PowerPoint.SlideRange)
            _ActiveSlides = value

            If Not IsNothing(value) AndAlso value.Count = 1 Then
                ' SlideRange indexes start at 1, so value(1) is the single slide.
                ActiveSlide = value(1)
                IsSlideControlsEnabled = True
                SlideLoopIterator.TextChangedEventEnabled = False
                ' Setting the loop addresses also raises SlideLoopNotNullRequired through their
                ' setters, so that flag follows every slide change.
                SlideLoopIteratorAddress = PowerpointFunctions.ReadTag(ActiveSlide, "SLIDEFAB_SLIDELOOPITERATOR")
                SlideLoopIterator.TextChangedEventEnabled = True
                SlideLoopCount.TextChangedEventEnabled = False
                SlideLoopCountAddress = PowerpointFunctions.ReadTag(ActiveSlide, "SLIDEFAB_SLIDELOOPCOUNT")
                SlideLoopCount.TextChangedEventEnabled = True
                SlideCondition.TextChangedEventEnabled = False
                SlideConditionAddress = PowerpointFunctions.ReadTag(ActiveSlide, "SLIDEFAB_SLIDECONDITION")
                SlideCondition.TextChangedEventEnabled = True
                SlideNotes.TextChangedEventEnabled = False
                SlideNotesAddress = PowerpointFunctions.ReadTag(ActiveSlide, "SLIDEFAB_SLIDENOTES")
                SlideNotes.TextChangedEventEnabled = True
                ' Computed once per slide selection. It stays False while no single slide is
                ' selected.
                SlideContainsThinkCellChart = SM_Slide.ContainsThinkCellShapes(ActiveSlide)
            Else
                ActiveSlide = Nothing
                IsSlideControlsEnabled = False
                SlideLoopIterator.TextChangedEventEnabled = False
                SlideLoopIteratorAddress = Nothing
                SlideLoopIterator.TextChangedEventEnabled = True
                SlideLoopCount.TextChangedEventEnabled = False
                SlideLoopCountAddress = Nothing
                SlideLoopCount.TextChangedEventEnabled = True
                SlideCondition.TextChangedEventEnabled = False
                SlideConditionAddress = Nothing
                SlideCondition.TextChangedEventEnabled = True
                SlideNotes.TextChangedEventEnabled = False
                SlideNotesAddress = Nothing
                SlideNotes.TextChangedEventEnabled = True
                SlideContainsThinkCellChart = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' The mode enums are dependency properties the view binds to. Each CLR setter raises
    ''' PropertyChanged for its own name; setting one through SetValue alone raises nothing.
    ''' </summary>
    Public Shared ReadOnly _ActiveShapeResizeMode As DependencyProperty = DependencyProperty.Register("ActiveShapeResizeMode", GetType(SM_Shape.SM_ResizeMode), GetType(SlidesShapes))
    Public Property ActiveShapeResizeMode As SM_Shape.SM_ResizeMode
        Get
            Return GetValue(_ActiveShapeResizeMode)
        End Get
        Set(value As SM_Shape.SM_ResizeMode)
            SetValue(_ActiveShapeResizeMode, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeResizeMode"))
        End Set
    End Property

    ''' <summary>
    ''' Changing the export mode announces every visibility that reads it except
    ''' CanApplyScaleModeVisibility. That one is raised by RaiseExportModeEvents and by the click
    ''' handler in the XAML part.
    ''' </summary>
    Public Shared ReadOnly _ActiveShapeExportMode As DependencyProperty = DependencyProperty.Register("ActiveShapeExportMode", GetType(SM_Shape.SM_ExportMode), GetType(SlidesShapes))
    Public Property ActiveShapeExportMode As SM_Shape.SM_ExportMode
        Get
            Return GetValue(_ActiveShapeExportMode)
        End Get
        Set(value As SM_Shape.SM_ExportMode)
            SetValue(_ActiveShapeExportMode, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeExportMode"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeFormatsVisibility"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanApplyResizeModeVisibility"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartColumnHandlingVisibility"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRowHandlingVisibility"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilityPrimary"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilitySecondary"))
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the SLIDEFAB_HORIZONTALALIGNMENT tag or SM_Shape's default, and written back by
    ''' SelectHorizontalAlignment.
    ''' </summary>
    Public Shared ReadOnly _ActiveShapeHorizontalAlignment As DependencyProperty = DependencyProperty.Register("ActiveShapeHorizontalAlignment", GetType(SM_Shape.SM_HorizontalAlignment), GetType(SlidesShapes))
    Public Property ActiveShapeHorizontalAlignment As SM_Shape.SM_HorizontalAlignment
        Get
            Return GetValue(_ActiveShapeHorizontalAlignment)
        End Get
        Set(value As SM_Shape.SM_HorizontalAlignment)
            SetValue(_ActiveShapeHorizontalAlignment, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHorizontalAlignment"))
        End Set
    End Property

    ''' <summary>
    ''' Same pairing as the horizontal alignment, using the vertical tag and
    ''' SelectVerticalAlignment.
    ''' </summary>
    Public Shared ReadOnly _ActiveShapeVerticalAlignment As DependencyProperty = DependencyProperty.Register("ActiveShapeVerticalAlignment", GetType(SM_Shape.SM_VerticalAlignment), GetType(SlidesShapes))
    Public Property ActiveShapeVerticalAlignment As SM_Shape.SM_VerticalAlignment
        Get
            Return GetValue(_ActiveShapeVerticalAlignment)
        End Get
        Set(value As SM_Shape.SM_VerticalAlignment)
            SetValue(_ActiveShapeVerticalAlignment, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeVerticalAlignment"))
        End Set
    End Property

    ''' <summary>
    ''' The shape kind flags (table, linked element, text frame, chart, and the two further below)
    ''' each call RaiseExportModeEvents. Any change to one of them therefore re-evaluates every
    ''' export mode visibility.
    ''' </summary>
    Private _ActiveShapeHasTable As Boolean
    Public Property ActiveShapeHasTable As Boolean
        Get
            Return _ActiveShapeHasTable
        End Get
        Set(value As Boolean)
            _ActiveShapeHasTable = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasTable"))
            RaiseExportModeEvents()
        End Set
    End Property

    Private _ActiveShapeHasLinkedElement As Boolean
    Public Property ActiveShapeHasLinkedElement As Boolean
        Get
            Return _ActiveShapeHasLinkedElement
        End Get
        Set(value As Boolean)
            _ActiveShapeHasLinkedElement = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasLinkedElement"))
            RaiseExportModeEvents()
        End Set
    End Property

    Private _ActiveShapeHasTextFrame As Boolean
    Public Property ActiveShapeHasTextFrame As Boolean
        Get
            Return _ActiveShapeHasTextFrame
        End Get
        Set(value As Boolean)
            _ActiveShapeHasTextFrame = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasTextFrame"))
            RaiseExportModeEvents()
        End Set
    End Property

    Private _ActiveShapeHasChart As Boolean
    Public Property ActiveShapeHasChart As Boolean
        Get
            Return _ActiveShapeHasChart
        End Get
        Set(value As Boolean)
            _ActiveShapeHasChart = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasChart"))
            RaiseExportModeEvents()
        End Set
    End Property

    ''' <summary>
    ''' Set to 0 in the constructor and in the no-selection branch. No visibility property reads it.
    ''' </summary>
    Private _ActiveShapeChartType As Core.Excel.XlChartType
    Public Property ActiveShapeChartType As Core.Excel.XlChartType
        Get
            Return _ActiveShapeChartType
        End Get
        Set(value As Core.Excel.XlChartType)
            _ActiveShapeChartType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeChartType"))
        End Set
    End Property

    ''' <summary>
    ''' Gives every edit from GetReferenceEdits the same check object. The parameter is never
    ''' reassigned, so ByRef only passes the reference along.
    ''' </summary>
    Public Sub SetRangeValidityCheck(ByRef rangeValidityCheck As RangeValidityCheck)
        For Each referenceEdit As RenleDex.ReferenceEdit In GetReferenceEdits()
            referenceEdit.RangeValidityCheck = rangeValidityCheck
        Next
    End Sub

    ''' <summary>
    ''' Feeds ExportModeThinkCellChartVisibility directly, so setting it shows or hides that mode.
    ''' </summary>
    Private _ActiveShapeHasThinkcell As Boolean
    Public Property ActiveShapeHasThinkcell As Boolean
        Get
            Return _ActiveShapeHasThinkcell
        End Get
        Set(value As Boolean)
            _ActiveShapeHasThinkcell = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasThinkcell"))
            RaiseExportModeEvents()
        End Set
    End Property

    Private _ActiveShapeHasExcelChart As Boolean
    Public Property ActiveShapeHasExcelChart As Boolean
        Get
            Return _ActiveShapeHasExcelChart
        End Get
        Set(value As Boolean)
            _ActiveShapeHasExcelChart = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeHasExcelChart"))
            RaiseExportModeEvents()
        End Set
    End Property

    ''' <summary>
    ''' Scale anchors default to 0 for a missing tag and are written back by SelectXAnchor and
    ''' SelectYAnchor.
    ''' </summary>
    Public Shared ReadOnly _ActiveShapeScaleXAnchor As DependencyProperty = DependencyProperty.Register("ActiveShapeScaleXAnchor", GetType(SM_Shape.SM_ScaleXAnchor), GetType(SlidesShapes))
    Public Property ActiveShapeScaleXAnchor As SM_Shape.SM_ScaleXAnchor
        Get
            Return GetValue(_ActiveShapeScaleXAnchor)
        End Get
        Set(value As SM_Shape.SM_ScaleXAnchor)
            SetValue(_ActiveShapeScaleXAnchor, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeScaleXAnchor"))
        End Set
    End Property

    Public Shared ReadOnly _ActiveShapeScaleYAnchor As DependencyProperty = DependencyProperty.Register("ActiveShapeScaleYAnchor", GetType(SM_Shape.SM_ScaleYAnchor), GetType(SlidesShapes))
    Public Property ActiveShapeScaleYAnchor As SM_Shape.SM_ScaleYAnchor
        Get
            Return GetValue(_ActiveShapeScaleYAnchor)
        End Get
        Set(value As SM_Shape.SM_ScaleYAnchor)
            SetValue(_ActiveShapeScaleYAnchor, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ActiveShapeScaleYAnchor"))
        End Set
    End Property

    ''' <summary>
    ''' The single place that announces every export mode and applicability visibility. Call it
    ''' after any input to those properties changes, or the bound options keep their previous state.
    ''' IncludeFormatsVisibility is not raised here because it depends only on the export mode,
    ''' whose setter raises it.
    ''' </summary>
    Private Sub RaiseExportModeEvents()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModePlainTextVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeFormattedTextVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeTableVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModePowerPointWaterfallChartVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeLinkedElementVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeLinkedElementVisibilityWarning"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModePictureVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeIndirectShapeVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeChartVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeFilenameVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeThinkCellChartVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExportModeExcelChartVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanApplyResizeModeVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartColumnHandlingVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRowHandlingVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilityPrimary"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilitySecondary"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanApplyScaleModeVisibility"))
    End Sub

    ''' <summary>
    ''' Plain text, formatted text, picture, indirect shape and filename share one rule: offered
    ''' only for shapes that are neither chart, table nor linked element.
    ''' </summary>
    Public ReadOnly Property ExportModePlainTextVisibility As Boolean
        Get
            ' For example, a plain text box gives True; a table, a chart that is not linked, or
            ' any linked element gives False.
            Return Not ActiveShapeHasChart AndAlso Not ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeFormattedTextVisibility As Boolean
        Get
            ' Shares the plain text rule by delegation. The picture, indirect shape and filename
            ' properties repeat the same expression instead.
            Return ExportModePlainTextVisibility
        End Get
    End Property

    Public ReadOnly Property ExportModePowerPointWaterfallChartVisibility As Boolean
        Get
            ' ActiveShape is tested first because the chart type is read from the live shape. With
            ' no single shape the result is False and the shape is not touched. The waterfall
            ' constant comes from the Office core chart type enum.
            Return Not IsNothing(ActiveShape) AndAlso ActiveShapeHasChart AndAlso Not ActiveShapeHasLinkedElement AndAlso ActiveShape.Chart.ChartType = Microsoft.Office.Core.XlChartType.xlWaterfall
        End Get
    End Property

    Public ReadOnly Property ExportModeTableVisibility As Boolean
        Get
            ' A table that is a linked element is offered the linked element mode instead of the
            ' table mode.
            Return ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeLinkedElementVisibility As Boolean
        Get
            Return ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeLinkedElementVisibilityWarning As Boolean
        Get
            ' True only for a linked element that also has a chart whose link source reads the
            ' literal text NULL. The AndAlso order keeps LinkFormat from being read when no shape
            ' is selected or the shape is not linked.
            Return ActiveShapeHasLinkedElement AndAlso Not IsNothing(ActiveShape) AndAlso ActiveShape.HasChart AndAlso ActiveShape.LinkFormat.SourceFullName = "NULL"
        End Get
    End Property

    Public ReadOnly Property ExportModePictureVisibility As Boolean
        Get
            Return Not ActiveShapeHasChart AndAlso Not ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeIndirectShapeVisibility As Boolean
        Get
            Return Not ActiveShapeHasChart AndAlso Not ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeChartVisibility As Boolean
        Get
            ' A linked chart is excluded twice: ActiveShapeHasChart is already False for linked
            ' elements, and the linked flag is tested here as well.
            Return ActiveShapeHasChart AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeFilenameVisibility As Boolean
        Get
            Return Not ActiveShapeHasChart AndAlso Not ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement
        End Get
    End Property

    Public ReadOnly Property ExportModeThinkCellChartVisibility As Boolean
        Get
            ' Shown exactly when ActiveShapeHasThinkcell is True, independent of the other kind
            ' flags.
            Return ActiveShapeHasThinkcell
        End Get
    End Property

    Public ReadOnly Property ExportModeExcelChartVisibility As Boolean
        Get
            ' Gives the same result as the plain text rule, with the conditions in a different
            ' order.
            Return Not ActiveShapeHasTable AndAlso Not ActiveShapeHasLinkedElement AndAlso Not ActiveShapeHasChart
        End Get
    End Property

    Public ReadOnly Property IncludeFormatsVisibility As Boolean
        Get
            ' Include formats is offered only in Text and Picture modes.
            Return ActiveShapeExportMode = SM_Shape.SM_ExportMode.Text OrElse ActiveShapeExportMode = SM_Shape.SM_ExportMode.Picture
        End Get
    End Property

    Public ReadOnly Property CanApplyResizeModeVisibility As Boolean
        Get
            ' SM_Shape decides from the mode alone whether resizing applies; scaling below follows
            ' the same scheme.
            Return SM_Shape.ResizeModeApplicable(ActiveShapeExportMode)
        End Get
    End Property

    Public ReadOnly Property CanApplyScaleModeVisibility As Boolean
        Get
            Return SM_Shape.ScalingApplicable(ActiveShapeExportMode)
        End Get
    End Property

    Public ReadOnly Property ChartColumnHandlingVisibility As Boolean
        Get
            ' Rows and columns are handled only in Excel chart mode, and are hidden when a primary
            ' category axis had a readable ScaleType. For example, Excel chart mode with
            ' chartHasCategoryLikeValueAxis True gives False.
            Return ActiveShapeExportMode.Equals(SM_Shape.SM_ExportMode.ExcelChart) AndAlso Not chartHasCategoryLikeValueAxis
        End Get
    End Property

    Public ReadOnly Property ChartRowHandlingVisibility As Boolean
        Get
            Return ActiveShapeExportMode.Equals(SM_Shape.SM_ExportMode.ExcelChart) AndAlso Not chartHasCategoryLikeValueAxis
        End Get
    End Property

    Public ReadOnly Property ChartHandlingVisibilityPrimary As Boolean
        Get
            ' Needs a primary category axis whose ScaleType threw, plus a resolved chart. cha
            ' being Nothing covers a source address that matched no chart.
            Return ActiveShapeExportMode.Equals(SM_Shape.SM_ExportMode.ExcelChart) AndAlso chartHasCategoryAxis AndAlso Not IsNothing(cha)
        End Get
    End Property

    ''' <summary>
    ''' Besides Excel chart mode and a resolved chart, WB must be available. ChartHasSecondaryAxis
    ''' is called on every read, so the result follows the chart as it is now rather than as it was
    ''' at load.
    ''' </summary>
    Public ReadOnly Property ChartHandlingVisibilitySecondary As Boolean
        Get
            'secondary just should not appear if chart does not have one
            Return ActiveShapeExportMode.Equals(SM_Shape.SM_ExportMode.ExcelChart) AndAlso Not IsNothing(WB) AndAlso Not IsNothing(cha) AndAlso ChartHelper.ChartHasSecondaryAxis(cha)
        End Get
    End Property

    ''' <summary>
    ''' Selection handlers take the value of the picked combo box item (its Tag), keep it in the
    ''' property and write it to the tag. The loader reads it back with CInt, so the stored text has
    ''' to be the enum's number. A selection that only follows the loaded property (the combo boxes
    ''' are bound to it) already equals it and writes nothing.
    ''' </summary>
    Private Function PickedValue(sender As Object, current As Integer) As Integer?
        ' SelectedValue is Nothing while a combo box has no selection, for example when its list
        ' is reset. In that case no value is returned and the caller writes nothing. Example:
        ' current 2 and picked 2 gives Nothing; picked 3 gives 3.
        Dim picked = DirectCast(sender, ComboBox).SelectedValue
        If IsNothing(picked) OrElse CInt(picked) = current Then Return Nothing
        Return CInt(picked)
    End Function

    ''' <summary>
    ''' Pattern shared by the enum handlers: get the changed value, set the property first, then
    ''' write the value to the tag on ActiveShape.
    ''' </summary>
    Private Sub SelectResizeMode(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeResizeMode)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeResizeMode = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_RESIZEMODE", ActiveShapeResizeMode)
    End Sub

    ''' <summary>
    ''' Setting ActiveShapeExportMode raises the mode-dependent visibilities at once, and the tag
    ''' write follows. On the next load, a stored Text mode, or a LinkedElement or Chart mode that
    ''' does not match the shape, is still replaced by the shape's default.
    ''' </summary>
    Private Sub SelectExportMode(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeExportMode)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeExportMode = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_EXPORTMODE", ActiveShapeExportMode)
    End Sub

    Private Sub SelectHorizontalAlignment(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeHorizontalAlignment)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeHorizontalAlignment = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_HORIZONTALALIGNMENT", ActiveShapeHorizontalAlignment)
    End Sub

    Private Sub SelectVerticalAlignment(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeVerticalAlignment)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeVerticalAlignment = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_VERTICALALIGNMENT", ActiveShapeVerticalAlignment)
    End Sub

    Private Sub SelectXAnchor(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeScaleXAnchor)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeScaleXAnchor = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SCALEX_ANCHOR", ActiveShapeScaleXAnchor)
    End Sub

    Private Sub SelectYAnchor(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ActiveShapeScaleYAnchor)
        If Not picked.HasValue Then Exit Sub
        ActiveShapeScaleYAnchor = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SCALEY_ANCHOR", ActiveShapeScaleYAnchor)
    End Sub

    ''' <summary>
    ''' Shape address properties are filled only by the loader, with text-change events switched
    ''' off. User edits reach the tag through the Set...Address handlers, which read the edit's
    ''' text.
    ''' </summary>
    Public Shared ReadOnly _ShapeSourceAddress As DependencyProperty = DependencyProperty.Register("ShapeSourceAddress", GetType(String), GetType(SlidesShapes))
    Public Property ShapeSourceAddress As String
        Get
            Return GetValue(_ShapeSourceAddress)
        End Get
        Set(value As String)
            SetValue(_ShapeSourceAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeSourceAddress"))
        End Set
    End Property

    ''' <summary>
    ''' Writes the edit's current text rather than ShapeSourceAddress, so the tag gets exactly what
    ''' the edit shows.
    ''' </summary>
    Private Sub SetShapeSourceAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SHAPESOURCE", ShapeSource.Text)
    End Sub

    Public Shared ReadOnly _ShapeConditionAddress As DependencyProperty = DependencyProperty.Register("ShapeConditionAddress", GetType(String), GetType(SlidesShapes))
    Public Property ShapeConditionAddress As String
        Get
            Return GetValue(_ShapeConditionAddress)
        End Get
        Set(value As String)
            SetValue(_ShapeConditionAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeConditionAddress"))
        End Set
    End Property

    ''' <summary>
    ''' Same as the source handler: the condition edit's text goes to the SHAPECONDITION tag on
    ''' ActiveShape.
    ''' </summary>
    Private Sub SetShapeConditionAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SHAPECONDITION", ShapeCondition.Text)
    End Sub

    Public Shared ReadOnly _ScaleXAddress As DependencyProperty = DependencyProperty.Register("ScaleXAddress", GetType(String), GetType(SlidesShapes))
    Public Property ScaleXAddress As String
        Get
            Return GetValue(_ScaleXAddress)
        End Get
        Set(value As String)
            SetValue(_ScaleXAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ScaleXAddress"))
        End Set
    End Property

    ''' <summary>
    ''' The ScaleX and ScaleY edits store their text the same way, in SLIDEFAB_SCALEX and
    ''' SLIDEFAB_SCALEY.
    ''' </summary>
    Private Sub SetScaleXAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SCALEX", ScaleX.Text)
    End Sub

    Public Shared ReadOnly _ScaleYAddress As DependencyProperty = DependencyProperty.Register("ScaleYAddress", GetType(String), GetType(SlidesShapes))
    Public Property ScaleYAddress As String
        Get
            Return GetValue(_ScaleYAddress)
        End Get
        Set(value As String)
            SetValue(_ScaleYAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ScaleYAddress"))
        End Set
    End Property

    Private Sub SetScaleYAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SCALEY", ScaleY.Text)
    End Sub

    Public Shared ReadOnly _SlideLoopIteratorAddress As DependencyProperty = DependencyProperty.Register("SlideLoopIteratorAddress", GetType(String), GetType(SlidesShapes))
    Public Property SlideLoopIteratorAddress As String
        Get
            Return GetValue(_SlideLoopIteratorAddress)
        End Get
        Set(value As String)
            ' SlideLoopNotNullRequired reads both loop addresses, so it is raised along with this
            ' value.
            SetValue(_SlideLoopIteratorAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopIteratorAddress"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopNotNullRequired"))
        End Set
    End Property

    ''' <summary>
    ''' Slide handlers write to ActiveSlide, not ActiveShape. SlideLoopNotNullRequired is raised
    ''' again after the write.
    ''' </summary>
    Private Sub SetSlideLoopIteratorAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveSlide, "SLIDEFAB_SLIDELOOPITERATOR", SlideLoopIterator.Text)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopNotNullRequired"))
    End Sub

    Public Shared ReadOnly _SlideLoopCountAddress As DependencyProperty = DependencyProperty.Register("SlideLoopCountAddress", GetType(String), GetType(SlidesShapes))
    Public Property SlideLoopCountAddress As String
        Get
            Return GetValue(_SlideLoopCountAddress)
        End Get
        Set(value As String)
            ' Same pairing as the iterator: setting the count address also re-announces
            ' SlideLoopNotNullRequired.
            SetValue(_SlideLoopCountAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopCountAddress"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopNotNullRequired"))
        End Set
    End Property

    Private Sub SetSlideLoopCountAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveSlide, "SLIDEFAB_SLIDELOOPCOUNT", SlideLoopCount.Text)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideLoopNotNullRequired"))
    End Sub

    Public Shared ReadOnly _SlideConditionAddress As DependencyProperty = DependencyProperty.Register("SlideConditionAddress", GetType(String), GetType(SlidesShapes))
    Public Property SlideConditionAddress As String
        Get
            Return GetValue(_SlideConditionAddress)
        End Get
        Set(value As String)
            SetValue(_SlideConditionAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideConditionAddress"))
        End Set
    End Property

    ''' <summary>
    ''' The condition and notes edits store their text on ActiveSlide without raising anything
    ''' further.
    ''' </summary>
    Private Sub SetSlideConditionAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveSlide, "SLIDEFAB_SLIDECONDITION", SlideCondition.Text)
    End Sub

    Public Shared ReadOnly _SlideNotesAddress As DependencyProperty = DependencyProperty.Register("SlideNotesAddress", GetType(String), GetType(SlidesShapes))
    Public Property SlideNotesAddress As String
        Get
            Return GetValue(_SlideNotesAddress)
        End Get
        Set(value As String)
            SetValue(_SlideNotesAddress, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideNotesAddress"))
        End Set
    End Property

    Private Sub SetSlideNotesAddress(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveSlide, "SLIDEFAB_SLIDENOTES", SlideNotes.Text)
    End Sub

    Public ReadOnly Property SlideLoopNotNullRequired As Boolean
        Get
            ' True when at least one of the loop count and iterator addresses is non-empty; Visual
            ' Basic string comparison treats Nothing and empty text as equal. For example, count
            ' set and iterator empty gives True; both empty gives False.
            Return Not SlideLoopCountAddress = Nothing OrElse Not SlideLoopIteratorAddress = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Loaded with the False.ToString rule, so a missing tag shows delete.
    ''' </summary>
    Public Shared ReadOnly _ShapeConditionMetActionDelete As DependencyProperty = DependencyProperty.Register("ShapeConditionMetActionDelete", GetType(Boolean), GetType(SlidesShapes))
    Public Property ShapeConditionMetActionDelete As Boolean
        Get
            Return GetValue(_ShapeConditionMetActionDelete)
        End Get
        Set(value As Boolean)
            SetValue(_ShapeConditionMetActionDelete, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeConditionMetActionDelete"))
        End Set
    End Property

    ''' <summary>
    ''' The two choices write True or False as text. The loader compares against False.ToString, so
    ''' on the next load only the Ignore choice turns delete off.
    ''' </summary>
    Private Sub ShapeConditionMetActionDelete_Checked(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE", True.ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeConditionMetActionDelete"))
    End Sub

    Private Sub ShapeConditionMetActionIgnore_Checked(sender As Object, e As RoutedEventArgs)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SHAPECONDITIONMETACTIONDELETE", False.ToString)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeConditionMetActionDelete"))
    End Sub

    ''' <summary>
    ''' Loaded with the False.ToString rule like ShapeConditionMetActionDelete, so a shape without
    ''' the tag shows BreakLink as True.
    ''' </summary>
    Public Shared ReadOnly _BreakLink As DependencyProperty = DependencyProperty.Register("BreakLink", GetType(Boolean), GetType(SlidesShapes))
    Public Property BreakLink As Boolean
        Get
            Return GetValue(_BreakLink)
        End Get
        Set(value As Boolean)
            SetValue(_BreakLink, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BreakLink"))
        End Set
    End Property

    ''' <summary>
    ''' IsChecked is nullable, and an indeterminate box is stored as False. Each check box handler
    ''' below writes True or False, the same strings the loader compares with.
    ''' </summary>
    Private Sub CBBreakLink_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_BREAKLINK", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' Loaded as True only for a tag reading exactly True. Whether scaling is offered at all
    ''' depends on CanApplyScaleModeVisibility.
    ''' </summary>
    Public Shared ReadOnly _EnableScaling As DependencyProperty = DependencyProperty.Register("EnableScaling", GetType(Boolean), GetType(SlidesShapes))
    Public Property EnableScaling As Boolean
        Get
            Return GetValue(_EnableScaling)
        End Get
        Set(value As Boolean)
            SetValue(_EnableScaling, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnableScaling"))
        End Set
    End Property

    Private Sub CBEnableScaling_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_ENABLESCALING", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' Same True-only load rule as EnableScaling; the check box handler below writes the tag.
    ''' </summary>
    Public Shared ReadOnly _AdjustWaterfallScale As DependencyProperty = DependencyProperty.Register("AdjustWaterfallScale", GetType(Boolean), GetType(SlidesShapes))
    Public Property AdjustWaterfallScale As Boolean
        Get
            Return GetValue(_AdjustWaterfallScale)
        End Get
        Set(value As Boolean)
            SetValue(_AdjustWaterfallScale, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AdjustWaterfallScale"))
        End Set
    End Property

    Private Sub CBAdjustWaterfallScale_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_ADJUSTWATERFALLSCALE", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' The table flags (header, empty rows, empty columns) all load with the True-only rule, so a
    ''' missing tag means False.
    ''' </summary>
    Public Shared ReadOnly _IgnoreTableHeader As DependencyProperty = DependencyProperty.Register("IgnoreTableHeader", GetType(Boolean), GetType(SlidesShapes))
    Public Property IgnoreTableHeader As Boolean
        Get
            Return GetValue(_IgnoreTableHeader)
        End Get
        Set(value As Boolean)
            SetValue(_IgnoreTableHeader, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IgnoreTableHeader"))
        End Set
    End Property

    Private Sub CBIgnoreTableHeader_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_IGNORETABLEHEADER", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Public Shared ReadOnly _RemoveEmptyTableRows As DependencyProperty = DependencyProperty.Register("RemoveEmptyTableRows", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyTableRows As Boolean
        Get
            Return GetValue(_RemoveEmptyTableRows)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyTableRows, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyTableRows"))
        End Set
    End Property

    Private Sub CBRemoveEmptyTableRows_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYTABLEROWS", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Public Shared ReadOnly _RemoveEmptyTableColumns As DependencyProperty = DependencyProperty.Register("RemoveEmptyTableColumns", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyTableColumns As Boolean
        Get
            Return GetValue(_RemoveEmptyTableColumns)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyTableColumns, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyTableColumns"))
        End Set
    End Property

    Private Sub CBRemoveEmptyTableColumns_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYTABLECOLUMNS", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' The Excel chart remove-empty flags are loaded only when the source address resolves to a
    ''' chart; otherwise they keep their earlier value.
    ''' </summary>
    Public Shared ReadOnly _RemoveEmptyExcelChartColumnsPrimary As DependencyProperty = DependencyProperty.Register("RemoveEmptyExcelChartColumnsPrimary", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyExcelChartColumnsPrimary As Boolean
        Get
            Return GetValue(_RemoveEmptyExcelChartColumnsPrimary)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyExcelChartColumnsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyExcelChartColumnsPrimary"))
        End Set
    End Property

    Private Sub CBRemoveEmptyExcelChartColumnsPrimary_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSPRIMARY", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Public Shared ReadOnly _RemoveEmptyExcelChartRowsPrimary As DependencyProperty = DependencyProperty.Register("RemoveEmptyExcelChartRowsPrimary", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyExcelChartRowsPrimary As Boolean
        Get
            Return GetValue(_RemoveEmptyExcelChartRowsPrimary)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyExcelChartRowsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyExcelChartRowsPrimary"))
        End Set
    End Property

    Private Sub CBRemoveEmptyExcelChartRowsPrimary_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTROWSPRIMARY", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' Clears the selection and stores Nothing as the key. No index then matches on the next load,
    ''' so the combo box stays empty.
    ''' </summary>
    Private Sub ComboChartRangeSortSeriesColumnsClearPrimary_Click(sender As Object, e As RoutedEventArgs)
        ChartRangeSortSeriesColumnsPrimary = Nothing
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSPRIMARY", Nothing)
    End Sub

    ''' <summary>
    ''' Writes only while the combo box is editable. The tag gets the text before the first colon;
    ''' for example, 3: Q3 Sales gives 3, the index the loader matches. A name containing further
    ''' colons does not change the key.
    ''' </summary>
    Private Sub ComboChartRangeSortSeriesColumnsPrimary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If DirectCast(sender, ComboBox).IsEditable Then
            PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSPRIMARY", Split(ChartRangeSortSeriesColumnsPrimary, ":").First)
        End If
    End Sub

    Private Sub ComboChartRangeSortSeriesRowsClearPrimary_Click(sender As Object, e As RoutedEventArgs)
        ChartRangeSortSeriesRowsPrimary = Nothing
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSPRIMARY", Nothing)
    End Sub

    ''' <summary>
    ''' Same key derivation for categories. An entry such as 4: North is stored as 4.
    ''' </summary>
    Private Sub ComboChartRangeSortSeriesRowsPrimary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If DirectCast(sender, ComboBox).IsEditable Then
            PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSPRIMARY", Split(ChartRangeSortSeriesRowsPrimary, ":").First)
        End If
    End Sub

    ''' <summary>
    ''' Holds the selected entry text, such as 2: Name, or Nothing when nothing is selected. It is
    ''' set by the loader and the clear handler, and read by the selection handler to derive the
    ''' tag.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortSeriesColumnsPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesColumnsPrimary", GetType(String), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesColumnsPrimary As String
        Get
            Return GetValue(_ChartRangeSortSeriesColumnsPrimary)
        End Get
        Set(value As String)
            SetValue(_ChartRangeSortSeriesColumnsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsPrimary"))
        End Set
    End Property

    ''' <summary>
    ''' Items for the primary series combo box. The instance is created once and filled by
    ''' ActiveShapes with numbered entries.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortSeriesColumnsCollectionPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesColumnsCollectionPrimary", GetType(ObservableCollection(Of String)), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesColumnsCollectionPrimary As ObservableCollection(Of String)
        Get
            Return GetValue(_ChartRangeSortSeriesColumnsCollectionPrimary)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(_ChartRangeSortSeriesColumnsCollectionPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsCollectionPrimary"))
        End Set
    End Property

    ''' <summary>
    ''' Selected primary category entry, in the same number-colon-name form as the series entry.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortSeriesRowsPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesRowsPrimary", GetType(String), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesRowsPrimary As String
        Get
            Return GetValue(_ChartRangeSortSeriesRowsPrimary)
        End Get
        Set(value As String)
            SetValue(_ChartRangeSortSeriesRowsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRowsPrimary"))
        End Set
    End Property

    Public Shared ReadOnly _ChartRangeSortSeriesRowsCollectionPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesRowsCollectionPrimary", GetType(ObservableCollection(Of String)), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesRowsCollectionPrimary As ObservableCollection(Of String)
        Get
            Return GetValue(_ChartRangeSortSeriesRowsCollectionPrimary)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(_ChartRangeSortSeriesRowsCollectionPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRowsCollectionPrimary"))
        End Set
    End Property

    ''' <summary>
    ''' Stored as the XlSortOrder number. The loader falls back to xlAscending when the tag is
    ''' missing.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortDirectionRowsPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortDirectionRowsPrimary", GetType(Core.Excel.XlSortOrder), GetType(SlidesShapes))
    Public Property ChartRangeSortDirectionRowsPrimary As Core.Excel.XlSortOrder
        Get
            Return GetValue(_ChartRangeSortDirectionRowsPrimary)
        End Get
        Set(value As Core.Excel.XlSortOrder)
            SetValue(_ChartRangeSortDirectionRowsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortDirectionRowsPrimary"))
        End Set
    End Property

    ''' <summary>
    ''' Same enum handler pattern. The sort order enum is widened to Integer for the comparison in
    ''' PickedValue.
    ''' </summary>
    Private Sub SelectChartRangeSortDirectionRowsPrimary(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ChartRangeSortDirectionRowsPrimary)
        If Not picked.HasValue Then Exit Sub
        ChartRangeSortDirectionRowsPrimary = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSDIRPRIMARY", ChartRangeSortDirectionRowsPrimary)
    End Sub

    Public Shared ReadOnly _ChartRangeSortDirectionColumnsPrimary As DependencyProperty = DependencyProperty.Register("ChartRangeSortDirectionColumnsPrimary", GetType(Core.Excel.XlSortOrder), GetType(SlidesShapes))
    Public Property ChartRangeSortDirectionColumnsPrimary As Core.Excel.XlSortOrder
        Get
            Return GetValue(_ChartRangeSortDirectionColumnsPrimary)
        End Get
        Set(value As Core.Excel.XlSortOrder)
            SetValue(_ChartRangeSortDirectionColumnsPrimary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortDirectionColumnsPrimary"))
        End Set
    End Property

    ''' <summary>
    ''' The column direction uses its own tag, SORTCHARTSERIESCOLUMNSDIRPRIMARY, separate from the
    ''' rows.
    ''' </summary>
    Private Sub SelectChartRangeSortDirectionColumnsPrimary(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ChartRangeSortDirectionColumnsPrimary)
        If Not picked.HasValue Then Exit Sub
        ChartRangeSortDirectionColumnsPrimary = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRPRIMARY", ChartRangeSortDirectionColumnsPrimary)
    End Sub

    ''' <summary>
    ''' The secondary flags are loaded only when the chart reports a secondary axis.
    ''' </summary>
    Public Shared ReadOnly _RemoveEmptyExcelChartColumnsSecondary As DependencyProperty = DependencyProperty.Register("RemoveEmptyExcelChartColumnsSecondary", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyExcelChartColumnsSecondary As Boolean
        Get
            Return GetValue(_RemoveEmptyExcelChartColumnsSecondary)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyExcelChartColumnsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyExcelChartColumnsSecondary"))
        End Set
    End Property

    Private Sub CBRemoveEmptyExcelChartColumnsSecondary_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTCOLUMNSSECONDARY", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    Public Shared ReadOnly _RemoveEmptyExcelChartRowsSecondary As DependencyProperty = DependencyProperty.Register("RemoveEmptyExcelChartRowsSecondary", GetType(Boolean), GetType(SlidesShapes))
    Public Property RemoveEmptyExcelChartRowsSecondary As Boolean
        Get
            Return GetValue(_RemoveEmptyExcelChartRowsSecondary)
        End Get
        Set(value As Boolean)
            SetValue(_RemoveEmptyExcelChartRowsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RemoveEmptyExcelChartRowsSecondary"))
        End Set
    End Property

    Private Sub CBRemoveEmptyExcelChartRowsSecondary_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = CType(sender, CheckBox)
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_REMOVEEMPTYCHARTROWSSECONDARY", cb.IsChecked.GetValueOrDefault(False).ToString)
    End Sub

    ''' <summary>
    ''' Secondary clear and selection handlers mirror the primary ones and write the SECONDARY tags.
    ''' </summary>
    Private Sub ComboChartRangeSortSeriesColumnsClearSecondary_Click(sender As Object, e As RoutedEventArgs)
        ChartRangeSortSeriesColumnsSecondary = Nothing
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSSECONDARY", Nothing)
    End Sub

    ''' <summary>
    ''' As on the primary axis, the number before the first colon is stored. Here it counts only
    ''' secondary series.
    ''' </summary>
    Private Sub ComboChartRangeSortSeriesColumnsSecondary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If DirectCast(sender, ComboBox).IsEditable Then
            PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSSECONDARY", Split(ChartRangeSortSeriesColumnsSecondary, ":").First)
        End If
    End Sub

    Private Sub ComboChartRangeSortSeriesRowsClearSecondary_Click(sender As Object, e As RoutedEventArgs)
        ChartRangeSortSeriesRowsSecondary = Nothing
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSSECONDARY", Nothing)
    End Sub

    Private Sub ComboChartRangeSortSeriesRowsSecondary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If DirectCast(sender, ComboBox).IsEditable Then
            PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSSECONDARY", Split(ChartRangeSortSeriesRowsSecondary, ":").First)
        End If
    End Sub

    ''' <summary>
    ''' The secondary selections are set to Nothing at the start of every shape load, before the
    ''' lists are rebuilt.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortSeriesColumnsSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesColumnsSecondary", GetType(String), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesColumnsSecondary As String
        Get
            Return GetValue(_ChartRangeSortSeriesColumnsSecondary)
        End Get
        Set(value As String)
            SetValue(_ChartRangeSortSeriesColumnsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsSecondary"))
        End Set
    End Property

    ''' <summary>
    ''' Items for the secondary series combo box. It stays empty when the chart has no secondary
    ''' axis.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortSeriesColumnsCollectionSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesColumnsCollectionSecondary", GetType(ObservableCollection(Of String)), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesColumnsCollectionSecondary As ObservableCollection(Of String)
        Get
            Return GetValue(_ChartRangeSortSeriesColumnsCollectionSecondary)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(_ChartRangeSortSeriesColumnsCollectionSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesColumnsCollectionSecondary"))
        End Set
    End Property

    Public Shared ReadOnly _ChartRangeSortSeriesRowsSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesRowsSecondary", GetType(String), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesRowsSecondary As String
        Get
            Return GetValue(_ChartRangeSortSeriesRowsSecondary)
        End Get
        Set(value As String)
            SetValue(_ChartRangeSortSeriesRowsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRowsSecondary"))
        End Set
    End Property

    Public Shared ReadOnly _ChartRangeSortSeriesRowsCollectionSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortSeriesRowsCollectionSecondary", GetType(ObservableCollection(Of String)), GetType(SlidesShapes))
    Public Property ChartRangeSortSeriesRowsCollectionSecondary As ObservableCollection(Of String)
        Get
            Return GetValue(_ChartRangeSortSeriesRowsCollectionSecondary)
        End Get
        Set(value As ObservableCollection(Of String))
            SetValue(_ChartRangeSortSeriesRowsCollectionSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortSeriesRowsCollectionSecondary"))
        End Set
    End Property

    ''' <summary>
    ''' Defaults to xlAscending for a missing tag, as on the primary axis.
    ''' </summary>
    Public Shared ReadOnly _ChartRangeSortDirectionRowsSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortDirectionRowsSecondary", GetType(Core.Excel.XlSortOrder), GetType(SlidesShapes))
    Public Property ChartRangeSortDirectionRowsSecondary As Core.Excel.XlSortOrder
        Get
            Return GetValue(_ChartRangeSortDirectionRowsSecondary)
        End Get
        Set(value As Core.Excel.XlSortOrder)
            SetValue(_ChartRangeSortDirectionRowsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortDirectionRowsSecondary"))
        End Set
    End Property

    ''' <summary>
    ''' Secondary direction handlers write the ROWSDIRSECONDARY and COLUMNSDIRSECONDARY tags in the
    ''' same way.
    ''' </summary>
    Private Sub SelectChartRangeSortDirectionRowsSecondary(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ChartRangeSortDirectionRowsSecondary)
        If Not picked.HasValue Then Exit Sub
        ChartRangeSortDirectionRowsSecondary = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESROWSDIRSECONDARY", ChartRangeSortDirectionRowsSecondary)
    End Sub

    Public Shared ReadOnly _ChartRangeSortDirectionColumnsSecondary As DependencyProperty = DependencyProperty.Register("ChartRangeSortDirectionColumnsSecondary", GetType(Core.Excel.XlSortOrder), GetType(SlidesShapes))
    Public Property ChartRangeSortDirectionColumnsSecondary As Core.Excel.XlSortOrder
        Get
            Return GetValue(_ChartRangeSortDirectionColumnsSecondary)
        End Get
        Set(value As Core.Excel.XlSortOrder)
            SetValue(_ChartRangeSortDirectionColumnsSecondary, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRangeSortDirectionColumnsSecondary"))
        End Set
    End Property

    Private Sub SelectChartRangeSortDirectionColumnsSecondary(sender As Object, e As RoutedEventArgs)
        Dim picked = PickedValue(sender, ChartRangeSortDirectionColumnsSecondary)
        If Not picked.HasValue Then Exit Sub
        ChartRangeSortDirectionColumnsSecondary = picked.Value
        PowerpointFunctions.WriteTag(ActiveShape, "SLIDEFAB_SORTCHARTSERIESCOLUMNSDIRSECONDARY", ChartRangeSortDirectionColumnsSecondary)
    End Sub

    ''' <summary>
    ''' Set only by ActiveSlides, from the single selected slide, and False otherwise.
    ''' </summary>
    Public Shared ReadOnly _SlideContainsThinkCellChart As DependencyProperty = DependencyProperty.Register("SlideContainsThinkCellChart", GetType(Boolean), GetType(SlidesShapes))
    Public Property SlideContainsThinkCellChart As Boolean
        Get
            Return GetValue(_SlideContainsThinkCellChart)
        End Get
        Set(value As Boolean)
            SetValue(_SlideContainsThinkCellChart, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideContainsThinkCellChart"))
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the address passes for the current export mode; otherwise it returns
    ''' status -1 with a message from the control's resources. Any exception during the checks,
    ''' including a Nothing address reaching Contains, is caught and also gives Nothing.
    ''' </summary>
    Public Function CustomRangeValidity_ShapeSource() As Tuple(Of ReferenceEdit.StatusItem, String)
        Try
            Select Case ActiveShapeExportMode
                Case SM_Shape.SM_ExportMode.Shape
                    ' Shape mode: the address must be a range whose Value2 names a shape in the
                    ' workbook. An unresolved range, or a value that matches no shape, gives the
                    ' false reference message.
                    Dim sourceRange As Core.Excel.Range = RangeFunctions.GetRangeFromString(WB, ShapeSourceAddress)
                    If IsNothing(sourceRange) OrElse IsNothing(RangeFunctions.GetShapeFromString(WB, sourceRange.Value2)) Then
                        Return New Tuple(Of ReferenceEdit.StatusItem, String)(-1, CStr(TryFindResource("ReferenceEditShapeWarningFalseReference")))
                    End If
                Case SM_Shape.SM_ExportMode.ExcelChart
                    ' Excel chart mode: the address must contain ! and resolve to a chart. An
                    ' address ending in ! skips the uniqueness test; any other must name a unique
                    ' shape, so Sheet1!Chart 1 is rejected when two shapes share that name.
                    If Not ShapeSourceAddress.Contains("!") OrElse IsNothing(RangeFunctions.GetChartFromString(WB, ShapeSourceAddress)) Then
                        Return New Tuple(Of ReferenceEdit.StatusItem, String)(-1, CStr(TryFindResource("ReferenceEditExcelChartFalseReference")))
                    ElseIf Not ShapeSourceAddress.EndsWith("!") AndAlso Not RangeFunctions.IsShapeUnique(WB, ShapeSourceAddress) Then
                        Return New Tuple(Of ReferenceEdit.StatusItem, String)(-1, CStr(TryFindResource("ReferenceEditExcelChartReferenceNotUnique")))
                    End If
                Case Else
                    ' Other modes: an address containing ! that resolves to a chart gets the
                    ' chart-not-selected message. Any other address passes this check.
                    If ShapeSourceAddress.Contains("!") AndAlso Not IsNothing(RangeFunctions.GetChartFromString(WB, ShapeSourceAddress)) Then
                        Return New Tuple(Of ReferenceEdit.StatusItem, String)(-1, CStr(TryFindResource("ReferenceEditExcelChartNotSelected")))
                    End If
            End Select
        Catch ex As Exception
        End Try

        ' Reached when no case returned a status, or after an exception was caught.
        Return Nothing
    End Function
End Class
