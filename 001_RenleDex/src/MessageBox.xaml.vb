' Shows a titled message window that counts down in its title bar and closes itself when the
' delay, given in milliseconds, runs out. The Loaded handler runs the countdown on a background
' task and sends each title update and the final close back to the UI thread.
Imports System.ComponentModel
Imports System.Windows

Public Class MessageBox
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Delay As Integer
    Private origTitle As String
    Public Shared ReadOnly _Message As DependencyProperty = DependencyProperty.Register("Message", GetType(String), GetType(MessageBox))
    Public Property Message() As String
        Get
            Return CStr(GetValue(_Message))
        End Get
        Set(ByVal value As String)
            SetValue(_Message, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Message"))
        End Set
    End Property
#Region "constructors"
    Public Sub New(ByVal title As String, ByVal message As String, ByVal delay As Integer)
        InitializeComponent()
        ' Binding to itself lets the XAML reach the Message property.
        DataContext = Me
        Me.Message = message
        origTitle = title
        Me.Delay = delay
        Me.Title = title
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Message"))
    End Sub
#End Region
    Private Sub MessageBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Task.Run(
            Sub()
                ' CInt rounds half to even, so 2500 ms counts 2 then 1, and under 500 ms the loop
                ' never runs and the window closes at once.
                For i As Integer = CInt(Me.Delay / 1000) To 1 Step -1
                    Me.Dispatcher.Invoke(Sub()
                                             Me.Title = origTitle & " (" & i.ToString & ")"
                                         End Sub)
                    ' The wait runs on the background thread, outside Invoke, so the window stays
                    ' responsive.
                    System.Threading.Thread.Sleep(1000)
                Next
                Me.Dispatcher.Invoke(Sub()
                                         Me.Close()
                                     End Sub)
            End Sub)
    End Sub
End Class
