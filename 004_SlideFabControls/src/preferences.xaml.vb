' Shows a WPF preferences dialog whose controls bind to the window's own dependency properties,
' because the constructor sets the DataContext to the window itself. When the window loads, it
' copies the current values from My.Settings, and the update-check flag from SlideFabLogic's
' settings, into those properties. Saving writes them back, puts the setting's declared default in
' place of a partition size below 1, persists with a single My.Settings.Save call and closes.
' Cancel closes without writing anything back.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Public Class Preferences
    Inherits RenleDex.WindowLocalizable
    Implements INotifyPropertyChanged

    Public Shared ReadOnly _Multipane As DependencyProperty = DependencyProperty.Register("Multipane", GetType(Boolean), GetType(Preferences))

    Public Property Multipane As Boolean
        Get
            Return GetValue(_Multipane)
        End Get

        Set(value As Boolean)
            SetValue(_Multipane, value)
            ' WPF bindings write to the dependency property directly and skip this setter, so this
            ' event fires only when code assigns the property, as the Loaded handler does.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Multipane"))
        End Set
    End Property


    Public Shared ReadOnly _OutputPresentationPartitionSizeInSlides As DependencyProperty = DependencyProperty.Register("OutputPresentationPartitionSize", GetType(Integer), GetType(Preferences))

    Public Property OutputPresentationPartitionSizeInSlides As Integer
        Get
            Return GetValue(_OutputPresentationPartitionSizeInSlides)
        End Get

        Set(value As Integer)
            SetValue(_OutputPresentationPartitionSizeInSlides, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OutputPresentationPartitionSizeInSlides"))
        End Set
    End Property

Public Shared ReadOnly _AutoCheckForUpdates As DependencyProperty = DependencyProperty.Register("AutoCheckForUpdates", GetType(Boolean), GetType(Preferences))

    Public Property AutoCheckForUpdates As Boolean
        Get
            Return GetValue(_AutoCheckForUpdates)
        End Get

        Set(value As Boolean)
            SetValue(_AutoCheckForUpdates, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoCheckForUpdates"))
        End Set
    End Property

    Public Shared ReadOnly _RestorePaneVisibility As DependencyProperty = DependencyProperty.Register("RestorePaneVisibility", GetType(Boolean), GetType(Preferences))

    Public Property RestorePaneVisibility As Boolean
        Get
            Return GetValue(_RestorePaneVisibility)
        End Get

        Set(value As Boolean)
            SetValue(_RestorePaneVisibility, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RestorePaneVisibility"))
        End Set
    End Property

    Sub New(ByVal locale As String)
        MyBase.New(locale)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.DataContext = Me
    End Sub
    ''' <summary>
    ''' Closes without copying the bound values to settings, so any edits made in the dialog are
    ''' discarded.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Preferences_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Assigning through the CLR properties updates the bound controls and raises
            ' PropertyChanged for each value.
            Multipane = My.Settings.Multipane
            RestorePaneVisibility = My.Settings.RestorePaneVisibility
            OutputPresentationPartitionSizeInSlides = My.Settings.OutputPresentationPartitionSizeInSlides
            If OutputPresentationPartitionSizeInSlides <= 0 Then
                My.Settings.OutputPresentationPartitionSizeInSlides = CInt(My.Settings.PropertyValues("OutputPresentationPartitionSizeInSlides").Property.DefaultValue)
            End If
            AutoCheckForUpdates = SlideFabLogic.ProjectSettings.AutoCheckForUpdates
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SavePreferences_Click(sender As Object, e As RoutedEventArgs)
        My.Settings.RestorePaneVisibility = RestorePaneVisibility
        My.Settings.Multipane = Multipane

        ' A size of 0 or less is never stored. For example, an entered 0 takes the else branch,
        ' which reads the default from the setting's metadata and converts it with CInt.
        If OutputPresentationPartitionSizeInSlides >= 1 Then
            My.Settings.OutputPresentationPartitionSizeInSlides = OutputPresentationPartitionSizeInSlides
        Else
            My.Settings.OutputPresentationPartitionSizeInSlides = CInt(My.Settings.PropertyValues("OutputPresentationPartitionSizeInSlides").Property.DefaultValue)
        End If

        ' This flag goes through SlideFabLogic's settings rather than this project's My.Settings.
        SlideFabLogic.ProjectSettings.AutoCheckForUpdates = AutoCheckForUpdates
        ' One Save covers every My.Settings assignment above, unlike the ProjectSettings setters,
        ' which save on each assignment.
        My.Settings.Save()
        Me.Close()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
