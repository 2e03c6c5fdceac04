Imports System.Windows
Public Class ReferenceEditFloatingWindow
    Inherits WindowLocalizable

    Public Sub New(ByVal locale As String)
        MyBase.New(locale)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
    Private Sub ButtonClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' A closed WPF window cannot be shown again, so a new one is needed.
        Me.Close()
    End Sub
End Class
