' A busy window: while it is visible, a dispatcher timer moves a step counter forward every 100 ms
' and wraps it at 40. On each tick the timer also calls a delegate given by the caller, and the
' first True stops the timer, hides the window and closes it. PassedSteps and RemainingSteps raise
' PropertyChanged together, so bindings through DataContext = Me stay in step. Visibility changes
' start and stop the timer, so the delegate is never called before the window is shown.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Threading

Public Class BusyWindow
    Inherits WindowLocalizable
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Shared ReadOnly _PassedSteps As DependencyProperty = DependencyProperty.Register("PassedSteps", GetType(Single), GetType(BusyWindow))
    Private Const TotalSteps As Integer = 40
    Public Property PassedSteps As Single
        Get
            Return CSng(GetValue(_PassedSteps))
        End Get
        Set(value As Single)
            SetValue(_PassedSteps, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("PassedSteps"))
            ' RemainingSteps is computed and has no setter, so its change is announced whenever
            ' PassedSteps is set.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("RemainingSteps"))
        End Set
    End Property
    Public ReadOnly Property RemainingSteps As Single
        Get
            ' With PassedSteps from 0 to 39, this gives 40 down to 1.
            Return CSng(TotalSteps - PassedSteps)
        End Get
    End Property
    Public Shared ReadOnly _Text As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(BusyWindow))
    Public Property Text As String
        Get
            Return CStr(GetValue(_Text))
        End Get
        Set(value As String)
            SetValue(_Text, value)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Text"))
        End Set
    End Property

    Private ReadOnly m_timer As DispatcherTimer
    Public Delegate Function DGetCloseSignal() As Boolean
    Private ReadOnly m_GetCloseSignal As DGetCloseSignal

    Public Sub New(locale As String, getCloseSignal As DGetCloseSignal)
        MyBase.New(locale)
        InitializeComponent()
        m_GetCloseSignal = getCloseSignal
        PassedSteps = 0
        m_timer = New DispatcherTimer
        m_timer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        AddHandler m_timer.Tick, AddressOf Tick

        DataContext = Me
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        ' The counter wraps at TotalSteps: after 39 the next tick gives (39 + 1) Mod 40 = 0.
        PassedSteps = (PassedSteps + 1) Mod TotalSteps
        ' This runs on the UI thread once per tick, so a slow delegate stalls the animation.
        If m_GetCloseSignal() Then
            m_timer.Stop()
            ' Removing the handler means no later Tick runs against the closed window.
            RemoveHandler m_timer.Tick, AddressOf Tick
            Hide()
            Close()
        End If
    End Sub

    Private Sub BusyWindow_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Visibility is checked, not the event's new value, so the Hide in Tick also lands here
        ' and stops the timer again.
        If Visibility = Windows.Visibility.Visible Then
            m_timer.Start()
        Else
            m_timer.Stop()
        End If
    End Sub
End Class
