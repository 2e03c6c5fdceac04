Imports System.Runtime.InteropServices

''' <summary>
''' Message filter that retries calls Excel rejects while busy, instead of letting them fail at
''' once.
''' </summary>
Public Class OleMessageFilter
    Implements IOleMessageFilter
    <DllImport("Ole32.dll")>
    Private Shared Function CoRegisterMessageFilter(newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Integer
    End Function
    '
    ' Class containing the IOleMessageFilter
    ' thread error-handling functions.

    ' Start the filter.
    Public Shared Sub Register()
        Dim newFilter As IOleMessageFilter = New OleMessageFilter()
        Dim oldFilter As IOleMessageFilter = Nothing
        ' COM only uses message filters on STA threads, so on other threads nothing is registered
        ' and rejected calls are not retried.
        If Threading.Thread.CurrentThread.GetApartmentState() = Threading.ApartmentState.STA Then
            CoRegisterMessageFilter(newFilter, oldFilter)
        End If
    End Sub

    ' Done with the filter, close it.
    Public Shared Sub Revoke()
        Dim oldFilter As IOleMessageFilter = Nothing
        ' Registering Nothing removes the filter from the current thread.
        CoRegisterMessageFilter(Nothing, oldFilter)
    End Sub

    ' IOleMessageFilter functions.
    ' Handle incoming thread requests.
    Private Function HandleInComingCall(dwCallType As Integer, hTaskCaller As IntPtr, dwTickCount As Integer, lpInterfaceInfo As IntPtr) As Integer Implements IOleMessageFilter.HandleInComingCall
        ' 0 accepts every incoming call.
        Return 0
    End Function

    ' Thread call was rejected, so try again.
    Private Function RetryRejectedCall(hTaskCallee As IntPtr, dwTickCount As Integer, dwRejectType As Integer) As Integer Implements IOleMessageFilter.RetryRejectedCall
        ' dwTickCount is not checked, so a call that is rejected with retry-later keeps being
        ' retried every 100 ms for as long as the server keeps rejecting it.
        If dwRejectType = 2 Then
            ' flag = SERVERCALL_RETRYLATER.
            ' Retry the thread call after 100 milliseconds.
            Return 100
        End If
        ' Too busy; cancel call.
        Return -1
    End Function

    Private Function MessagePending(hTaskCallee As IntPtr, dwTickCount As Integer, dwPendingType As Integer) As Integer Implements IOleMessageFilter.MessagePending
        ' PENDINGMSG_WAITDEFPROCESS
        Return 2
    End Function

End Class
