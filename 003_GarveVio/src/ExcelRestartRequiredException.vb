''' <summary>
''' Defines an exception type that adds no members beyond its Exception base.
''' </summary>
Public Class ExcelRestartRequiredException
    Inherits Exception

End Class
