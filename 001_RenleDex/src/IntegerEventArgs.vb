''' <summary>
''' Event data carrying a single Integer, passed in through the constructor.
''' </summary>
Public Class IntegerEventArgs
    Inherits EventArgs

    Public Property IntegerProperty As Integer
    Public Sub New(ByVal s As Integer)
        MyBase.New()
        IntegerProperty = s
    End Sub

End Class
