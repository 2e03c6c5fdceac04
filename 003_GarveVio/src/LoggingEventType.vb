''' <summary>
''' Values rise with severity; NotDefined (0) is the enum's default value.
''' </summary>
Public Enum LoggingEventType As Integer
    NotDefined = 0
    Debug = 1
    Information = 2
    Warning = 3
    [Error] = 4
    Fatal = 5
End Enum
