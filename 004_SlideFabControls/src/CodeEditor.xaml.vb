' A dialog holding two editable code strings, CodeRunBeforeAssignment and CodeRunAfterAssignment,
' stored as dependency properties. The window binds its XAML to itself, and its Save and Cancel
' handlers set DialogResult and close, so a caller opens it with ShowDialog and reads both strings
' when it returns True.
Imports System.ComponentModel
Imports System.Windows
Imports RenleDex

Public Class CodeEditorWindow
    Inherits WindowLocalizable
    Implements INotifyPropertyChanged

    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Shared ReadOnly _CodeRunBeforeAssignment As DependencyProperty = DependencyProperty.Register("CodeRunBeforeAssignment", GetType(String), GetType(CodeEditorWindow))
    Public Shared ReadOnly _CodeRunAfterAssignment As DependencyProperty = DependencyProperty.Register("CodeRunAfterAssignment", GetType(String), GetType(CodeEditorWindow))


    Public Property CodeRunBeforeAssignment As String
        Get
            Return CStr(GetValue(_CodeRunBeforeAssignment))
        End Get
        Set(value As String)
            SetValue(_CodeRunBeforeAssignment, value)
            ' WPF bindings write through SetValue directly and skip this setter, so the event
            ' fires only for assignments made in code.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CodeRunBeforeAssignment"))
        End Set
    End Property

    Public Property CodeRunAfterAssignment As String
        Get
            Return CStr(GetValue(_CodeRunAfterAssignment))
        End Get
        Set(value As String)
            SetValue(_CodeRunAfterAssignment, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CodeRunAfterAssignment"))
        End Set
    End Property

    Public Sub New(locale As String)
        MyBase.New(locale)

        ' This call is required by the designer.
        InitializeComponent()
        ' With the window as its own DataContext, XAML bindings resolve against these two
        ' properties.
        DataContext = Me
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult is only valid on a window opened with ShowDialog; otherwise it
        ' throws.
        DialogResult = True
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
End Class
