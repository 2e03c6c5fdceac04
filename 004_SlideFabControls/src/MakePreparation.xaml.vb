' Drives one production run of a PowerPoint presentation against an Excel workbook from a WPF
' window, and shows its progress, its errors and its output. Start_Click creates a shared
' AutomationMaker and runs Make in one of two ways: in Safe Mode it runs synchronously on the UI
' thread, and otherwise it runs as a task whose continuation restores state afterwards. Run state
' lives in the shared ProductionMode and ErrorCount and in AutomationMaker.Abort. The computed
' properties (CanBeStarted, CanBeStopped, IsStopping, SafeModeAndRunning, WindowCanBeClosed,
' OutputButtonVisibility, RanWithErrors) derive from these, so every change to them is followed by
' raising PropertyChanged for the whole set. A temporary output presentation is opened as an
' untitled copy and its file deleted, either on request or when the window closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32
Imports RenleDex
Imports GarveVio
Imports GarveVio.AltaVel
Imports SlideFabLogic

Partial Public Class MakePreparation
    Inherits WindowLocalizable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared across all instances of this window and true while a run is in progress.
    ''' PresentationOpenCallback clears it around Presentations.Open, so during that call all
    ''' derived state reads as not running.
    ''' </summary>
    Public Shared Property ProductionMode As Boolean = False
    ''' <summary>
    ''' Shared counter that is reset in the constructor and at each start. After a run it is set to
    ''' the log's error count plus its fatal count, and RanWithErrors is true only when it is above
    ''' zero.
    ''' </summary>
    Public Shared Property ErrorCount As Integer = 0

    Private _WB As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Source of PPT and of the slide size, and the presentation that Make hands to
    ''' AutomationMaker. Closed sets it to Nothing.
    ''' </summary>
    Private _pres As Presentation

    Private _log As HSLogger
    ''' <summary>
    ''' Passed unchanged to each new AutomationMaker in Start_Click.
    ''' </summary>
    Private m_isAtLeastOffice365or2019 As Boolean

    Public Property LicenseValidation As LicenseValidation

    ''' <summary>
    ''' Re-derived from _pres on every read, so it returns Nothing once Closed has released _pres.
    ''' </summary>
    Public ReadOnly Property PPT As Microsoft.Office.Interop.PowerPoint.Application
        Get
            If IsNothing(_pres) Then
                PPT = Nothing
            Else
                PPT = _pres.Application
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each dependency property below follows the same pattern: the CLR setter stores the value
    ''' with SetValue and also raises the INotifyPropertyChanged event. A binding that writes the
    ''' dependency property directly bypasses this setter, so such a write raises no PropertyChanged
    ''' from this class.
    ''' </summary>
    Public Shared ReadOnly _PresentationWidth As DependencyProperty = DependencyProperty.Register("PresentationWidth", GetType(Single), GetType(MakePreparation))
    Public Property PresentationWidth As Single
        Set
            SetValue(_PresentationWidth, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PresentationWidth"))
        End Set
        Get
            PresentationWidth = GetValue(_PresentationWidth)
        End Get
    End Property

    Public Shared ReadOnly _PresentationHeight As DependencyProperty = DependencyProperty.Register("PresentationHeight", GetType(Single), GetType(MakePreparation))
    Public Property PresentationHeight As Single
        Set
            SetValue(_PresentationHeight, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PresentationHeight"))
        End Set
        Get
            PresentationHeight = GetValue(_PresentationHeight)
        End Get
    End Property

    ''' <summary>
    ''' Height divided by width of the slide, for example 540 / 960 = 0.5625. SourceInitialized uses
    ''' it to size the preview column.
    ''' </summary>
    Public Shared ReadOnly _PreviewRelativeHeight As DependencyProperty = DependencyProperty.Register("PreviewRelativeHeight", GetType(Single), GetType(MakePreparation))
    Public Property PreviewRelativeHeight As Single
        Set
            SetValue(_PreviewRelativeHeight, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PreviewRelativeHeight"))
        End Set
        Get
            PreviewRelativeHeight = GetValue(_PreviewRelativeHeight)
        End Get
    End Property

    ''' <summary>
    ''' The constructor forces this to True and disables the checkbox when the model base or
    ''' variants address is missing.
    ''' </summary>
    Public Shared ReadOnly _RunCurrentItemOnly As DependencyProperty = DependencyProperty.Register("RunCurrentItemOnly", GetType(Boolean), GetType(MakePreparation))
    Public Property RunCurrentItemOnly As Boolean
        Set
            SetValue(_RunCurrentItemOnly, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunCurrentItemOnly"))
        End Set
        Get
            RunCurrentItemOnly = GetValue(_RunCurrentItemOnly)
        End Get
    End Property

    Public Shared ReadOnly _RunCurrentItemOnlyEnabled As DependencyProperty = DependencyProperty.Register("RunCurrentItemOnlyEnabled", GetType(Boolean), GetType(MakePreparation))
    Public Property RunCurrentItemOnlyEnabled As Boolean
        Set
            SetValue(_RunCurrentItemOnlyEnabled, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RunCurrentItemOnlyEnabled"))
        End Set
        Get
            RunCurrentItemOnlyEnabled = GetValue(_RunCurrentItemOnlyEnabled)
        End Get
    End Property

    ''' <summary>
    ''' Chooses between a synchronous run on the UI thread (True) and a run on a separate task
    ''' (False).
    ''' </summary>
    Public Shared ReadOnly _SafeMode As DependencyProperty = DependencyProperty.Register("SafeMode", GetType(Boolean), GetType(MakePreparation))
    Public Property SafeMode As Boolean
        Set
            SetValue(_SafeMode, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeMode"))
        End Set
        Get
            SafeMode = GetValue(_SafeMode)
        End Get
    End Property

    Public Shared ReadOnly _SafeModeEnabled As DependencyProperty = DependencyProperty.Register("SafeModeEnabled", GetType(Boolean), GetType(MakePreparation))
    Public Property SafeModeEnabled As Boolean
        Set
            SetValue(_SafeModeEnabled, Value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeModeEnabled"))
        End Set
        Get
            SafeModeEnabled = GetValue(_SafeModeEnabled)
        End Get
    End Property

    ''' <summary>
    ''' Visible only when an output path is present and no run is in progress.
    ''' </summary>
    Public ReadOnly Property OutputButtonVisibility As Visibility
        Get
            If Statistics.ActualOutputPresentationPath <> Nothing AndAlso CanBeStarted Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared, and replaced by a new instance on every start. Closed releases it and sets it to
    ''' Nothing, which is why the continuation and the state properties test it for Nothing.
    ''' </summary>
    Public Shared Property AutomationMaker As AutomationMaker

    Public Property WB As Microsoft.Office.Interop.Excel.Workbook
        Get
            Return _WB
        End Get
        Set(value As Microsoft.Office.Interop.Excel.Workbook)
            _WB = value
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent must run before Notifications is touched. Setting DataContext to Me
    ''' makes the XAML bindings resolve against the properties of this window. The closing burst of
    ''' PropertyChanged events makes the bindings read the derived state with ProductionMode and
    ''' ErrorCount as they stand.
    ''' </summary>
    Public Sub New(locale As String, AM As Automation, p As Presentation, ByVal licenseValidation As LicenseValidation, ByVal wb As Microsoft.Office.Interop.Excel.Workbook, ByVal log As HSLogger, isAtLeastOffice365or2019 As Boolean)
        MyBase.New(locale)
        InitializeComponent()
        _pres = p
        _log = log
        _WB = wb
        m_isAtLeastOffice365or2019 = isAtLeastOffice365or2019
        Me.Notifications.Locale = locale
        ' Trim() = Nothing also treats a whitespace-only address as missing. For example, "  "
        ' trims to an empty string, which VB compares equal to Nothing.
        If IsNothing(AM.ModelBaseAddress) OrElse IsNothing(AM.VariantsAddress) OrElse AM.ModelBaseAddress.Trim() = Nothing OrElse AM.VariantsAddress.Trim() = Nothing Then
            RunCurrentItemOnly = True
            RunCurrentItemOnlyEnabled = False
        Else
            RunCurrentItemOnlyEnabled = True
        End If
        SafeModeEnabled = True
        PresentationHeight = p.PageSetup.SlideHeight
        PresentationWidth = p.PageSetup.SlideWidth
        ' Guards the division. A 960 × 540 slide gives 0.5625, and a width of 0 falls back to 1.
        If PresentationWidth > 0 Then
            PreviewRelativeHeight = PresentationHeight / PresentationWidth
        Else
            PreviewRelativeHeight = 1
        End If
        Statistics.Clear()
        ' Captures the dispatcher of the thread that builds this window, so that Statistics can
        ' post its updates there during a run.
        Statistics.UIDispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Me.Notifications.LicenseValidation = licenseValidation
        Me.LicenseValidation = licenseValidation
        DataContext = Me
        ' ErrorCount is shared, so it can still hold the count from an earlier window until it is
        ' reset here.
        ErrorCount = 0
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RanWithErrors"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStarted"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStopped"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeModeAndRunning"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsStopping"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowCanBeClosed"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputButtonVisibility"))
    End Sub 'New

    ''' <summary>
    ''' Shadows the base property so that Notifications always gets the same locale as the window.
    ''' </summary>
    Public Shadows Property Locale As String
        Get
            Return MyBase.Locale
        End Get
        Set(value As String)
            MyBase.Locale = value
            Me.Notifications.Locale = value
        End Set
    End Property

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' The same button starts a run when none is active, or asks to abort one that can be stopped.
    ''' While a run is already stopping, a click only refreshes the state.
    ''' </summary>
    Private Sub Start_Click(sender As Object, e As RoutedEventArgs)
        If CanBeStarted Then
            If IsNothing(WB) Then
                System.Windows.MessageBox.Show(CStr(FindResource("MakePreparationWorkbookMissing")))
            Else
                ' Set before anything else so that CanBeStarted is false for the whole run,
                ' including the Safe Mode path that blocks this thread.
                ProductionMode = True
                Dim currentPPT = _pres.Application
                AutomationMaker = New AutomationMaker(currentPPT.Version, m_isAtLeastOffice365or2019, LicenseValidation, False)
                ' The run opens output presentations through this callback, using the PowerPoint
                ' application captured on this thread.
                AutomationMaker.PresentationOpenCallback =
                    Sub(filename)
                        ProductionMode = False
                        currentPPT.Presentations.Open(filename, MsoTriState.msoFalse, MsoTriState.msoTrue, MsoTriState.msoTrue)
                        ProductionMode = True
                    End Sub

                AutomationMaker.OutputPresentationPartitionSizeInSlides = My.Settings.OutputPresentationPartitionSizeInSlides

                ' Must come before Statistics.Clear, because DiscardTempPresentation finds the
                ' previous temporary output through the path stored in Statistics.
                DiscardTempPresentation()
                Statistics.Clear()
                ' These background checks are paused for the run and switched back on by both
                ' branches afterwards.
                ReferenceEdit.RangeCheckRunning = False
                RangeValidityCheck.RefreshRunning = False
                PathSelect.FileChecking = False
                ErrorCount = 0
                ' Resets the counters so that the ErrorCount computed after the run reflects this
                ' run only.
                _log.ResetCounters()

                ' Read here on the UI thread, because dependency property values may only be read
                ' on the thread that owns the window, and the task below runs elsewhere.
                Dim tempRunCurrentItemOnly As Boolean = RunCurrentItemOnly

                If SafeMode Then
                    ' Announces the running state before Make blocks this thread. The empty
                    ' Background-priority Invoke then gives the dispatcher a chance to render it.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RanWithErrors"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeModeAndRunning"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStarted"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStopped"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsStopping"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowCanBeClosed"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputButtonVisibility"))
                    Dispatcher.Invoke(Sub()
                                      End Sub, System.Windows.Threading.DispatcherPriority.Background) ' This button Click handler is in execution on the Dispatcher Thread. Therefore some things, like the PropertyChanged event handler for the CancelButton, won't be processed.
                    ' Don't Yield the UI Thread here, otherwise the SlideFabPane will notice that the Make Routine completes and will issue a "Change Screen"!!!
                    ' You have to run the processing loop on the same thread, otherwise strange call mixups may happen, for the PPT instance.
                    Me.Make(tempRunCurrentItemOnly)

                    ' We made it so the UI stayed responsive, therefore we need to update the ErrorCount here again.
                    ErrorCount = _log.ErrorCount + _log.FatalCount

                    ' Restores the idle state after the blocking run. The common refresh at the
                    ' end of this handler then publishes it.
                    ProductionMode = False
                    AutomationMaker.Abort = False
                    PathSelect.FileChecking = True
                    RangeValidityCheck.RefreshRunning = True
                    ReferenceEdit.RangeCheckRunning = True
                Else
                    ' Start_Click returns immediately in this branch. The refresh at its end
                    ' therefore shows the running state, and the continuation later shows the
                    ' finished state.
                    Dim current_task As System.Threading.Tasks.Task(Of Boolean) = GarveVio.ThreadHelper.RunSTAThread(Of Boolean)(Function() Me.Make(tempRunCurrentItemOnly))

                    ' Mirrors the Safe Mode cleanup. It clears ProductionMode and Abort, takes the
                    ' error count from the log, announces the whole state set, and re-enables the
                    ' paused checks.
                    current_task.ContinueWith(
                        Sub()
                            ProductionMode = False
                            ' The window can close while a run is stopping, because CanBeStopped
                            ' is false once Abort is set, and Closed then sets AutomationMaker and
                            ' _log to Nothing before this continuation runs.
                            If Not IsNothing(AutomationMaker) Then
                                AutomationMaker.Abort = False
                            End If
                            If Not IsNothing(_log) Then ErrorCount = _log.ErrorCount + _log.FatalCount
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RanWithErrors"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStopped"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsStopping"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStarted"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeModeAndRunning"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowCanBeClosed"))
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputButtonVisibility"))
                            PathSelect.FileChecking = True
                            RangeValidityCheck.RefreshRunning = True
                            ReferenceEdit.RangeCheckRunning = True

                            ' We need to bring the PPT instance to the foreground, since the evil RaiseProp... towards XAML must be done on the main
                            ' UI thread. Otherwise you get evil strange COM exceptions. But then, the evil Excel "eats focus",
                            ' and bring himself to foreground. We need to bring PPT to foreground again. But, it is also EVIL!
                            '
                            ' This only works because we have the originating PPT.Application object from the original UI thread available here, and authennticated,
                            ' although we will be called from the CLR thread pool.
                            Try
                                ' Activates the process that owns the PowerPoint window. Any
                                ' failure, such as the window having gone away, is ignored.
                                AppActivate(ApplicationFunctions.GetWindowThreadProcessId(currentPPT.HWND))
                            Catch ex As Exception
                            End Try
                        End Sub)
                End If

            End If
        ElseIf CanBeStopped Then
            ' Only a Yes sets Abort. CanBeStopped then turns false and IsStopping true until the
            ' run ends.
            If System.Windows.MessageBox.Show(CStr(FindResource("MakePreparationConfirmAbortMessage")), CStr(FindResource("MakePreparationConfirmAbortTitle")), MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                AutomationMaker.Abort = True
            End If
        End If
        ' Runs after every branch, so the button and the other controls reflect the new state
        ' whether a run started, was refused or was asked to abort.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RanWithErrors"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStarted"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanBeStopped"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SafeModeAndRunning"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsStopping"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WindowCanBeClosed"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputButtonVisibility"))

    End Sub

    ''' <summary>
    ''' Passes the presentation, the workbook, the flag, the log and this window's Dispatcher to the
    ''' shared AutomationMaker. The Boolean result fits the Task(Of Boolean) of RunSTAThread, and
    ''' neither caller reads it.
    ''' </summary>
    Private Function Make(runCurrentItemOnly As Boolean) As Boolean
        AutomationMaker.Make(_pres, WB, runCurrentItemOnly, _log, Dispatcher, Nothing)
        Return False
    End Function

    Public ReadOnly Property SafeModeAndRunning As Boolean
        Get
            Return ProductionMode AndAlso SafeMode
        End Get
    End Property

    Public ReadOnly Property CanBeStarted As Boolean
        Get
            Return Not ProductionMode
        End Get
    End Property

    ''' <summary>
    ''' Also stays false while an unsaved temporary output exists, so that output is not left behind
    ''' unseen.
    ''' </summary>
    Public ReadOnly Property WindowCanBeClosed As Boolean
        Get
            Return CanBeStarted AndAlso Not Statistics.ActualOutputPresentationOnlyTemp
        End Get
    End Property

    ''' <summary>
    ''' While a run is active, exactly one of CanBeStopped and IsStopping is true, depending on
    ''' Abort. When no run is active, both are false.
    ''' </summary>
    Public ReadOnly Property CanBeStopped As Boolean
        Get
            Return ProductionMode AndAlso Not IsNothing(AutomationMaker) AndAlso Not AutomationMaker.Abort
        End Get
    End Property

    Public ReadOnly Property IsStopping As Boolean
        Get
            Return ProductionMode AndAlso Not IsNothing(AutomationMaker) AndAlso AutomationMaker.Abort
        End Get
    End Property

    Public ReadOnly Property RanWithErrors As Boolean
        Get
            Return ErrorCount > 0
        End Get
    End Property

    ''' <summary>
    ''' True while the log view is scrolled to its right edge, so new content keeps it pinned there.
    ''' </summary>
    Private _autoscroll As Boolean = True

    ''' <summary>
    ''' A scroll with unchanged extent is a user scroll, so it records whether the view sits at the
    ''' right edge. For example, offset 300 with scrollable width 300 keeps pinning on. When the
    ''' extent grows while pinned, the view jumps to the new end.
    ''' </summary>
    Private Sub ScrollViewer_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        Dim viewer As ScrollViewer = sender
        If e.ExtentWidthChange = 0 Then
            If viewer.HorizontalOffset = viewer.ScrollableWidth Then
                _autoscroll = True
            Else
                _autoscroll = False
            End If
        End If
        If _autoscroll AndAlso e.ExtentWidthChange <> 0 Then
            viewer.ScrollToHorizontalOffset(viewer.ExtentWidth)
        End If
    End Sub

    ''' <summary>
    ''' Opens the output folder in the shell, but only when the output file still exists.
    ''' </summary>
    Private Sub OpenOutputPath_Click(sender As Object, e As RoutedEventArgs)
        If IO.File.Exists(Statistics.ActualOutputPresentationPath) Then
            Process.Start(IO.Path.GetDirectoryName(Statistics.ActualOutputPresentationPath))
        End If
    End Sub

    ''' <summary>
    ''' A temporary output is opened as an untitled copy and its file is deleted, while a saved
    ''' output is opened directly. The window closes in both cases.
    ''' </summary>
    Private Sub OpenOutputFile_Click(sender As Object, e As RoutedEventArgs)
        If IO.File.Exists(Statistics.ActualOutputPresentationPath) Then
            If Statistics.ActualOutputPresentationOnlyTemp Then
                OpenAndDiscardTempPresentation()
            Else
                PPT.Presentations.Open(Statistics.ActualOutputPresentationPath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End If
        End If
        Close()
    End Sub

    Private Sub ShowLog_Click(sender As Object, e As RoutedEventArgs)
        Dim LogWin As New LogViewer(_log)
        LogWin.ShowDialog()
    End Sub

    ''' <summary>
    ''' Setting Abort makes CanBeStopped false, so the Closing handler does not cancel this Close.
    ''' </summary>
    Public Sub ForceClose()
        If Not IsNothing(AutomationMaker) Then
            AutomationMaker.Abort = True
        End If
        Close()
    End Sub

    ''' <summary>
    ''' The third Open argument (Untitled = msoTrue) opens the file as an unsaved copy, which lets
    ''' DiscardTempPresentation delete the file right after.
    ''' </summary>
    Private Sub OpenAndDiscardTempPresentation()
        PPT.Presentations.Open(Statistics.ActualOutputPresentationPath, MsoTriState.msoFalse, MsoTriState.msoTrue, MsoTriState.msoTrue)
        DiscardTempPresentation()
    End Sub

    ''' <summary>
    ''' A failed delete is ignored, and the path is cleared anyway. The temporary flag is reset even
    ''' when there was no file.
    ''' </summary>
    Private Sub DiscardTempPresentation()
        If Not IsNothing(Statistics.ActualOutputPresentationPath) AndAlso IO.File.Exists(Statistics.ActualOutputPresentationPath) Then
            Try
                IO.File.Delete(Statistics.ActualOutputPresentationPath)
            Catch ex As Exception
            End Try
            Statistics.ActualOutputPresentationPath = Nothing
        End If
        Statistics.ActualOutputPresentationOnlyTemp = False
    End Sub

    ''' <summary>
    ''' Any pending temporary output is opened before Statistics is cleared, so the result is not
    ''' lost. Afterwards the shared AutomationMaker and the references to COM objects and the log
    ''' are released.
    ''' </summary>
    Private Sub MakePreparation_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        If IO.File.Exists(Statistics.ActualOutputPresentationPath) AndAlso Statistics.ActualOutputPresentationOnlyTemp Then
            OpenAndDiscardTempPresentation()
        End If
        Statistics.Clear()

        ' release references to shared objects
        MarshalHelper.Release(AutomationMaker)
        AutomationMaker = Nothing
        _pres = Nothing
        _log = Nothing
        _WB = Nothing

    End Sub

    ''' <summary>
    ''' Blocks closing only while a run can still be stopped. Once an abort is pending, or no run is
    ''' active, the window may close.
    ''' </summary>
    Private Sub MakePreparation_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If CanBeStopped Then
            System.Windows.MessageBox.Show(CStr(FindResource("MakePreparationCloseImpossibleMessage")), CStr(FindResource("MakePreparationCloseImpossibleTitle")))
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Width is the start/stop area width, plus 20, plus a preview as wide as the area height
    ''' divided by the aspect ratio, plus 100. For example, 300 + 20 + 200 / 0.5625 (355.6) + 100 =
    ''' 775.6. Clearing SizeToContent afterwards lets the user resize freely.
    ''' </summary>
    Private Sub MakePreparation_SourceInitialized(sender As Object, e As EventArgs) Handles MyBase.SourceInitialized
        Width = StartStopArea.ActualWidth + 20 + StartStopArea.ActualHeight / PreviewRelativeHeight + 100
        MinWidth = ActualWidth
        MinHeight = ActualHeight + 100
        ClearValue(SizeToContentProperty)
    End Sub

    ''' <summary>
    ''' Shows the image of the clicked button in a modal window that closes on losing focus, on
    ''' Escape or on a left click. The sender must be a Button whose Content is an Image, otherwise
    ''' the casts throw.
    ''' </summary>
    Private Sub ShowImage_Click(sender As Object, e As RoutedEventArgs)
        Dim imgCtl As New Image
        Dim imageWin As New System.Windows.Window With {.ResizeMode = ResizeMode.CanResizeWithGrip, .Title = FindResource("MakePreparationPreviewWindowTitle")}
        AddHandler imageWin.LostFocus,
                Sub()
                    imageWin.Close()
                End Sub
        AddHandler imageWin.PreviewKeyDown,
                Sub(sx, ex)
                    If ex.Key = System.Windows.Input.Key.Escape Then
                        imageWin.Close()
                    End If
                End Sub
        AddHandler imageWin.PreviewMouseLeftButtonDown,
                Sub()
                    imageWin.Close()
                End Sub
        imgCtl.Source = DirectCast(DirectCast(sender, System.Windows.Controls.Button).Content, Image).Source
        imageWin.Content = imgCtl
        imageWin.ShowDialog()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The bindings without a path hand the whole window to their converters, and PropertyChanged
    ''' does not refresh them, so they are updated here whenever the run state is announced (also
    ''' from the continuation's thread).
    ''' </summary>
    Private Sub RefreshRunStateBindings(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
        ' CanBeStarted is part of every burst of state announcements, so reacting to it alone
        ' refreshes once per burst. InvokeAsync moves the work to the UI thread when the event
        ' comes from the continuation.
        If e.PropertyName <> "CanBeStarted" Then Exit Sub
        Dispatcher.InvokeAsync(Sub()
                                   For Each element As FrameworkElement In {CBRunCurrentItemOnly, CBSafeMode, TBSafeMode, ShowLog}
                                       System.Windows.Data.BindingOperations.GetBindingExpressionBase(element, VisibilityProperty)?.UpdateTarget()
                                       System.Windows.Data.BindingOperations.GetBindingExpressionBase(element, IsEnabledProperty)?.UpdateTarget()
                                   Next
                               End Sub)
    End Sub

End Class
