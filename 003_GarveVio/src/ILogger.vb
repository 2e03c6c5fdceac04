''' <summary>
''' Defines the sink contract: an implementation takes one LogEntry per call to Log.
''' </summary>
Public Interface ILogger
    Sub Log(entry As LogEntry)
End Interface
