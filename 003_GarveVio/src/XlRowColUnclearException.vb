''' <summary>
''' Exception type whose only constructor takes no arguments and adds nothing beyond Exception's
''' defaults.
''' </summary>
Public Class XlRowColUnclearException
    Inherits Exception
    Public Sub New()
    End Sub
End Class
