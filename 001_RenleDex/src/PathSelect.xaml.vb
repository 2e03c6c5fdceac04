' A WPF path picker control that wraps a PathHandling object: Text reads and writes
' PathHandling.Path, and the browse, relative and absolute actions call into PathHandling and then
' raise PropertyChanged so the inner grid's bindings refresh. Derived values such as
' IsRelativePath, AbsolutePath and the visibility properties keep no state of their own and are
' recomputed from Text, Purpose and Status on each read. Once the control has loaded, a one-second
' dispatcher timer checks the path on disk according to Purpose and sets Status and StatusMessage.
' Unloading or StopTimer halts the timer. PathHandling must be assigned before Text is set or any
' button is used.
Imports GarveVio
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PathSelect
    Inherits RoundedCornerBox
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Replaced by a new timer on each Loaded. Unloaded and StopTimer stop the current instance.
    ''' </summary>
    Private _fileCheckTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Holds the path and its reference path. Text, RelativePath and AbsolutePath all read through
    ''' it, and Text returns Nothing while it is unset.
    ''' </summary>
    Public Property PathHandling As PathHandling

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event TextChanged As TextChangedEventHandler
    Public Property FileFilter As String
    Public Event PathSelectModeChanged As EventHandler
    ''' <summary>
    ''' Dependency properties behind ChangeEnabled, StatusMessage, PurposeMessage and
    ''' PurposeCaption. Their CLR wrappers below also raise PropertyChanged, so bindings on the
    ''' inner grid, whose DataContext is this control, hear of changes.
    ''' </summary>
    Public Shared ReadOnly _ChangeEnabled As DependencyProperty = DependencyProperty.Register("ChangeEnabled", GetType(Boolean), GetType(PathSelect))
    Public Shared ReadOnly _StatusMessage As DependencyProperty = DependencyProperty.Register("StatusMessage", GetType(String), GetType(PathSelect))
    Public Shared ReadOnly _PurposeMessage As DependencyProperty = DependencyProperty.Register("PurposeMessage", GetType(String), GetType(PathSelect))
    Public Shared ReadOnly _PurposeCaption As DependencyProperty = DependencyProperty.Register("PurposeCaption", GetType(String), GetType(PathSelect))
    ''' <summary>
    ''' Open differs from OK only when the file exists and ChangeEnabled is False. None hides the
    ''' status area.
    ''' </summary>
    Public Enum StatusItem
        None = 0
        OK = 1
        Warn = -1
        Err = -2
        Open = 2
    End Enum

    Public Property ChangeEnabled As Boolean
        Get
            Return GetValue(_ChangeEnabled)
        End Get
        Set(value As Boolean)
            ' Both names are raised because ChangeEnabledNot is derived from the same value and
            ' has no notice of its own.
            SetValue(_ChangeEnabled, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChangeEnabled"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChangeEnabledNot"))
        End Set
    End Property
    Public ReadOnly Property ChangeEnabledNot As Boolean
        Get
            Return Not CBool(GetValue(_ChangeEnabled))
        End Get
    End Property

    ''' <summary>
    ''' Chooses which disk check the timer runs and is passed to the selection window. None also
    ''' makes PurposeVisibility return Collapsed.
    ''' </summary>
    Public Property Purpose As PathHandling.PurposeItem = PathHandling.PurposeItem.FileOpenImplicit
    Public Function GetPurposeIsFileSave()
        Return Purpose = PathHandling.PurposeItem.FileSaveImplicit
    End Function

    Public Property ClearOnEscapeKey As Boolean = False
    ''' <summary>
    ''' VB string comparison treats Nothing as equal to an empty string, so a Text of Nothing and a
    ''' Text of "" both count as empty.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Text = Nothing
        End Get
    End Property
    Public Property Text As String
        Get
            If IsNothing(PathHandling) Then Return Nothing
            Return PathHandling.Path
        End Get
        Set(value As String)
            ' Each write goes straight to PathHandling.Path. IsRelativePath and IsEmpty are raised
            ' too because both are derived from Text.
            PathHandling.Path = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRelativePath"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEmpty"))
        End Set
    End Property
    Public ReadOnly Property RelativePath As String
        Get
            ' A relative Text is returned as is. An absolute one is converted against
            ' PathHandling.ReferencePath, and any exception from that conversion yields Nothing
            ' instead of propagating.
            If FileFunctions.IsPathRelative(Text) = False Then
                Try
                    Return FileFunctions.ConvertToRelativePath(Text, PathHandling.ReferencePath)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Text
            End If
        End Get
    End Property
    Public ReadOnly Property AbsolutePath As String
        Get
            ' A relative Text is resolved against ReferencePath, so the timer's disk checks see an
            ' absolute path whichever form Text holds. Exceptions from this conversion are not
            ' caught here.
            If FileFunctions.IsPathRelative(Text) Then
                Return FileFunctions.ConvertToAbsolutePath(Text, PathHandling.ReferencePath)
            Else
                Return Text
            End If
        End Get
    End Property

    Public Property PurposeCaption As String
        Get
            Return GetValue(_PurposeCaption)
        End Get
        Set(value As String)
            SetValue(_PurposeCaption, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PurposeCaption"))
        End Set
    End Property
    Public ReadOnly Property PurposeVisibility As Visibility
        Get
            If Purpose = PathHandling.PurposeItem.None Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Get
    End Property
    Public Property PurposeMessage As String
        Get
            Return GetValue(_PurposeMessage)
        End Get
        Set(value As String)
            SetValue(_PurposeMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PurposeMessage"))
        End Set
    End Property

    ''' <summary>
    ''' Clicking the label opens the selection window while no path is set, and otherwise moves
    ''' focus into the text box for editing.
    ''' </summary>
    Private Sub LblFilter_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        If IsNothing(Text) Then
            Select_Click(sender, e)
        Else
            TBFilter.Focus()
        End If
    End Sub

    ''' <summary>
    ''' When False, PathAbsoluteRelativeButtonVisibility returns Collapsed. The setter raises the
    ''' name of that derived Visibility property rather than its own.
    ''' </summary>
    Dim _PathAbsoluteRelativeButtonVisible As Boolean = True
    Public Property PathAbsoluteRelativeButtonVisible As Boolean
        Get
            Return _PathAbsoluteRelativeButtonVisible
        End Get
        Set(value As Boolean)
            _PathAbsoluteRelativeButtonVisible = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PathAbsoluteRelativeButtonVisibility"))
        End Set
    End Property

    ''' <summary>
    ''' Starts as OK until the first timer tick recomputes it.
    ''' </summary>
    Dim _Status As StatusItem = StatusItem.OK
    Public Property Status As StatusItem
        Get
            Return _Status
        End Get
        Set(value As StatusItem)
            _Status = value
            ' StatusVisibility and StatusIconCode are computed from Status, so their names are
            ' raised along with it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusVisibility"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusIconCode"))
        End Set
    End Property

    Public ReadOnly Property StatusIconCode As String
        Get
            ' OK and Open share one glyph. None falls to Case Else, but StatusVisibility reports
            ' Collapsed in that state.
            Select Case Status
                Case StatusItem.OK
                    Return ChrW(&HF00C)
                Case StatusItem.Open
                    Return ChrW(&HF00C)
                Case StatusItem.Warn
                    Return ChrW(&HF071)
                Case StatusItem.Err
                    Return ChrW(&HF0E7)
                Case Else
                    Return ChrW(&HF219)
            End Select
        End Get
    End Property

    Public ReadOnly Property StatusVisibility As Visibility
        Get
            If Status = StatusItem.None Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Get
    End Property
    Public ReadOnly Property PathAbsoluteRelativeButtonVisibility As Visibility
        Get
            If PathAbsoluteRelativeButtonVisible Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property

    Public Property StatusMessage As String
        Get
            Return GetValue(_StatusMessage)
        End Get
        Set(value As String)
            SetValue(_StatusMessage, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusMessage"))
        End Set
    End Property

    Private Sub TBFilter_PreviewKeyUp(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Removing focus ends editing. Typed text already reached Text and
                ' PathHandling.Path on each keystroke, before TextChanged is forwarded.
                Keyboard.ClearFocus()
                e.Handled = True

            Case Key.Escape
                ' Clearing the box empties Text at once.
                If ClearOnEscapeKey Then TBFilter.Clear()
                Keyboard.ClearFocus()
                e.Handled = True
        End Select
    End Sub
    Private Sub TBFilter_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter and Escape are also marked handled on key down, so the key-down event goes no
        ' further and only the key-up handler above acts on these keys.
        Select Case e.Key
            Case Key.Enter
                e.Handled = True

            Case Key.Escape
                e.Handled = True
        End Select
    End Sub

    Private Sub TBFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The text box's sender and arguments are passed on unchanged. IsRelativePath is then
        ' refreshed because the typed path may have changed form.
        RaiseEvent TextChanged(sender, e)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRelativePath"))
    End Sub

    Sub New()
        InitializeComponent()
        ' The bindings inside resolve against this control; bindings a parent places on the control
        ' itself keep the parent's data context.
        MainGrid.DataContext = Me
        ' Set through the wrapper, so both the ChangeEnabled and ChangeEnabledNot notices fire
        ' once the DataContext is in place.
        ChangeEnabled = True
    End Sub

    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        ' The window updates PathHandling directly, so Text and its derived names are raised
        ' afterwards. Setting Handled stops the click from routing further.
        PathHandling.OpenFileSelectionWindow(Purpose, PurposeCaption, FileFilter)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRelativePath"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEmpty"))
        e.Handled = True
    End Sub

    Public ReadOnly Property IsRelativePath As Boolean
        Get
            Return FileFunctions.IsPathRelative(Text)
        End Get
    End Property

    ''' <summary>
    ''' Shared by every instance. Setting it to False freezes Status and StatusMessage on all
    ''' pickers at their last values, because each tick then returns at once.
    ''' </summary>
    Public Shared Property FileChecking As Boolean = True

    ''' <summary>
    ''' Checks run in order. An empty path clears the status, a save purpose needs the containing
    ''' folder to exist, a folder purpose needs the folder itself, and any other purpose needs the
    ''' file. For example, a save path of C:\data\out.txt is OK when C:\data exists, even though
    ''' out.txt does not.
    ''' </summary>
    Private Sub FileCheckTimer_Tick(sender As Object, e As EventArgs)
        If FileChecking = False Then Exit Sub

        ' The second test also catches an empty string, leaving no icon and no message.
        If IsNothing(Text) OrElse Text = Nothing Then
            Status = StatusItem.None
            StatusMessage = Nothing
            Exit Sub
        ElseIf Purpose = PathHandling.PurposeItem.FileSaveImplicit Then
            ' A relative path is checked against ReferencePath. A path with characters that are
            ' invalid in a path leaves folderName Nothing, which shows as an invalid folder.
            Dim folderName As String = Nothing
            Try
                folderName = System.IO.Path.GetDirectoryName(AbsolutePath)
            Catch ex As ArgumentException
            End Try

            If System.IO.Directory.Exists(folderName) = False Then
                Status = StatusItem.Err
                StatusMessage = FindResource("PathPickFolderInvalidSaving")
            Else
                Status = StatusItem.OK
                StatusMessage = FindResource("PathPickFolderValidSaving")
            End If
            Exit Sub
        ElseIf Purpose = PathHandling.PurposeItem.FolderImplicit Then
            If System.IO.Directory.Exists(AbsolutePath) = False Then
                Status = StatusItem.Err
                StatusMessage = FindResource("PathPickFolderInvalid")
            Else
                Status = StatusItem.OK
                StatusMessage = FindResource("PathPickFolderValid")
            End If
            Exit Sub
        ElseIf System.IO.File.Exists(AbsolutePath) Then
            ' An existing file is marked Open instead of OK when editing is disabled. Only the
            ' message differs, since both states share one icon.
            If ChangeEnabled Then
                Status = StatusItem.OK
                StatusMessage = FindResource("PathPickFileFound")
            Else
                Status = StatusItem.Open
                StatusMessage = FindResource("PathPickFileOpen")
            End If
            Exit Sub
        Else
            Status = StatusItem.Err
            StatusMessage = FindResource("PathPickFileNotFound")
        End If
    End Sub

    Private Sub PathSelect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' A DispatcherTimer ticks on the UI thread, so the handler can set bound properties and
        ' call FindResource without marshalling.
        _fileCheckTimer = New System.Windows.Threading.DispatcherTimer()
        AddHandler _fileCheckTimer.Tick, AddressOf FileCheckTimer_Tick
        ' With a one-second interval, a file created or deleted elsewhere shows in the status
        ' within about a second.
        _fileCheckTimer.Interval = New TimeSpan(0, 0, 1)
        _fileCheckTimer.Start()
    End Sub

    Private Sub PathSelect_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stopping on unload keeps a control that has been removed from checking the disk.
        _fileCheckTimer.Stop()
    End Sub

    Public Sub StopTimer()
        ' Loaded creates and starts a new timer, so reloading the control resumes checks after
        ' this call.
        _fileCheckTimer.Stop()
    End Sub

    Private Sub MakePathRelative(sender As Object, e As RoutedEventArgs)

        ' PathHandling converts its own Path. The control then raises Text and IsRelativePath and
        ' signals PathSelectModeChanged so listeners learn that the path form changed.
        PathHandling.MakePathRelative(Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRelativePath"))
        RaiseEvent PathSelectModeChanged(Me, New EventArgs())
    End Sub

    Private Sub MakePathAbsolute(sender As Object, e As RoutedEventArgs)

        ' Same sequence as MakePathRelative, converting the other way.
        PathHandling.MakePathAbsolute(Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Text"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRelativePath"))
        RaiseEvent PathSelectModeChanged(Me, New EventArgs())

    End Sub

End Class
