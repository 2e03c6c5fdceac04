Imports GarveVio

Public Class LogViewer
    Inherits Window

    Public Property LogString As String

    Public Sub New(ByRef log As AltaVel.HSLogger)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
        ' The log text is read once, here; later entries are not shown.
        Me.LogString = log.GetLog
    End Sub
End Class
