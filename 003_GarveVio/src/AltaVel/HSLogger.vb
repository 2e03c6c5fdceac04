' Adapts a log4net logger to the ILogger interface. Log maps each LogEntry severity onto a log4net
' level and counts the Error and Fatal entries it forwards; callers read these counts through
' ErrorCount and FatalCount and zero them with ResetCounters. GetLog is separate from the logger:
' it reads a fixed log file from the temp directory back as text.
Imports log4net

Namespace AltaVel
Public Class HSLogger
    Implements ILogger

#Region "HSLogger"
    Private ReadOnly m_Adaptee As log4net.ILog
    ''' <summary>
    ''' Raised only by Log for Error entries, and set back to zero by the constructor and
    ''' ResetCounters.
    ''' </summary>
    Private _errorCount As Integer
    Private _fatalCount As Integer
#End Region

#Region "Properties"
    Public ReadOnly Property ErrorCount As Integer
        Get
            Return _errorCount
        End Get
    End Property

    Public ReadOnly Property FatalCount As Integer
        Get
            Return _fatalCount
        End Get
    End Property

#End Region

#Region "CTOR"
    ''' <summary>
    ''' ctor
    ''' </summary>
    ''' <param name="adaptee">The logger to be adapted</param>
    Public Sub New(adaptee As log4net.ILog)
        m_Adaptee = adaptee
        ResetCounters()
    End Sub
#End Region

#Region "Methods"

    Public Sub ResetCounters()
        _errorCount = 0
        _fatalCount = 0
    End Sub

    Public Sub Log(entry As LogEntry) Implements ILogger.Log
        ' None is logged at Debug level and OK at Info level. A severity with no matching Case is
        ' not forwarded and leaves both counters unchanged.
        Select Case entry.Severity
            Case LoggingEventType.Debug, LoggingEventType.None
                m_Adaptee.Debug(entry.Message, entry.Exception)
            Case LoggingEventType.Information, LoggingEventType.OK
                m_Adaptee.Info(entry.Message, entry.Exception)
            Case LoggingEventType.Warning
                m_Adaptee.Warn(entry.Message, entry.Exception)
            Case LoggingEventType.Error
                m_Adaptee.Error(entry.Message, entry.Exception)
                ' The count is raised after the adaptee call, so an exception thrown by log4net
                ' leaves the count as it was.
                _errorCount += 1
            Case LoggingEventType.Fatal
                m_Adaptee.Fatal(entry.Message, entry.Exception)
                _fatalCount += 1
        End Select
    End Sub

    Public Function GetLog() As String
        Dim logPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SlideFab.log")
        If System.IO.File.Exists(logPath) Then
            Dim LogContent As String = Nothing
            Try
                ' FileShare.ReadWrite lets the file open while another writer still holds it open
                ' for writing.
                Using fs As New System.IO.FileStream(logPath,
                                                     System.IO.FileMode.Open,
                                                     System.IO.FileAccess.Read,
                                                     System.IO.FileShare.ReadWrite)
                    Using sr As New System.IO.StreamReader(fs, System.Text.Encoding.UTF8)
                        LogContent = sr.ReadToEnd
                    End Using
                End Using
            Catch ex As Exception
                MsgBox("Error reading log file at " & logPath)
            End Try
            ' LogContent is still Nothing when reading failed, so callers get Nothing both for a
            ' missing file and for one that could not be read.
            Return LogContent
        End If
        Return Nothing
    End Function
#End Region

End Class
End Namespace
