' General helpers: a generic swap, a retry loop that runs an action until it stops throwing, and
' conversions between radians and degrees. The retry loop handles COM errors on their own terms.
' It gives up at once on one code and waits longer on another. It writes to the optional logger
' only when it gives up.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Module MiscFunctions

    ''' <summary>
    ''' Exchanges the caller's two variables through a temporary, so after Swap(x, y) with x=1 and
    ''' y=2, x holds 2 and y holds 1.
    ''' </summary>
    Public Sub Swap(Of T)(ByRef a As T, ByRef b As T)
        Dim temp As T
        temp = a
        a = b
        b = temp
    End Sub

    ''' <summary>
    ''' Makes up to numRetries + 1 attempts, because the loop ends only once retry exceeds
    ''' numRetries; with the default of 10 that is 11 tries. Returns True on the first attempt that
    ''' does not throw, otherwise False. A negative numRetries still allows one attempt.
    ''' </summary>
    Public Function ReTryUntilSuccess(command As Action, Optional log As AltaVel.HSLogger = Nothing, Optional initialDelayMs As Integer = 0, Optional numRetries As Integer = 10) As Boolean

        Dim success As Boolean
        Dim retry As Integer = 0

        If initialDelayMs > 0 Then Thread.Sleep(initialDelayMs)

        Do
            success = True

            Try

                command.Invoke()

                ' wait a little longer between each retry
                Thread.Sleep(retry * 5)
                Task.Delay(retry * 5).ConfigureAwait(False)

            Catch ex As COMException

                If ex.ErrorCode = &H800706BA Then
                    'RPC Failure! server is not available. No need to retry in this case.
                    If Not IsNothing(log) Then log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error with retry until success", ex, "command", command.Method, "Try", retry, "Limit", numRetries).Serialize, ex))
                    Return False
                End If
                'busy... wait longer each time
                If ex.ErrorCode = &H8001010A Then
                    ' The wait grows with the attempt number: on retry 3 it sleeps 750 ms, and the
                    ' failure path below then adds 15 ms more.
                    Thread.Sleep(retry * 250)
                    Task.Delay(retry * 250).ConfigureAwait(True)
                End If

                ' Logs only on the last allowed attempt, so earlier failures leave no entry.
                If retry = numRetries Then
                    'Support logging.
                    If Not IsNothing(log) Then log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error with retry until success", ex, "command", command.Method, "Try", retry, "Limit", numRetries).Serialize, ex))
                End If
                success = False

            Catch ex As Exception

                If retry = numRetries Then
                    'Support logging.
                    If Not IsNothing(log) Then log.Log(New LogEntry(LoggingEventType.Error, New JSONLogEntryException("Error with retry until success", ex, "command", command.Method, "Try", retry, "Limit", numRetries).Serialize, ex))
                End If
                success = False

            End Try

            If Not success Then
                ' wait a little longer between each retry
                Thread.Sleep(retry * 5)
                Task.Delay(retry * 5).ConfigureAwait(False)
            End If

            ' loop until command succeeds or we retried often enough
            retry += 1
        Loop Until success OrElse retry > numRetries

        Return success

    End Function

    Public Function rad2deg(ByVal rad As Double) As Double
        ' 4 * Atan(1) equals pi, so an input of pi / 2 gives 90.
        Dim deg As Double = rad * (180.0 / (4 * Math.Atan(1)))
        Return deg

    End Function

    Public Function deg2rad(ByVal deg As Double) As Double
        Dim rad As Double = deg * ((4 * Math.Atan(1)) / 180)
        Return rad
    End Function

End Module
