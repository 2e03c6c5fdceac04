' Shows progress in a window that binds to itself, since DataContext is set to the window.
' Minimum, Value, Maximum and Abort are stored in WPF dependency properties, and their setters
' raise PropertyChanged for both the stored property and the one computed from it. Each setter
' then calls Dispatcher.Invoke with an empty handler at Background priority, so the bar can
' repaint while the caller keeps the UI thread busy. Long-running code is expected to poll Abort,
' which the cancel button sets.
Imports System.Windows
Public Class ProgressFloatingWindow
    Inherits WindowLocalizable
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' No metadata is given, so the defaults are 0 for the integers and False for Abort; the
    ''' getters rely on implicit conversion from the Object that GetValue returns.
    ''' </summary>
    Public Shared ReadOnly _Maximum As System.Windows.DependencyProperty = DependencyProperty.Register("Maximum", GetType(Integer), GetType(ProgressFloatingWindow))
    Public Shared ReadOnly _Minimum As System.Windows.DependencyProperty = DependencyProperty.Register("Minimum", GetType(Integer), GetType(ProgressFloatingWindow))
    Public Shared ReadOnly _Value As System.Windows.DependencyProperty = DependencyProperty.Register("Value", GetType(Integer), GetType(ProgressFloatingWindow))
    Public Shared ReadOnly _Abort As System.Windows.DependencyProperty = DependencyProperty.Register("Abort", GetType(Boolean), GetType(ProgressFloatingWindow))
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Property Maximum As Integer
        Get
            Return GetValue(_Maximum)
        End Get
        Set(value As Integer)
            SetValue(_Maximum, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Maximum"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProgressPercent"))
            ' Invoke waits until the Background queue reaches the empty handler, so rendering and
            ' other higher-priority work runs first.
            Dispatcher.Invoke(AddressOf DoEventsHandler, Threading.DispatcherPriority.Background)
        End Set
    End Property

    Public Property Minimum As Integer
        Get
            Return GetValue(_Minimum)
        End Get
        Set(value As Integer)
            SetValue(_Minimum, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Minimum"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProgressPercent"))
            Dispatcher.Invoke(AddressOf DoEventsHandler, Threading.DispatcherPriority.Background)
        End Set
    End Property
    Public Property Value As Integer
        Get
            Return GetValue(_Value)
        End Get
        Set(value As Integer)
            SetValue(_Value, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Value"))
            ' ProgressPercent is computed from Value, Minimum and Maximum, so its listeners are told here.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ProgressPercent"))
            Dispatcher.Invoke(AddressOf DoEventsHandler, Threading.DispatcherPriority.Background)
        End Set
    End Property
    Public ReadOnly Property ProgressPercent As Double
        Get
            ' An empty range would divide by zero, which with VB's floating-point "/" gives NaN or
            ' Infinity rather than an exception.
            If Maximum = Minimum Then
                Return 0
            End If
            ' The division is floating point, so there is no truncation: Minimum 10, Maximum 30,
            ' Value 15 gives 100 * (5 / 20) = 25. The result is not clamped, so a Value outside
            ' the range yields a figure below 0 or above 100.
            Return 100 * ((Value - Minimum) / (Maximum - Minimum))
        End Get
    End Property
    Public Property Abort As Boolean
        Get
            Return GetValue(_Abort)
        End Get
        Set(value As Boolean)
            SetValue(_Abort, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Abort"))
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("AbortNot"))
            Dispatcher.Invoke(AddressOf DoEventsHandler, Threading.DispatcherPriority.Background)
        End Set
    End Property

    Public ReadOnly Property AbortNot As Boolean
        Get
            Return Not Abort
        End Get
    End Property
    Public Sub New(ByVal locale As String)
        MyBase.New(locale)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        DataContext = Me

        ' Each assignment here also raises its events and pumps the dispatcher. The final state is
        ' a 0..1 range at 0%.
        Minimum = 0
        Value = 0
        Maximum = 1
    End Sub
    Private Sub ButtonCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Only the flag changes: the window stays open, and the work stops only where it checks
        ' Abort.
        Abort = True
    End Sub
    Private Sub DoEvents()
        Dispatcher.Invoke(AddressOf DoEventsHandler, Threading.DispatcherPriority.Background)
    End Sub
    ''' <summary>
    ''' The body is empty on purpose, because the useful effect is the waiting inside Invoke.
    ''' </summary>
    Private Sub DoEventsHandler()
        'progress bar updates
    End Sub
End Class
