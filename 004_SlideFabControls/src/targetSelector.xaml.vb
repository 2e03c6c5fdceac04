' Runs a preflight of the active PowerPoint presentation against an Excel workbook, shows the
' findings as a tree of slides, shapes and findings, and lets a click on a row jump to the
' matching slide, shape and worksheet range. RunAnalysis_Click opens a busy dialog on its own STA
' thread and calls AutomationMaker.PreFlight. It then groups the results per slide ID and shape ID
' through CollectPFSlides and CollectPFShapes, and publishes them through A_Slides and
' ErrorStringFilterCollection. The filter properties raise TreeViewItemVisible so the rows fetch a
' new predicate. closeSignal is the only link between the analysis and the busy thread.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports SlideFabLogic
Imports RenleDex
Imports GarveVio.PowerpointFunctions
Imports GarveVio.RangeFunctions
Imports GarveVio.MiscFunctions
Imports GarveVio.ApplicationFunctions
Imports GarveVio.MarshalHelper

Partial Public Class Preflight
    Inherits RenleDex.UserControlLocalizable
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Shadows the base event so the bindings on this control, which is its own DataContext, get
    ''' the notifications raised by the setters and by FilterChanged.
    ''' </summary>
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Set only while the busy dialog is open on the helper thread; ThreadStartingpoint clears it
    ''' after ShowDialog returns, and RunAnalysis_Click checks it to detect a dialog left from an
    ''' earlier run.
    ''' </summary>
    Private busyWindow As BusyWindow
    ''' <summary>
    ''' Read by the busy dialog through the lambda handed over in ThreadStartingpoint; setting it
    ''' True is how the UI thread asks that dialog to close.
    ''' </summary>
    Private closeSignal As Boolean
    Private newWindowThread As System.Threading.Thread

    Public Delegate Sub SomeSub()

    Public Property LicenseValidation As LicenseValidation

    Public Property OpenWorkbookNames() As ObservableCollection(Of String)

    ''' <summary>
    ''' Resolves the workbook anew on each read through WBCallBack, so two reads can differ; with no
    ''' callback assigned it yields Nothing, which the handlers treat as no workbook.
    ''' </summary>
    Public ReadOnly Property WB As Excel.Workbook
        Get
            If Not IsNothing(WBCallBack) Then
                Return WBCallBack.Invoke()
            End If
            Return Nothing
        End Get
    End Property


    Public Property WBCallBack As GarveVio.ExcelCallBackHelper.GetWorkbookDelegate


    Public Property PPT() As PowerPoint.Application


    Public Property ActivePresentation() As PowerPoint.Presentation

    ''' <summary>
    ''' Handed to AutomationMaker together with the PowerPoint version when an analysis starts.
    ''' </summary>
    Public IsAtLeastPowerPoint365or2019 As Boolean

    ''' <summary>
    ''' Registered without metadata, so there is no change callback and the property setter raises
    ''' PropertyChanged itself.
    ''' </summary>
    Public Shared ReadOnly _A_Slides As DependencyProperty =
        DependencyProperty.Register("A_Slides", GetType(List(Of A_Slide)), GetType(Preflight))

    ''' <summary>
    ''' Defaults to False, so every row is shown until the check box is ticked; FilterChanged covers
    ''' writes that bypass the setter.
    ''' </summary>
    Public Shared ReadOnly _ShowErrorsOnly As DependencyProperty =
        DependencyProperty.Register("ShowErrorsOnly", GetType(Boolean), GetType(Preflight), New PropertyMetadata(False, AddressOf FilterChanged))

    ''' <summary>
    ''' Defaults to Nothing; an empty or missing value means TreeViewItemVisible applies no error
    ''' key filter.
    ''' </summary>
    Public Shared ReadOnly _ErrorStringFilterValue As DependencyProperty =
        DependencyProperty.Register("ErrorStringFilterValue", GetType(String), GetType(Preflight), New PropertyMetadata(Nothing, AddressOf FilterChanged))

    ''' <summary>
    ''' Has no change callback, so only writes through the setter notify the bindings.
    ''' </summary>
    Public Shared ReadOnly _ErrorStringFilterCollection As DependencyProperty =
    DependencyProperty.Register("ErrorStringFilterCollection", GetType(List(Of String)), GetType(Preflight))

    Public Property A_Slides() As List(Of A_Slide)
        Get
            Return GetValue(_A_Slides)
        End Get
        Set(value As List(Of A_Slide))
            SetValue(_A_Slides, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("A_Slides"))
        End Set
    End Property


    Public Property ShowErrorsOnly() As Boolean
        Get
            Return CBool(GetValue(_ShowErrorsOnly))
        End Get
        Set(value As Boolean)
            SetValue(_ShowErrorsOnly, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShowErrorsOnly"))
            ' TreeViewItemVisible is computed, so it must be announced by hand after any filter
            ' input changes, or the rows keep the old predicate.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TreeViewItemVisible"))
        End Set
    End Property


    Public Property ErrorStringFilterValue() As String
        Get
            Return CStr(GetValue(_ErrorStringFilterValue))
        End Get
        Set(value As String)
            SetValue(_ErrorStringFilterValue, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ErrorStringFilterValue"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TreeViewItemVisible"))
        End Set
    End Property


    Public Property ErrorStringFilterCollection() As List(Of String)
        Get
            Return GetValue(_ErrorStringFilterCollection)
        End Get
        Set(value As List(Of String))
            SetValue(_ErrorStringFilterCollection, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ErrorStringFilterCollection"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TreeViewItemVisible"))
        End Set
    End Property

    Private Shared Sub FilterChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The check box and the combo box write the dependency properties past the setters.
        DirectCast(d, Preflight).RaiseTreeViewItemVisibleChanged()
    End Sub

    ''' <summary>
    ''' Shared by FilterChanged, whose static context cannot raise the instance event directly.
    ''' </summary>
    Private Sub RaiseTreeViewItemVisibleChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TreeViewItemVisible"))
    End Sub

    ''' <summary>
    ''' The filter the tree rows apply (PreflightTreeViewItemVisibleConverter): a slide, shape or
    ''' finding row stays visible when it has an error or ShowErrorsOnly is off, and when no error
    ''' key is picked or its error keys hold the picked one. A new instance per change makes the
    ''' bindings evaluate again.
    ''' </summary>
    Public ReadOnly Property TreeViewItemVisible As Func(Of Object, Boolean)
        Get
            ' The filter values are copied into locals so the returned function keeps the state of
            ' this moment. Example: with errors only on and the filter "X", an item with HasError
            ' True whose error list holds "X" stays visible, and one without "X" is hidden.
            Dim errorsOnly As Boolean = ShowErrorsOnly
            Dim filterValue As String = ErrorStringFilterValue
            Return Function(item) (Not errorsOnly OrElse item.HasError) AndAlso
                (String.IsNullOrEmpty(filterValue) OrElse DirectCast(item.GetErrorString, List(Of String)).Contains(filterValue))
        End Get
    End Property


    ''' <summary>
    ''' Sets DataContext to the control itself so the XAML binds to these properties, and hands the
    ''' locale and license to the Notifications part.
    ''' </summary>
    Public Sub New(ByVal locale As String, p As PowerPoint.Presentation, ByRef licenseValidation As LicenseValidation)
        MyBase.New(locale)
        ' This call is required by the designer.
        Me.InitializeComponent()
        Me.ActivePresentation = p
        Me.DataContext = Me
        Me.LicenseValidation = licenseValidation
        Me.Notifications.Locale = locale
        Me.Notifications.LicenseValidation = licenseValidation
        ' The localization converter in the resources needs this control as host before any row is
        ' rendered.
        DirectCast(Resources("ErrorStringLocalization"), ErrorStringLocalizationStringConverter).Host = Me
        ' Empty lists, not Nothing, give the tree and the combo box something to bind to before
        ' the first analysis.
        A_Slides = New List(Of A_Slide)
        Me.ErrorStringFilterCollection = New List(Of String)
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Keeps the Notifications part on the same locale as the control whenever the locale changes.
    ''' </summary>
    Public Overloads Property Locale As String
        Get
            Return MyBase.Locale
        End Get
        Set(value As String)
            MyBase.Locale = value
            Me.Notifications.Locale = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on the helper thread and sets that thread's UI culture first, so the dialog's localized
    ''' text follows the notifications locale. ShowDialog blocks this thread until closeSignal makes
    ''' the dialog close.
    ''' </summary>
    Private Sub ThreadStartingpoint()
        System.Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.GetCultureInfo(Me.Notifications.Locale)
        busyWindow = New BusyWindow(Notifications.Locale, Function() closeSignal) With {
            .Text = CStr(TryFindResource("PreflightInProgress"))
        }
        busyWindow.ShowDialog()
        busyWindow = Nothing
    End Sub


    Private Sub RunAnalysis_Click(sender As Object, e As RoutedEventArgs)
        ' Reset before a new dialog starts; a leftover True from the last run would close the new
        ' dialog at once.
        closeSignal = False

        ' Without a workbook nothing starts, not even the busy dialog.
        If IsNothing(Me.WB) Then
            System.Windows.MessageBox.Show(FindResource("MakePreparationWorkbookMissing"))
            Exit Sub
        End If

        ' A dialog still open from an earlier run has its thread aborted, and any exception from
        ' that is swallowed.
        If Not IsNothing(busyWindow) Then
            Try
                newWindowThread.Abort()
            Catch ex As Exception

            End Try
        End If

        newWindowThread = New System.Threading.Thread(AddressOf ThreadStartingpoint)
        ' WPF windows need an STA thread; as a background thread it does not keep the process
        ' alive.
        newWindowThread.SetApartmentState(System.Threading.ApartmentState.STA)
        newWindowThread.IsBackground = True
        newWindowThread.Start()

        Dim am As New AutomationMaker(Me.PPT.Version, Me.IsAtLeastPowerPoint365or2019, Me.LicenseValidation, False)

        ' While Excel is editing a cell, the preflight is skipped and the just-started busy dialog
        ' is closed before the warning appears.
        If GarveVio.ApplicationFunctions.IsEditing(Me.WB.Application) Then
            closeSignal = True
            MsgBox(FindResource("ExcelFormulaBarWarning"))
            Exit Sub
        End If

        Try
            Dim PFPresentations = am.PreFlight(Me.ActivePresentation, Me.WB, False)
            Dim A_Slides As New List(Of A_Slide)
            ' Each slide gets a row in presentation order, including slides without findings; No
            ' holds the slide index used later to select it.
            For Each slide As PowerPoint.Slide In Me.ActivePresentation.Slides

                Dim newAslide As New A_Slide With {
                    .No = slide.SlideIndex,
                    .PFSlideLoops = New ObservableCollection(Of PF_SlideLoop)(CollectPFSlides(PFPresentations, slide.SlideID))
                }

                For Each shape As PowerPoint.Shape In slide.Shapes

                    Dim newAshape As New A_Shape(newAslide) With {
                        .ID = shape.Id,
                        .Name = shape.Name
                    }
                    ' Findings are matched by slide ID and shape ID, not by index.
                    newAshape.PFShapes = New ObservableCollection(Of PF_Shape)(CollectPFShapes(PFPresentations, slide.SlideID, shape.Id))

                    ' The back link from finding to shape row lets the click handler find the
                    ' shape's slide and ID from a clicked finding.
                    newAshape.PFShapes.ToList.ForEach(Sub(pfshape) pfshape.AShape = newAshape)

                    ' Shapes without findings are left out, which is what lets the click handler
                    ' call First on PFShapes.
                    If newAshape.PFShapes.Count > 0 Then newAslide.Shapes.Add(newAshape)

                Next
                A_Slides.Add(newAslide)

            Next

            ' The whole list is built first and assigned once, so the bindings refresh a single
            ' time.
            Me.A_Slides = A_Slides

            ' Distinct, sorted error keys over all slides feed the filter combo box; slides
            ' reporting B, A and A give A, B.
            Me.ErrorStringFilterCollection = (From sl In Me.A_Slides From errstring In sl.GetErrorString Select errstring).Distinct.OrderBy(Function(a) a).ToList
        Catch
            Throw
        Finally
            ' Closes the busy dialog whether the preflight succeeds or throws; the exception still
            ' reaches the caller.
            closeSignal = True
        End Try

    End Sub

    ''' <summary>
    ''' Searches every preflight presentation for slide loops with this slide ID, flattens their
    ''' slides' shapes, and keeps the in-scope ones with this shape ID, so one shape may collect
    ''' findings from several loops.
    ''' </summary>
    Public Function CollectPFShapes(ByVal PFPresentations As List(Of PF_Presentation), ByVal slideID As Integer, ByVal shapeID As Integer) As List(Of PF_Shape)
        Return PFPresentations.SelectMany(Of PF_Shape)(
                                      Function(pf)
                                          Return pf.PFSlideLoops.Where(Function(sll) sll.SlideID = slideID).SelectMany(
                                              Function(sll)
                                                  Return sll.PFSlides.SelectMany(Function(sl)
                                                                                    Return sl.PFShapes
                                                                                End Function)

                                              End Function)
                                      End Function).Where(Function(sh) sh.InScope And sh.ShapeID = shapeID).ToList

    End Function

    ''' <summary>
    ''' Gathers the slide loops with this slide ID from every preflight presentation.
    ''' </summary>
    Public Function CollectPFSlides(ByVal PFPresentations As List(Of PF_Presentation), ByVal slideID As Integer) As List(Of PF_SlideLoop)
        Return PFPresentations.SelectMany(Of PF_SlideLoop)(
                                      Function(pf)
                                          Return pf.PFSlideLoops
                                      End Function).Where(Function(sll) sll.SlideID = slideID).ToList

    End Function

    Private Sub PreFlightObservationItemClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim item = DirectCast(sender, TreeViewItem)
        Dim myFrameworkElement As FrameworkElement = TryCast(e.Source, FrameworkElement)
        ' A click on the element named Expander only expands or collapses the row, so it does not
        ' navigate.
        If IsNothing(myFrameworkElement) OrElse myFrameworkElement.Name <> "Expander" Then
            Dim source As DependencyObject = e.OriginalSource
            ' Climbs the visual tree from the clicked element to the nearest row.
            While source.GetType().IsAssignableFrom(GetType(TreeViewItem)) = False
                source = VisualTreeHelper.GetParent(source)
            End While

            If Not IsNothing(item) AndAlso Not IsNothing(source) Then
                ' The mouse event bubbles through the ancestor rows too, so only the innermost row
                ' acts; otherwise a finding click would also run for its shape and slide.
                If item.Equals(TryCast(source, TreeViewItem)) Then

                    Dim workbook = Me.WB
                    If item.DataContext.GetType.IsAssignableFrom(GetType(A_Slide)) Then
                        Dim slide = DirectCast(item.DataContext, A_Slide)
                        ActivePresentation.Slides(slide.No).Select()

                        ' For a non-numeric loop count, the slide's tag holds the address of the
                        ' count cell, which is then shown and highlighted in the workbook.
                        If Not IsNothing(workbook) AndAlso slide.ErrorLoopCountNotNumeric Then
                            Dim strVar = ReadTag(ActivePresentation.Slides(slide.No), "SLIDEFAB_SLIDELOOPCOUNT")
                            If Not String.IsNullOrEmpty(strVar) Then
                                Dim rng = GetRangeFromString(Me.WB, strVar)
                                ScrollToRange(workbook, rng, True)
                                GarveVio.RangeFunctions.HighliteRange(rng)
                            End If
                        End If

                    Else
                        'Only shape may have reference to Excel range
                        Dim newAShape As A_Shape = Nothing
                        Dim oldPFShape As PF_Shape = Nothing
                        If item.DataContext.GetType.IsAssignableFrom(GetType(PF_Shape)) Then
                            oldPFShape = DirectCast(item.DataContext, PF_Shape)
                            If Not IsNothing(oldPFShape) Then
                                newAShape = oldPFShape.AShape
                            End If
                        ElseIf item.DataContext.GetType.IsAssignableFrom(GetType(A_Shape)) Then
                            newAShape = DirectCast(item.DataContext, A_Shape)
                        End If

                        If Not IsNothing(newAShape) Then
                            ' The slide is selected first so the shape can then be selected on it.
                            ActivePresentation.Slides(newAShape.ASlide.No).Select()
                            Dim shape = FindShapeById(ActivePresentation.Slides(newAShape.ASlide.No), newAShape.ID)
                            If Not IsNothing(shape) Then
                                ReTryUntilSuccess(Sub() shape.Select(), Nothing, 20, 10)
                            End If


                            ' Uses the clicked finding, or the shape's first one when the shape row
                            ' was clicked. First cannot fail here, because only shapes with at
                            ' least one finding are listed.
                            Dim shownPFShape As PF_Shape = If(oldPFShape, newAShape.PFShapes.First)
                            If Not IsNothing(workbook) AndAlso Not String.IsNullOrEmpty(shownPFShape.SourceRangeAddress) Then
                                Dim rng = GetRangeFromString(Me.WB, shownPFShape.SourceRangeAddress)
                                ScrollToRange(workbook, rng, True)

                                ' Only for a finding row: the finding's presentation value and
                                ' loop value are written into the model base and loop iterator
                                ' cells. The workbook then shows the figures of that very
                                ' iteration before the source range is highlighted.
                                If Not IsNothing(oldPFShape) Then
                                    Dim modelbaserangestring = ReadTag(ActivePresentation, "SLIDEFAB_MODELBASE")
                                    Dim slideloopiteratorrangestring = ReadTag(ActivePresentation.Slides(newAShape.ASlide.No), "SLIDEFAB_SLIDELOOPITERATOR")
                                    Dim modelbaserange = GetRangeFromString(Me.WB, modelbaserangestring)
                                    Dim slideloopiteratorrange = GetRangeFromString(Me.WB, slideloopiteratorrangestring)
                                    If Not IsNothing(modelbaserange) AndAlso Not IsNothing(oldPFShape.Slide.SlideLoop.Presentation.Var) Then
                                        modelbaserange.Value(Type.Missing) = oldPFShape.Slide.SlideLoop.Presentation.Var
                                    End If
                                    If Not IsNothing(slideloopiteratorrange) AndAlso Not IsNothing(oldPFShape.Slide.LoopValue) Then
                                        slideloopiteratorrange.Value(Type.Missing) = oldPFShape.Slide.LoopValue
                                    End If
                                    workbook.Application.Calculate()
                                    workbook.Application.Calculate()
                                    ' A refresh happens only when the workbook has pivot tables or
                                    ' connections and the tag equals the text of False; a missing
                                    ' tag leaves it skipped.
                                    If GarveVio.PivotTableFunctions.WbHasPivotTables(Me.WB) Or Me.WB.Connections.Count > 0 Then
                                        If False.ToString = ReadTag(ActivePresentation, "SLIDEFAB_DISABLEREFRESH") Then
                                            Me.WB.RefreshAll()
                                            workbook.Application.Calculate()
                                            workbook.Application.Calculate()
                                        End If
                                    End If
                                End If
                                GarveVio.RangeFunctions.HighliteRange(rng)
                            End If

                        End If

                    End If

                    ' Brings Excel to the front for any row type, then releases the COM reference
                    ' to the Application object taken here.
                    If Not IsNothing(workbook) Then
                        Dim app = workbook.Application
                        AppActivateWrapper(app)
                        Release(app)
                    End If
                End If

            End If
        End If

    End Sub

    Private Sub ClearFilter_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing counts as no key filter, and the write also triggers FilterChanged through the
        ' dependency property.
        Me.ErrorStringFilterValue = Nothing
    End Sub
End Class
