Imports System.Threading
Imports System.Threading.Tasks

Public Class ThreadHelper

    ''' <summary> 
    ''' For running any thread in STA mode contains a Task-based asynchronous pattern 
    ''' </summary> 
    ''' <typeparam name="T">Return type of the action</typeparam> 
    ''' <param name="action">Action to be executed</param> 
    ''' <returns>Task of the action return type</returns> 
    Public Shared Function RunSTAThread(Of T)(action As Func(Of T)) As Task(Of T)

        Dim tcs = New TaskCompletionSource(Of T)()
        ' Each call creates a new foreground thread, which keeps the process alive until action
        ' returns.
        Dim staThread = New Thread(Sub()
                                       Try
                                           Dim result = action()
                                           tcs.TrySetResult(result)
                                       Catch ex As Exception
                                           ' An exception from action faults the returned task
                                           ' instead of ending the thread unobserved.
                                           tcs.TrySetException(ex)
                                       End Try
                                   End Sub)
        ' The apartment state must be set before Start; it cannot be changed once the thread runs.
        staThread.SetApartmentState(ApartmentState.STA)
        staThread.Start()
        Return tcs.Task

    End Function

End Class
