Imports GarveVio.AltaVel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Helper module for easy, resilient copy/paste.
''' </summary>
Public Module ClipBoardHelper
    ''' <summary>
    ''' Copy and then paste from clipboard multiple times until success.
    ''' We assume that there is a way to measure the success of the paste e.g. number of rows before and after the paste. The <paramref name="measure"/> Function is repeatedly applied until the result
    ''' doesn't equal the initial result. Because pasting can take a lot longer than we expect, <paramref name="numRetries"/> prevents this process taking too long.
    ''' BEWARE:
    ''' Idempotency matters. At what point in repeatedly copying and pasting might we end up accidentally duplicating data in the application? 
    ''' </summary>
    ''' <param name="copyAction">Action for copying</param>
    ''' <param name="pasteAction">Action for pasting</param>
    ''' <param name="measure">Function to measure the success of pasting</param>
    ''' <param name="log"></param>
    ''' <param name="numRetries">Limit the total number of times we try to pate</param>
    ''' <returns>Boolean to indicate that the pasting process was successful</returns>
    ''' <remarks></remarks>
    Public Function CopyPasteUntilSuccess(copyAction As Action,
                                          pasteAction As Action,
                                          measure As Func(Of Integer),
                                          log As HSLogger,
                                          Optional numRetries As Integer = 200) As Boolean
        ' Note the measure before doing anything.
        Dim measureA As Integer = measure.Invoke

        ' measureB starts equal to measureA, so if no measurement ever succeeds the loop keeps
        ' pasting until numRetries runs out.
        Dim measureB As Integer = measureA

        ' The attempt counter starts at 1 and scales every wait below. For example, attempt 4
        ' sleeps 20 ms between copy and paste.
        Dim clip_try = 1
        ' Repeatedly attempt the copy/paste process as long as the measured outcome doesn't change.
        Do
            ' At each iteration, assume success.
            Dim clip_success = True
            Try
                copyAction.Invoke()
                ' The wait between copy and paste grows by 5 ms on each attempt, giving the
                ' copied data longer to reach the clipboard.
                Threading.Thread.Sleep(clip_try * 5)
                Task.Delay(clip_try * 5).ConfigureAwait(False)
                pasteAction.Invoke()
            Catch ex As COMException
                ' Only this COM error code gets the longer back-off of 250 ms per attempt,
                ' e.g. 1 second on attempt 4. Other COM errors go straight to the short wait
                ' below.
                If ex.ErrorCode = -2147417846 Then
                    Threading.Thread.Sleep(clip_try * 250)
                    Task.Delay(clip_try * 250).ConfigureAwait(True)
                End If
                ' The error is logged only on the last permitted attempt, so failures that are
                ' later recovered leave no trace in the log.
                If clip_try = numRetries Then log.Log(New LogEntry(LoggingEventType.Error,
                                                                   New JSONLogEntryException("Error with copy/paste",
                                                                                             ex,
                                                                                             "Copy", copyAction.Method,
                                                                                             "Paste", pasteAction.Method,
                                                                                             "Try", clip_try,
                                                                                             "Limit", numRetries).Serialize(),
                                                                   ex))
                clip_success = False
            Catch ex As Exception
                If clip_try = numRetries Then log.Log(New LogEntry(LoggingEventType.Error,
                                                                   New JSONLogEntryException("Error with copy/paste",
                                                                                             ex,
                                                                                             "Copy", copyAction.Method,
                                                                                             "Paste", pasteAction.Method,
                                                                                             "Try", clip_try,
                                                                                             "Limit", numRetries).Serialize(),
                                                                   ex))
                clip_success = False
            End Try

            ' If the attempt at copy/paste failed, try again.
            If clip_success = False Then
                Threading.Thread.Sleep(clip_try * 5)
                Task.Delay(clip_try * 5).ConfigureAwait(False)
                ' Jumping to Attempt skips the re-measure, so a failed copy/paste only
                ' advances the counter. measureB keeps its previous value.
                GoTo Attempt
            End If

            ' Re-measure the output of the copy operation and sleep in the event of failure to measure the copy.
            Dim measurement_success As Boolean
            ' This inner loop retries only the measurement, never the copy/paste, and gives up
            ' after numRetries tries. If every try fails, measureB is left unchanged and the
            ' outer loop pastes again.
            Dim copy_success_attempt = 1
            Do
                measurement_success = True
                Try
                    measureB = measure.Invoke
                Catch ex As COMException
                    ' This uses the same back-off rule as the copy/paste step, keyed to the
                    ' measurement attempt count.
                    If ex.ErrorCode = -2147417846 Then
                        Threading.Thread.Sleep(copy_success_attempt * 250)
                        Task.Delay(copy_success_attempt * 250).ConfigureAwait(True)
                    End If
                    measurement_success = False
                Catch ex As Exception
                    measurement_success = False
                End Try
                ' If the attempt at measurement failed, try again.
                If measurement_success = False Then
                    Threading.Thread.Sleep(copy_success_attempt * 5)
                    Task.Delay(copy_success_attempt * 5).ConfigureAwait(False)
                End If
                copy_success_attempt = copy_success_attempt + 1
            Loop Until measurement_success OrElse (copy_success_attempt > numRetries)
Attempt:
            ' The outer loop stops as soon as the measure differs from the first reading,
            ' whether it went up or down, or once the counter passes numRetries.
            clip_try = clip_try + 1
        Loop While (measureA = measureB AndAlso clip_try <= numRetries)
        ' Test for reasdon we broke the above copy/paste repeat loop.
        Return measureA <> measureB
    End Function

    ''' <summary>
    ''' Lazy mechanism for clearing the application-level clipboard.
    ''' To reduce application clipboard errors, it's better to use the windows clipboard to do the copying.
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Sub ClearClipboard(log As HSLogger, Optional numRetries As Integer = 100)
        ' The counter starts at 0, so up to numRetries + 1 clears are attempted, and only the
        ' final one is logged. Being Async Sub, callers cannot await it and get control back
        ' at the first Await.
        Dim clip_try As Long = 0
        Dim clipSuccess As Boolean
        Do
            clipSuccess = True
            Try
                ' Windows.Clipboard needs an STA thread, so calls from any other apartment are
                ' handed to a new STA thread instead.
                If Threading.Thread.CurrentThread.GetApartmentState() = Threading.ApartmentState.STA Then
                    Windows.Clipboard.Clear()
                Else
                    ClearClipboardOnSta()
                End If
            Catch ex As COMException
                If clip_try = numRetries Then log.Log(New LogEntry(LoggingEventType.Error,
                                                                   New JSONLogEntryException("Error clearing clipboard",
                                                                                             ex,
                                                                                             "Try", clip_try,
                                                                                             "Limit", numRetries).Serialize(),
                                                                   ex))
                clipSuccess = False
            Catch ex As Exception
                If clip_try = numRetries Then log.Log(New LogEntry(LoggingEventType.Error,
                                                                   New JSONLogEntryException("Error clearing clipboard",
                                                                                             ex,
                                                                                             "Try", clip_try,
                                                                                             "Limit", numRetries).Serialize(),
                                                                   ex))
                clipSuccess = False
            End Try
            If Not clipSuccess Then
                ' With the default of 100 retries, this 10 ms pause adds up to about a second
                ' of waiting at most.
                Await Task.Delay(10)
            End If
            clip_try = clip_try + 1
        Loop Until clipSuccess OrElse clip_try > numRetries
    End Sub

    Private Sub ClearClipboardOnSta()
        Dim err As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Windows.Clipboard.Clear()
                                          Catch ex As Exception
                                              err = ex
                                          End Try
                                      End Sub)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        If err IsNot Nothing Then Throw err
    End Sub
End Module
