''' <summary>
''' Event data carrying a single String, passed in through the constructor.
''' </summary>
Public Class StringEventArgs
    Inherits EventArgs

    Public Property StringProperty As String
    Public Sub New(ByVal s As String)
        MyBase.New()
        StringProperty = s
    End Sub

End Class
