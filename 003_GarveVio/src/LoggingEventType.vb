''' <summary>
''' Debug to Fatal rise with severity; NotDefined (0) is the enum's default value. None, Info and
''' Exception are other names for NotDefined, Information and Error. OK marks a completed step
''' and Start, the same value, the entry that opens one; both are logged as information.
''' </summary>
Public Enum LoggingEventType As Integer
    NotDefined = 0
    Debug = 1
    Information = 2
    Warning = 3
    [Error] = 4
    Fatal = 5
    OK = 6
    Info = Information
    Exception = [Error]
    Start = OK
    None = NotDefined
End Enum
