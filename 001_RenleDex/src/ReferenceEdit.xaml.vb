' Hosts a text box where the user enters an Excel range reference, checks that reference against
' the workbook in the background, and offers prefix-filtered suggestions in a paged popup. A
' one-second DispatcherTimer calls RangeCheck whenever the m_dirty flag is set, and every fifth
' tick forces a check anyway. RangeCheck turns the text into a Status and StatusMessage and raises
' RangeValidityChanged when the status changes. The text box's TextChanged handlers set m_dirty
' and rebuild the suggestion list through AutoCompleteInitialize and AutoCompleteRefresh, which
' page the callback-supplied suggestion set. m_textSetByCode is raised around text written by code
' so that the list does not reopen.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GarveVio
Imports RenleDex.BalloonTipAdorning
Imports Microsoft.Office.Interop
Imports ListBox = System.Windows.Controls.ListBox
Imports TextBox = System.Windows.Controls.TextBox

Partial Public Class ReferenceEdit
    Inherits RoundedCornerBox
    Implements INotifyPropertyChanged

    'public variables
    Public Shared ReadOnly _CustomRangeValidityCheckSet As DependencyProperty = DependencyProperty.Register("CustomRangeValidityCheckSet", GetType(CustomRangeValidityCheck), GetType(ReferenceEdit))
    ''' <summary>
    ''' These dependency properties are registered without metadata, so each one starts at its
    ''' type's default: False for the Booleans, the zero value for DesiredState, and Nothing for the
    ''' strings and the delegate.
    ''' </summary>
    Public Shared ReadOnly _ReferenceToRangeRequired As DependencyProperty = DependencyProperty.Register("ReferenceToRangeRequired", GetType(Boolean), GetType(ReferenceEdit))
    Public Shared ReadOnly _NotNull As DependencyProperty = DependencyProperty.Register("NotNull", GetType(Boolean), GetType(ReferenceEdit))
    Public Shared ReadOnly _DesiredState As DependencyProperty = DependencyProperty.Register("DesiredState", GetType(RangeValidityCheck.CellContentDesiredState), GetType(ReferenceEdit))
    Public Shared ReadOnly _Text As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(ReferenceEdit))

    Public Shared ReadOnly _PurposeCaption As DependencyProperty = DependencyProperty.Register("PurposeCaption", GetType(String), GetType(ReferenceEdit))
    Public Shared ReadOnly _PurposeMessage As DependencyProperty = DependencyProperty.Register("PurposeMessage", GetType(String), GetType(ReferenceEdit))
    Public Shared ReadOnly _StatusMessage As DependencyProperty = DependencyProperty.Register("StatusMessage", GetType(String), GetType(ReferenceEdit))

    ''' <summary>
    ''' RangeCheck calls this only after the built-in check returns OK. A non-Nothing tuple replaces
    ''' that OK with its own status and message. A Nothing result, or an exception, which RangeCheck
    ''' swallows, keeps the default OK.
    ''' </summary>
    Public Delegate Function CustomRangeValidityCheck() As Tuple(Of StatusItem, String)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    'properties
    Public Property CustomRangeValidityCheckSet As CustomRangeValidityCheck
        Get
            Return GetValue(_CustomRangeValidityCheckSet)
        End Get
        Set(value As CustomRangeValidityCheck)
            SetValue(_CustomRangeValidityCheckSet, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CustomRangeValidityCheckSet)))
        End Set
    End Property

    Public Event TextChanged As TextChangedEventHandler
    Public Event RangeValidityChanged As EventHandler
    Private _ExcelSelectionInsertCallback As Action(Of ReferenceEdit)

    ''' <summary>
    ''' Created and started in the constructor and ticks once a second for this instance until
    ''' StopRangeCheckTimer is called.
    ''' </summary>
    Private ReadOnly m_rangeCheckTimer As DispatcherTimer
    ''' <summary>
    ''' Starts True so that the first tick, about one second after construction, runs a check even
    ''' though the text has not changed.
    ''' </summary>
    Private m_dirty As Boolean = True ' Catch any initial change
    ''' <summary>
    ''' Shared by every ReferenceEdit instance, and each constructor sets it back to True. Clearing
    ''' it pauses the checks of all instances, while their timers keep ticking.
    ''' </summary>
    Public Shared RangeCheckRunning As Boolean
    ''' <summary>
    ''' Set on LostFocus and cleared by Popup_GotFocus. CloseContextMenu reads it later and closes
    ''' the popup only if focus did not move into the popup in the meantime.
    ''' </summary>
    Private closeAutoCompleteMenuFlag As Boolean

    Public Shadows Event GotFocus As EventHandler

    Property ExcelSelectionInsertCallback As Action(Of ReferenceEdit)
        Get
            Return _ExcelSelectionInsertCallback
        End Get
        Set(value As Action(Of ReferenceEdit))
            _ExcelSelectionInsertCallback = value
        End Set
    End Property

    Private _PPT As PowerPoint.Application
    Public Property PPT As PowerPoint.Application
        Get
            Return _PPT
        End Get
        Set(value As PowerPoint.Application)
            _PPT = value
        End Set
    End Property

    Private _RangeValidityCheck As RangeValidityCheck
    Property RangeValidityCheck As RangeValidityCheck
        Get
            Return _RangeValidityCheck
        End Get
        Set(value As RangeValidityCheck)
            _RangeValidityCheck = value
        End Set
    End Property

    Property ReferenceToRangeRequired As Boolean
        Get
            Return GetValue(_ReferenceToRangeRequired)
        End Get
        Set(value As Boolean)
            SetValue(_ReferenceToRangeRequired, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ReferenceToRangeRequired)))
        End Set
    End Property

    Property NotNull As Boolean
        Get
            Return GetValue(_NotNull)
        End Get
        Set(value As Boolean)
            SetValue(_NotNull, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(NotNull)))
        End Set
    End Property

    Property DesiredState As RangeValidityCheck.CellContentDesiredState
        Get
            Return GetValue(_DesiredState)
        End Get
        Set(value As RangeValidityCheck.CellContentDesiredState)
            SetValue(_DesiredState, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(DesiredState)))
        End Set
    End Property

    ''' <summary>
    ''' When True, Escape empties the text before keyboard focus is cleared. Otherwise Escape only
    ''' clears focus.
    ''' </summary>
    Public Property ClearOnEscapeKey As Boolean = False

    Public Property Text As String
        Get
            Return GetValue(_Text)
        End Get
        Set(value As String)
            ' With m_textSetByCode on while the value flows to TBFilter,
            ' SelectedRange_TextChanged does not open the suggestion list for a change made by
            ' code; TextChanged is still raised unless the caller turned TextChangedEventEnabled off.
            ' TBFilter_TextChanged still marks the reference for recheck.
            m_textSetByCode = True
            SetValue(_Text, value)
            m_textSetByCode = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Text)))
        End Set
    End Property

    Property PurposeIconCode As String
    Property PurposeCaption As String
        Get
            Return GetValue(_PurposeCaption)
        End Get
        Set(value As String)
            SetValue(_PurposeCaption, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PurposeCaption)))
        End Set
    End Property

    ''' <summary>
    ''' Depends only on whether PurposeIconCode has been set, not on PurposeCaption or
    ''' PurposeMessage.
    ''' </summary>
    ReadOnly Property PurposeVisibility As Visibility
        Get
            If IsNothing(PurposeIconCode) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property
    Property PurposeMessage As String
        Get
            Return GetValue(_PurposeMessage)
        End Get
        Set(value As String)
            SetValue(_PurposeMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PurposeMessage)))
        End Set
    End Property
    Private Sub LblFilter_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        TBFilter.Focus()
        e.Handled = True
    End Sub

    Private Sub PurposeButton_Click(sender As Object, e As RoutedEventArgs)
        TBFilter.Focus()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' PurposeItem is not referenced elsewhere in this class.
    ''' </summary>
    Enum PurposeItem
        None
        Search
        Filter
    End Enum

    ''' <summary>
    ''' None and OK take the implicit values 0 and 1, and the problem states are negative: Warn is
    ''' -1 and Err is -2.
    ''' </summary>
    Enum StatusItem
        None
        OK
        Warn = -1
        Err = -2
    End Enum

    Private _Status As StatusItem = StatusItem.None
    ''' <summary>
    ''' The setter raises change notifications for StatusVisibility and StatusIconCode as well,
    ''' because both are computed from Status and have no setters of their own.
    ''' </summary>
    Property Status As StatusItem
        Get
            Return _Status
        End Get
        Set(value As StatusItem)
            _Status = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StatusVisibility)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StatusIconCode)))
        End Set
    End Property

    ''' <summary>
    ''' Returns one glyph character per non-None status, for display in the status icon. None, and
    ''' any value outside the four members, gives Nothing.
    ''' </summary>
    ReadOnly Property StatusIconCode As String
        Get
            Select Case Status
                Case StatusItem.None
                    Return Nothing
                Case StatusItem.OK
                    Return ChrW(&HF00C)
                Case StatusItem.Warn
                    Return ChrW(&HF071)
                Case StatusItem.Err
                    Return ChrW(&HF0E7)
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property
    ReadOnly Property StatusVisibility As Visibility
        Get
            If Status = StatusItem.None Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    Property StatusMessage As String
        Get
            Return GetValue(_StatusMessage)
        End Get
        Set(value As String)
            SetValue(_StatusMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StatusMessage)))
        End Set
    End Property

    ''' <summary>
    ''' Enter and Escape are acted on at key up. Clearing keyboard focus here ends editing without
    ''' moving focus to another control.
    ''' </summary>
    Private Sub TBFilter_PreviewKeyUp(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                Input.Keyboard.ClearFocus()
                e.Handled = True
            Case Input.Key.Escape
                If ClearOnEscapeKey Then
                    TBFilter.Clear()
                End If
                Input.Keyboard.ClearFocus()
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Marks Enter and Escape as handled at key down so the text box itself does nothing with them.
    ''' Their effect comes only from TBFilter_PreviewKeyUp.
    ''' </summary>
    Private Sub TBFilter_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                e.Handled = True
            Case Input.Key.Escape
                e.Handled = True
        End Select
    End Sub

    Private _TextChangedEventEnabled As Boolean = True
    ''' <summary>
    ''' True while code writes the text; SelectedRange_TextChanged then opens no suggestion list.
    ''' </summary>
    Private m_textSetByCode As Boolean
    Property TextChangedEventEnabled As Boolean
        Get
            Return _TextChangedEventEnabled
        End Get
        Set(value As Boolean)
            _TextChangedEventEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Marks the reference for recheck on every text change, including changes made by code while
    ''' TextChangedEventEnabled is off. TextChanged itself is raised once, by SelectedRange_TextChanged.
    ''' </summary>
    Private Sub TBFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TBFilter.TextChanged
        m_dirty = True ' Notify timer
    End Sub

    ''' <summary>
    ''' Hides the status balloon once the fade-out animation ends, in the same way as the end of
    ''' ShowStatusMessage.
    ''' </summary>
    Private Sub FadeOutDoubleAnimation_Completed(sender As Object, e As EventArgs)
        BalloonTipAdorners.SetIsVisible(StatusIcon, False)
    End Sub

    Private _ExcelApp As Object
    Property ExcelApp As Object
        Get
            Return _ExcelApp
        End Get
        Set
            _ExcelApp = Value
        End Set
    End Property
    Private _MultiCellSelect As Boolean = True
    Property MultiCellSelect As Boolean
        Get
            Return _MultiCellSelect
        End Get
        Set
            _MultiCellSelect = Value
        End Set
    End Property

    Private _WBCallBack As ExcelCallBackHelper.GetWorkbookDelegate
    Public Property WBCallBack() As ExcelCallBackHelper.GetWorkbookDelegate
        Get
            Return _WBCallBack
        End Get
        Set(value As ExcelCallBackHelper.GetWorkbookDelegate)
            _WBCallBack = value
        End Set
    End Property
    ''' <summary>
    ''' Invokes WBCallBack on every read, so a caller that reads WB twice may get two different
    ''' workbooks. Without a callback it is Nothing, and RangeCheck then reports the workbook as
    ''' missing.
    ''' </summary>
    Public ReadOnly Property WB() As Excel.Workbook
        Get
            If Not IsNothing(WBCallBack) Then
                Return WBCallBack.Invoke()
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private _PivotFieldMenuItemVisibility As Visibility
    Public Property PivotFieldMenuItemVisibility As Visibility
        Get
            Return _PivotFieldMenuItemVisibility
        End Get
        Set(value As Visibility)
            _PivotFieldMenuItemVisibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PivotFieldMenuItemVisibility)))
        End Set
    End Property

    ''' <summary>
    ''' Counts timer ticks. At 5 it forces m_dirty and resets, so an unchanged reference is still
    ''' rechecked about every five seconds.
    ''' </summary>
    Private m_timerCounter As Integer = 0

    Private _Host As UIElement
    Public Property Host() As UIElement
        Get
            Return _Host
        End Get
        Set(ByVal value As UIElement)
            _Host = value
        End Set
    End Property

    'constructor
    Public Sub New()
        InitializeComponent()
        ' The XAML binds to this control by ElementName, so the DataContext handed down by the host
        ' stays for the host's own bindings on it.
        OleMessageFilter.Register()

        ' The interval of one second bounds how quickly a typed change shows up in Status: the
        ' text change only sets m_dirty, and the check runs on the next tick.
        m_rangeCheckTimer = New DispatcherTimer()
        AddHandler m_rangeCheckTimer.Tick, AddressOf RangeCheckTimer_Tick
        m_rangeCheckTimer.Interval = New TimeSpan(0, 0, 1)
        m_rangeCheckTimer.Start()
        RangeCheckRunning = True
    End Sub

    ''' <summary>
    ''' Example: with no typing, ticks 1 to 4 only count; on tick 5 the counter resets and a check
    ''' runs. A keystroke between ticks makes the very next tick run the check, and m_dirty is then
    ''' cleared.
    ''' </summary>
    Private Sub RangeCheckTimer_Tick(sender As Object, e As EventArgs)
        m_timerCounter += 1
        If m_timerCounter = 5 Then
            m_dirty = True
            m_timerCounter = 0
        End If
        ' m_dirty is cleared only when a check actually ran. While RangeCheckRunning is False,
        ' pending changes stay marked and are checked once it is set again.
        If RangeCheckRunning AndAlso m_dirty Then
            RangeCheck()
            m_dirty = False
        End If
    End Sub

    ''' <summary>
    ''' Stops only this instance's timer. The shared RangeCheckRunning flag is left unchanged.
    ''' </summary>
    Public Sub StopRangeCheckTimer()
        m_rangeCheckTimer.Stop()
    End Sub

    ''' <summary>
    ''' The result is decided in this order: empty text, then a missing workbook, then
    ''' RangeValidityCheck.RangeIsValid, then the optional custom check when the range is OK. Every
    ''' path sets Status, and every path except the custom check sets StatusMessage from a resource
    ''' key.
    ''' </summary>
    Private Sub RangeCheck()
        Dim OldStatus As StatusItem = Status
        ' In Visual Basic, comparing a String with Nothing using = is also True for "", so empty
        ' text and Nothing text both take this branch. Empty text is a warning only when NotNull
        ' is set; otherwise Status goes back to None.
        If IsNothing(Text) OrElse Text = Nothing Then
            If NotNull Then
                Status = StatusItem.Warn
                StatusMessage = FindResource("ReferenceEditRangeValidityMissing")
            Else
                Status = StatusItem.None
                StatusMessage = Nothing
            End If
        Else
            Try
                If IsNothing(WB) Then
                    Status = StatusItem.Warn
                    StatusMessage = FindResource("ReferenceEditRangeValidityWorkbookMissing")
                Else
                    ' DesiredState and ReferenceToRangeRequired from the dependency properties are
                    ' passed through, along with the three fixed markers "!", "<<" and ">>". Each
                    ' result value maps to a fixed status and resource message below.
                    Select Case RangeValidityCheck.RangeIsValid(Text, DesiredState, ReferenceToRangeRequired, "!", "<<", ">>")
                        Case RangeValidityCheck.RangeValidity.OK
                            Dim RunDefaultCheck As Boolean = True
                            If Not IsNothing(CustomRangeValidityCheckSet) Then
                                Dim result As Tuple(Of StatusItem, String) = Nothing
                                ' The custom check runs inside its own Try, so a failing delegate
                                ' neither turns the status into Err nor skips the default OK.
                                Try
                                    result = CustomRangeValidityCheckSet.Invoke()
                                Catch ex As Exception
                                End Try
                                If Not IsNothing(result) Then
                                    Status = result.Item1
                                    StatusMessage = result.Item2
                                    RunDefaultCheck = False
                                End If
                            End If
                            If RunDefaultCheck Then
                                Status = StatusItem.OK
                                StatusMessage = FindResource("ReferenceEditRangeValidityOK")
                            End If
                        Case RangeValidityCheck.RangeValidity.FormulaOverwriteWarning
                            Status = StatusItem.Warn
                            StatusMessage = FindResource("ReferenceEditRangeValidityFormulaOverwriteWarning")
                        Case RangeValidityCheck.RangeValidity.EmptyCellWarning
                            Status = StatusItem.Warn
                            StatusMessage = FindResource("ReferenceEditRangeValidityEmptyCellWarning")
                        Case RangeValidityCheck.RangeValidity.Failure
                            Status = StatusItem.Err
                            StatusMessage = FindResource("ReferenceEditRangeValidityFailure")
                        Case RangeValidityCheck.RangeValidity.Missing
                            Status = StatusItem.Warn
                            StatusMessage = FindResource("ReferenceEditRangeValidityMissing")
                        Case RangeValidityCheck.RangeValidity.ReferenceToRangeRequiredWarning
                            Status = StatusItem.Warn
                            StatusMessage = FindResource("ReferenceEditRangeValidityReferenceToRangeRequiredWarning")
                    End Select
                End If
            Catch ex As COMException
                Status = StatusItem.Err
                StatusMessage = FindResource("ReferenceEditRangeValidityFailure")
            Catch ex As Exception
                Status = StatusItem.Err
                StatusMessage = FindResource("ReferenceEditRangeValidityFailure")
            End Try
        End If

        ' Only a change of Status raises RangeValidityChanged. A new message with the same status,
        ' for example a different warning, raises nothing.
        If Status <> OldStatus Then
            RaiseEvent RangeValidityChanged(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Runs for every text change together with TBFilter_TextChanged. Turning
    ''' TextChangedEventEnabled off suppresses both the suggestion list and the public TextChanged
    ''' event, but not the recheck flag.
    ''' </summary>
    Private Sub SelectedRange_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TBFilter.TextChanged
        If TextChangedEventEnabled Then
            If Not m_textSetByCode Then AutoCompleteInitialize()
            RaiseEvent TextChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Forwards TBFilter's focus as this control's own shadowing GotFocus event, with Me as sender.
    ''' </summary>
    Private Sub SelectedRange_GotFocus(sender As Object, e As EventArgs) Handles TBFilter.GotFocus
        RaiseEvent GotFocus(Me, New EventArgs)
    End Sub

    Private Sub Range_LostFocus(sender As Object, e As EventArgs) Handles TBFilter.LostFocus
        AutoCompletePopup.IsOpen = True
    End Sub

    ''' <summary>
    ''' Each suggestion row's StackPanel carries its AutoCompleteSuggestionListEntry as DataContext,
    ''' so a click on a page button row pages the list, and a click on any other row applies the
    ''' entry's text.
    ''' </summary>
    Private Sub StackPanel_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        Dim listentry As AutoCompleteSuggestionListEntry = DirectCast(sender, StackPanel).DataContext
        ApplyAutoCompleteSuggestion(listentry)
    End Sub

    ''' <summary>
    ''' Closing is queued on the dispatcher instead of done at once, so that a Popup_GotFocus that
    ''' follows the loss of focus can clear the flag first and keep the popup open.
    ''' </summary>
    Private Sub ReferenceEdit_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        closeAutoCompleteMenuFlag = True
        System.Windows.Threading.Dispatcher.CurrentDispatcher.InvokeAsync(AddressOf CloseContextMenu)
    End Sub

    Sub CloseContextMenu()
        ' The 50 ms pause happens on the thread that runs the queued call, before the flag is
        ' read.
        System.Threading.Thread.Sleep(50)
        If closeAutoCompleteMenuFlag Then
            AutoCompletePopup.IsOpen = False
        End If
    End Sub

    Private Sub Popup_GotFocus(sender As Object, e As RoutedEventArgs)
        closeAutoCompleteMenuFlag = False
    End Sub

    Private Sub AssignRangeButton_Click(sender As Object, e As RoutedEventArgs)
        ' Passes this control to the host-supplied callback, which is expected to write the
        ' current Excel selection into it. No Nothing check is made here.
        ExcelSelectionInsertCallback.Invoke(Me)
    End Sub

    ''' <summary>
    ''' Scrolls the workbook to the text currently in TBFilter and activates the Excel application.
    ''' When no workbook is available, the click does nothing.
    ''' </summary>
    Private Sub ShowRangeButton_Click(sender As Object, e As RoutedEventArgs)
        Dim workbook As Excel.Workbook = WB
        If Not IsNothing(workbook) Then
            RangeFunctions.ScrollToRange(workbook, TBFilter.Text, True)

            Dim App As Excel.Application = workbook.Application
            ApplicationFunctions.AppActivateWrapper(App)
            ' The Application reference obtained from workbook.Application is handed to
            ' MarshalHelper.Release once activation is done.
            MarshalHelper.Release(App)
        End If
    End Sub

    ''' <summary>
    ''' The popup is defined as a resource of this control, looked up once with FindResource and
    ''' then cached.
    ''' </summary>
    Public ReadOnly Property AutoCompletePopup As Primitives.Popup
        Get
            If _AutoCompletePopup Is Nothing Then
                _AutoCompletePopup = FindResource("autoCompletePopup")
            End If
            Return _AutoCompletePopup
        End Get
    End Property
    ''' <summary>
    ''' Assumes the popup's child is a Border whose child is the ListBox. A different layout in the
    ''' XAML resource would make this cast fail on first use.
    ''' </summary>
    Public ReadOnly Property AutoCompleteSuggestionBox As ListBox
        Get
            If _AutoCompleteSuggestionBox Is Nothing Then
                _AutoCompleteSuggestionBox = CType(AutoCompletePopup.Child, Border).Child
            End If
            Return _AutoCompleteSuggestionBox
        End Get
    End Property

    Public Class AutoCompleteSuggestion
        Property Text As String
        Property Image As Drawing.Bitmap
        Sub New(t As String)
            Me.Text = t
        End Sub
        Sub New(t As String, i As Drawing.Bitmap)
            Me.Text = t
            Me.Image = i
        End Sub
    End Class

    ''' <summary>
    ''' One row of the suggestion ListBox. It is either a suggestion (PageButton None) or a "Show
    ''' previous page" or "Show next page" row that ApplyAutoCompleteSuggestion turns into a page
    ''' change.
    ''' </summary>
    Public Class AutoCompleteSuggestionListEntry
        Property Text As String
        Property Image As Drawing.Bitmap
        Property PageButton As PageButtonType
        ''' <summary>
        ''' Converts Image again on every read, and nothing is cached.
        ''' </summary>
        ReadOnly Property ImageSource As System.Windows.Media.Imaging.BitmapImage
            Get
                Return ImageFunctionality.ConvertBitmapToBitmapImage(Image)
            End Get
        End Property
        Enum PageButtonType
            Up = 1
            Down = -1
            None = 0
        End Enum
        Sub New(ByVal t As String, i As Drawing.Bitmap, Optional p As PageButtonType = PageButtonType.None)
            Me.Text = t
            Me.Image = i
            Me.PageButton = p
        End Sub
    End Class

    Private _AutoCompletePopup As Primitives.Popup
    Private _AutoCompleteSuggestionBox As ListBox
    ''' <summary>
    ''' The page size, together with AutoCompleteCurrentPage, chooses which slice of the filtered
    ''' suggestions AutoCompleteRefresh shows. The page is 1-based, and AutoCompleteInitialize
    ''' resets it to 1.
    ''' </summary>
    Property AutoCompleteMaxItemsPerPage As Integer = 8
    Property AutoCompleteCurrentPage As Integer = 1

    Delegate Function GetAutoCompleteSuggestionSetDelegate() As HashSet(Of AutoCompleteSuggestion)
    Private _AutoCompleteSuggestionSetCallback As GetAutoCompleteSuggestionSetDelegate
    Property AutoCompleteSuggestionSetCallback As GetAutoCompleteSuggestionSetDelegate
        Get
            Return _AutoCompleteSuggestionSetCallback
        End Get
        Set(value As GetAutoCompleteSuggestionSetDelegate)
            _AutoCompleteSuggestionSetCallback = value
        End Set
    End Property
    ''' <summary>
    ''' Invokes the callback on every read. AutoCompleteRefresh reads it twice, once for the Nothing
    ''' check and once to filter, so the callback runs twice per refresh.
    ''' </summary>
    Public ReadOnly Property AutoCompleteSuggestionSet As HashSet(Of AutoCompleteSuggestion)
        Get
            If Not IsNothing(AutoCompleteSuggestionSetCallback) Then
                Return AutoCompleteSuggestionSetCallback.Invoke()
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a suggestion set from the workbook: each table name, each table column written as
    ''' Table[Column], and each named range, each with its own icon. Each entry is a new object, and
    ''' AutoCompleteSuggestion does not override Equals, so equal texts are not merged by the
    ''' HashSet.
    ''' </summary>
    Shared Function GetAutoCompleteSuggestionSet(ByVal workbook As Excel.Workbook) As HashSet(Of AutoCompleteSuggestion)
        Dim s As New HashSet(Of AutoCompleteSuggestion)
        s.Clear()
        For Each listobject In ListObjectFunctions.GetListObjectColumnDescription(workbook)
            s.Add(New AutoCompleteSuggestion(listobject.Item1, My.Resources.th))
            For Each column In listobject.Item2
                s.Add(New AutoCompleteSuggestion(listobject.Item1 & "[" & column.Name & "]", My.Resources.columns))
            Next
        Next
        For Each namedrange In RangeFunctions.GetNamedRangesList(workbook, False)
            s.Add(New AutoCompleteSuggestion(namedrange.Name, My.Resources.list_alt))
        Next
        Return s
    End Function

    ''' <summary>
    ''' Updating layout and scrolling the entry into view first gives the ListBox a chance to create
    ''' the entry's container. ContainerFromItem returns Nothing for an item without one.
    ''' </summary>
    Private Function GetListEntryListBoxItem(ByVal le As AutoCompleteSuggestionListEntry) As ListBoxItem
        AutoCompleteSuggestionBox.UpdateLayout()
        AutoCompleteSuggestionBox.ScrollIntoView(le)
        Return AutoCompleteSuggestionBox.ItemContainerGenerator.ContainerFromItem(le)
    End Function

    ''' <summary>
    ''' Always starts over at page 1, so each user edit shows the first page of matches. The popup
    ''' is placed below TBFilter, and is left as it is when AutoCompleteRefresh returns False.
    ''' </summary>
    Private Sub AutoCompleteInitialize()
        AutoCompleteCurrentPage = 1
        If AutoCompleteRefresh() = True Then
            If AutoCompleteSuggestionBox.Items.Count = 0 Then
                AutoCompletePopup.IsOpen = False
            Else
                AutoCompletePopup.Placement = Primitives.PlacementMode.Bottom
                AutoCompletePopup.PlacementTarget = TBFilter
                AutoCompletePopup.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a suggestion set exists and at least one suggestion starts with the
    ''' text, compared case-insensitively through ToUpper. Empty text matches every suggestion. The
    ''' list is cleared whenever a set exists, even when nothing matches.
    ''' </summary>
    Private Function AutoCompleteRefresh() As Boolean
        If Not IsNothing(AutoCompleteSuggestionSet) Then
            Dim filtered_list As List(Of AutoCompleteSuggestion) = AutoCompleteSuggestionSet.Where(Function(a) a.Text.ToUpper.StartsWith(TBFilter.Text.ToUpper)).ToList
            AutoCompleteSuggestionBox.Items.Clear()
            If filtered_list.Count > 0 Then
                ' A "previous" row is added only on pages after the first, and only when the
                ' matches span more than one page.
                If filtered_list.Count > AutoCompleteMaxItemsPerPage AndAlso AutoCompleteCurrentPage > 1 Then
                    Dim le As New AutoCompleteSuggestionListEntry("Show previous page", My.Resources.caret_up, AutoCompleteSuggestionListEntry.PageButtonType.Up)
                    AutoCompleteSuggestionBox.Items.Add(le)
                End If
                ' Example with 20 matches and 8 per page: page 1 takes GetRange(0, 8), page 2
                ' takes GetRange(8, 8), and page 3 takes GetRange(16, Min(8, 4)), which is 4
                ' items.
                For Each item In filtered_list.GetRange(AutoCompleteMaxItemsPerPage * (AutoCompleteCurrentPage - 1), Math.Min(AutoCompleteMaxItemsPerPage, filtered_list.Count - AutoCompleteMaxItemsPerPage * (AutoCompleteCurrentPage - 1)))
                    Dim le As New AutoCompleteSuggestionListEntry(item.Text, item.Image, AutoCompleteSuggestionListEntry.PageButtonType.None)
                    AutoCompleteSuggestionBox.Items.Add(le)
                Next
                ' The "next" row appears while the current page is below the page count. For 20
                ' matches that count is Ceiling(20 / 8) = 3, so the row appears on pages 1 and 2
                ' only.
                If filtered_list.Count > AutoCompleteMaxItemsPerPage AndAlso AutoCompleteCurrentPage < Math.Ceiling(filtered_list.Count / AutoCompleteMaxItemsPerPage) Then
                    Dim le As New AutoCompleteSuggestionListEntry("Show next page", My.Resources.caret_down, AutoCompleteSuggestionListEntry.PageButtonType.Down)
                    AutoCompleteSuggestionBox.Items.Add(le)
                End If
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' An entry of TBFilter's suggestion menu was clicked; its header is the suggestion's text.
    ''' </summary>
    Private Sub AutoCompleteSuggestionBox_Click(sender As Object, e As EventArgs)
        AutoCompletePopup.IsOpen = False
        m_textSetByCode = True
        TBFilter.Text = DirectCast(sender, MenuItem).Header
        m_textSetByCode = False
        TBFilter.Focus()
        TBFilter.Select(TBFilter.Text.Length, 0)
    End Sub

    ''' <summary>
    ''' Paging keeps the popup open and rebuilds its rows in place. AutoCompleteInitialize is not
    ''' called, so the page number is not reset.
    ''' </summary>
    Private Sub AutoCompleteSuggestionBox_NextPage()
        AutoCompleteCurrentPage += 1
        AutoCompleteRefresh()
    End Sub

    Private Sub AutoCompleteSuggestionBox_PreviousPage()
        AutoCompleteCurrentPage -= 1
        AutoCompleteRefresh()
    End Sub

    ''' <summary>
    ''' Backspace while the list has focus moves focus back to TBFilter and deletes the last
    ''' character. That counts as a user edit, so the list is filtered again from page 1.
    ''' </summary>
    Private Sub AutoCompleteSuggestionBox_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If AutoCompleteSuggestionBox.Items.Count > 0 Then
            Select Case e.Key
                Case Input.Key.Back
                    e.Handled = True
                    TBFilter.Focus()
                    If TBFilter.Text.Length > 0 Then
                        TBFilter.Text = TBFilter.Text.Substring(0, TBFilter.Text.Length - 1)
                    End If
                    TBFilter.Select(TBFilter.Text.Length, 0)
                Case Input.Key.Enter
                    e.Handled = True
                    Dim listentry As AutoCompleteSuggestionListEntry = AutoCompleteSuggestionBox.SelectedItem
                    ApplyAutoCompleteSuggestion(listentry)
                Case Input.Key.Down
                    e.Handled = True
                    ' Down moves to the next row and wraps around. With 5 rows, index 4 becomes 5
                    ' Mod 5 = 0, and no selection (-1) becomes Max(0, 0) = 0, the first row.
                    AutoCompleteSuggestionBox.SelectedIndex = (Math.Max(0, AutoCompleteSuggestionBox.SelectedIndex + 1)) Mod AutoCompleteSuggestionBox.Items.Count
                    GetListEntryListBoxItem(AutoCompleteSuggestionBox.SelectedItem).Focus()
                Case Input.Key.Up
                    e.Handled = True
                    ' Up moves to the previous row. Math.Max keeps it from going below 0, so from
                    ' the first row it stays on the first row.
                    AutoCompleteSuggestionBox.SelectedIndex = (Math.Max(0, AutoCompleteSuggestionBox.SelectedIndex - 1)) Mod AutoCompleteSuggestionBox.Items.Count
                    GetListEntryListBoxItem(AutoCompleteSuggestionBox.SelectedItem).Focus()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Page rows change the page and leave both text and focus alone. A suggestion row writes its
    ''' text into TBFilter, closes the popup and puts the caret at the end.
    ''' </summary>
    Private Sub ApplyAutoCompleteSuggestion(ByVal entry As AutoCompleteSuggestionListEntry)
        Select Case entry.PageButton
            Case AutoCompleteSuggestionListEntry.PageButtonType.Up
                AutoCompleteSuggestionBox_PreviousPage()
            Case AutoCompleteSuggestionListEntry.PageButtonType.Down
                AutoCompleteSuggestionBox_NextPage()
            Case AutoCompleteSuggestionListEntry.PageButtonType.None
                ' m_textSetByCode keeps writing the chosen text from reopening the list; TextChanged
                ' is raised. The recheck flag is still set by TBFilter_TextChanged.
                m_textSetByCode = True
                TBFilter.Text = entry.Text
                m_textSetByCode = False
                AutoCompletePopup.IsOpen = False
                TBFilter.Focus()
                TBFilter.Select(TBFilter.Text.Length, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Escape in the list closes it and returns to TBFilter with the caret at the end. Enter is
    ''' left to AutoCompleteSuggestionBox_KeyDown.
    ''' </summary>
    Private Sub AutoCompleteSuggestionBox_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
            Case Input.Key.Escape
                AutoCompletePopup.IsOpen = False
                TBFilter.Focus()
                TBFilter.Select(TBFilter.Text.Length, 0)
        End Select
    End Sub


    ''' <summary>
    ''' Handles TBFilter's PreviewKeyDown. Enter while the popup is open moves focus into it. Down
    ''' opens the list if needed and then forwards the key, so the first press already selects and
    ''' focuses the first row.
    ''' </summary>
    Private Sub SelectedRange_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles TBFilter.PreviewKeyDown
        Select Case e.Key
            Case Input.Key.Enter
                If AutoCompletePopup.IsOpen Then
                    e.Handled = True
                    AutoCompletePopup.Focus()
                End If
            Case Input.Key.Down
                If Not AutoCompletePopup.IsOpen Then
                    AutoCompleteInitialize()
                End If
                e.Handled = True
                AutoCompleteSuggestionBox_KeyDown(sender, e)
                AutoCompleteSuggestionBox_PreviewKeyDown(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Shows the status balloon for the given number of milliseconds and then hides it. As an Async
    ''' Sub it returns to the caller at the Await, so the caller does not wait for the hiding.
    ''' </summary>
    Public Async Sub ShowStatusMessage(timeInMilliseconds As Integer)
        BalloonTipAdorners.SetIsVisible(StatusIcon, True)
        Await Task.Delay(timeInMilliseconds)
        BalloonTipAdorners.SetIsVisible(StatusIcon, False)
    End Sub


End Class
