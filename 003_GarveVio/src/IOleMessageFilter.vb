Imports System.Runtime.InteropServices
''' <summary>
''' Return values for HandleInComingCall; RETRYLATER leads the caller's filter to get
''' RetryRejectedCall.
''' </summary>
Friend Enum SERVERCALL
    SERVERCALL_ISHANDLED = 0
    SERVERCALL_REJECTED = 1
    SERVERCALL_RETRYLATER = 2
End Enum

''' <summary>
''' Return values for MessagePending, telling COM how to treat window messages arriving during a
''' call.
''' </summary>
Friend Enum PENDINGMSG
    PENDINGMSG_CANCELCALL = 0
    PENDINGMSG_WAITNOPROCESS = 1
    PENDINGMSG_WAITDEFPROCESS = 2
End Enum

''' <summary>
''' The GUID and member order must match the COM interface exactly, because COM calls members by
''' slot position. PreserveSig passes the integer result through as-is instead of turning it
''' into exceptions.
''' </summary>
<ComImportAttribute()>
<InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)>
<Guid("00000016-0000-0000-C000-000000000046")>
Friend Interface IOleMessageFilter

    ''' <summary>
    ''' This method is called to inform the OLE message filter that a server is about to process an incoming OLE message call.
    ''' </summary>
    ''' <param name="dwCallType"></param>
    ''' <param name="hTaskCaller"></param>
    ''' <param name="dwTickCount"></param>
    ''' <param name="lpInterfaceInfo"></param>
    ''' <returns></returns>
    <PreserveSig>
    Function HandleInComingCall(dwCallType As Integer,
                                    hTaskCaller As IntPtr,
                                    dwTickCount As Integer,
                                    lpInterfaceInfo As IntPtr) As Integer

    ''' <summary>
    ''' OnCallRejected is called when the current call is rejected. This occurs only if the call has been rejected with SERVERCALL_RETRYLATER.
    ''' </summary>
    ''' <returns></returns>
    <PreserveSig>
    Function RetryRejectedCall(hTaskCallee As IntPtr,
                           dwTickCount As Integer,
                           dwRejectType As Integer) As Integer

    ''' <summary>
    ''' This method enables your application to display some user interface (UI), 
    ''' such as a dialog box, while an OLE message is pending.
    ''' </summary>
    ''' <returns></returns>
    <PreserveSig>
    Function MessagePending(hTaskCallee As IntPtr,
                                dwTickCount As Integer,
                                dwPendingType As Integer) As Integer

End Interface
