''' <summary>
''' A LogEntry represents a message that shall be logged.
''' </summary>
Public Class LogEntry

#Region "Fields"
    ''' <summary>
    ''' The severity of the message.
    ''' </summary>
    Public ReadOnly Severity As LoggingEventType

    ''' <summary>
    ''' The message to log.
    ''' </summary>
    Public ReadOnly Message As String

    ''' <summary>
    ''' The exception to log.
    ''' </summary>
    Public ReadOnly Exception As Exception
#End Region

#Region "CTOR"
    ''' <summary>
    ''' Creates a new log entry.
    ''' <br/>Do not create a log entry directly,
    ''' <br/>use <see cref="SlideFab.Instances.Logger"/> instead.
    ''' </summary>
    ''' <param name="severity">The severity of the message.</param>
    ''' <param name="message">The message to log.</param>
    Public Sub New(severity As LoggingEventType, message As String, Optional exception As Exception = Nothing)
        If IsNothing(message) Then Throw New ArgumentNullException("message")
        ' Comparing to Nothing also matches "", so empty messages are rejected here. Nothing was
        ' already rejected above.
        If message = Nothing Then Throw New ArgumentException("empty", "message")

        Me.Severity = severity
        Me.Message = message
        Me.Exception = exception
    End Sub
#End Region

End Class
