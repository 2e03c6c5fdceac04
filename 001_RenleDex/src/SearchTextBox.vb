' A rounded-corner wrapper around an inner text box named TBFilter. It shows a purpose glyph with
' a hint, and a status glyph with a balloon-tip message. Text, wrapping and read-only state either
' go to TBFilter directly or are dependency properties bound in XAML. Setters raise
' PropertyChanged by hand so the XAML bindings refresh, including derived values such as
' StatusIconCode. Enter and Escape are swallowed on key down and handled on key up by dropping
' keyboard focus. Escape first clears the text when ClearOnEscapeKey is set.
Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls

Public Class TextBoxFancy
    Inherits RoundedCornerBox
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        InitializeComponent()
        Status = StatusItem.None
        ' The XAML binds to this control by ElementName, so the data context from the parent stays
        ' for the parent's own bindings on it.
    End Sub

#Region "Text"
    ''' <summary>
    ''' Shadows the inherited TextChanged; it is raised from TBFilter's TextChanged, with the inner
    ''' box as sender.
    ''' </summary>
    Public Shadows Event TextChanged As TextChangedEventHandler

    ''' <summary>
    ''' Two-way by default, so an outside binding on Text writes edits back without Mode=TwoWay.
    ''' Bindings skip the setter below, so its PropertyChanged fires only when code assigns the
    ''' property.
    ''' </summary>
    Public Shared ReadOnly _Text As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(TextBoxFancy), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
    Public Property Text As String
        Get
            Return CStr(GetValue(_Text))
        End Get
        Set(value As String)
            SetValue(_Text, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
        End Set
    End Property
    Enum PurposeItem
        None
        Search
        Filter
    End Enum
    ''' <summary>
    ''' A plain property with no notification: changing it after bindings have read PurposeIconCode
    ''' and PurposeVisibility raises nothing to refresh them.
    ''' </summary>
    Public Property Purpose As PurposeItem = PurposeItem.Search
    Public ReadOnly Property PurposeIconCode As String
        Get
            ' Returns a one-character glyph; None and any undefined value give Nothing.
            Select Case Purpose
                Case PurposeItem.Search : Return ChrW(&HF002)
                Case PurposeItem.Filter : Return ChrW(&HF0B0)
                Case PurposeItem.None : Return Nothing
                Case Else : Return Nothing
            End Select
        End Get
    End Property
    Public Property ClearOnEscapeKey As Boolean = False
    ''' <summary>
    ''' TextWrapping and IsReadOnly store nothing here. They read and write TBFilter directly, so
    ''' they only work once InitializeComponent has run.
    ''' </summary>
    Public Property TextWrapping As TextWrapping
        Get
            Return TBFilter.TextWrapping
        End Get
        Set(value As TextWrapping)
            TBFilter.TextWrapping = value
        End Set
    End Property
    Public Property IsReadOnly As Boolean
        Get
            Return TBFilter.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            TBFilter.IsReadOnly = value
        End Set
    End Property
    Public ReadOnly Property PurposeVisibility As Windows.Visibility
        Get
            Return If(Purpose = PurposeItem.None, Windows.Visibility.Collapsed, Windows.Visibility.Visible)
        End Get
    End Property
#End Region

#Region "PurposeMessage"
    Public Shared ReadOnly _PurposeCaption As DependencyProperty = DependencyProperty.Register("PurposeCaption", GetType(String), GetType(TextBoxFancy))
    Public Property PurposeCaption As String
        Get
            Return CStr(GetValue(_PurposeCaption))
        End Get
        Set(value As String)
            SetValue(_PurposeCaption, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PurposeCaption"))
        End Set
    End Property
    Public Shared ReadOnly _PurposeMessage As DependencyProperty = DependencyProperty.Register("PurposeMessage", GetType(String), GetType(TextBoxFancy))
    ''' <summary>
    ''' The hint shown in the empty box; setting it sets PurposeMessage.
    ''' </summary>
    Public Shared ReadOnly _HintText As DependencyProperty = DependencyProperty.Register("HintText", GetType(String), GetType(TextBoxFancy), New PropertyMetadata(Nothing, Sub(d, e) CType(d, TextBoxFancy).PurposeMessage = CStr(e.NewValue)))
    Public Property HintText As String
        Get
            Return CStr(GetValue(_HintText))
        End Get
        Set(value As String)
            SetValue(_HintText, value)
        End Set
    End Property
    ''' <summary>
    ''' PurposeMessage can also be set on its own. HintText's callback copies only when HintText
    ''' changes, so the two can differ.
    ''' </summary>
    Public Property PurposeMessage As String
        Get
            Return CStr(GetValue(_PurposeMessage))
        End Get
        Set(value As String)
            SetValue(_PurposeMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PurposeMessage"))
        End Set
    End Property

    ''' <summary>
    ''' Clicking the label or the purpose button both just move focus into the inner box so typing
    ''' can start.
    ''' </summary>
    Private Sub LblFilter_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        TBFilter.Focus()
    End Sub
    Private Sub PurposeButton_Click(sender As Object, e As RoutedEventArgs)
        TBFilter.Focus()
    End Sub
#End Region

#Region "Status"
    ''' <summary>
    ''' Positive members mark good states, negative members mark problems, and None is 0, the
    ''' property's default.
    ''' </summary>
    Public Enum StatusItem
        None
        OK = +1
        Warn = -1
        Err = -2
        Valid = +2
        Invalid = -3
        NotSet = -4
        Unknown = -5
    End Enum
    Public Shared ReadOnly _Status As DependencyProperty = DependencyProperty.Register("Status", GetType(StatusItem), GetType(TextBoxFancy), New PropertyMetadata(StatusItem.None, Sub(d, e) CType(d, TextBoxFancy).StatusIconCodeChanged()))
    Public Property Status As StatusItem
        Get
            Return CType(GetValue(_Status), StatusItem)
        End Get
        Set(value As StatusItem)
            SetValue(_Status, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
        End Set
    End Property
    ''' <summary>
    ''' Runs on every change of Status, bound ones included.
    ''' </summary>
    Private Sub StatusIconCodeChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusIconCode"))
    End Sub
    Public ReadOnly Property StatusIconCode As String
        Get
            ' Seven members map to three glyphs: OK and Valid share one; Warn, NotSet and Unknown
            ' share another; Err and Invalid share a third. None gives Nothing.
            Select Case Status
                Case StatusItem.OK, StatusItem.Valid : Return ChrW(&HF00C)
                Case StatusItem.Warn, StatusItem.NotSet, StatusItem.Unknown : Return ChrW(&HF071)
                Case StatusItem.Err, StatusItem.Invalid : Return ChrW(&HF0E7)
                Case Else : Return Nothing
            End Select
        End Get
    End Property
    Public Shared ReadOnly _StatusMessage As DependencyProperty = DependencyProperty.Register("StatusMessage", GetType(String), GetType(TextBoxFancy))
    Public Property StatusMessage As String
        Get
            Return CStr(GetValue(_StatusMessage))
        End Get
        Set(value As String)
            SetValue(_StatusMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusMessage"))
        End Set
    End Property
    ''' <summary>
    ''' An Async Sub, so callers cannot await it. The balloon on StatusIcon is shown at once and
    ''' hidden after the given number of milliseconds.
    ''' </summary>
    Public Async Sub ShowStatusMessage(timeInMilliseconds As Integer)
        BalloonTipAdorning.BalloonTipAdorners.SetIsVisible(StatusIcon, True)
        Await Task.Delay(timeInMilliseconds)
        BalloonTipAdorning.BalloonTipAdorners.SetIsVisible(StatusIcon, False)
    End Sub

#End Region

#Region "Focus Handling"

    ''' <summary>
    ''' Key down has already marked both keys handled, so the inner box never treats Enter or Escape
    ''' as input; the work happens here on key up.
    ''' </summary>
    Private Sub TBFilter_PreviewKeyUp(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                Input.Keyboard.ClearFocus()
                e.Handled = True
            Case Input.Key.Escape
                ' Clearing goes through TBFilter, so its TextChanged fires and is forwarded before
                ' focus is dropped.
                If ClearOnEscapeKey Then TBFilter.Clear()
                Input.Keyboard.ClearFocus()
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' Handling both keys here stops the TextBox from acting on them, for example inserting a line
    ''' break if it accepts returns.
    ''' </summary>
    Private Sub TBFilter_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        Select Case e.Key
            Case Input.Key.Enter
                e.Handled = True
            Case Input.Key.Escape
                e.Handled = True
        End Select
    End Sub

    Private Sub TBFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TBFilter.TextChanged
        RaiseEvent TextChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Hides the balloon once a fade-out animation finishes, the same end state as the timed hide
    ''' in ShowStatusMessage.
    ''' </summary>
    Private Sub FadeOutDoubleAnimation_Completed(ByVal sender As Object, ByVal e As EventArgs)
        BalloonTipAdorning.BalloonTipAdorners.SetIsVisible(StatusIcon, False)
    End Sub

#End Region

End Class
