Imports System.Runtime.InteropServices

Public Module MarshalHelper
    ''' <summary>
    ''' Because arg is ByRef, the caller's variable is cleared. This only happens for non-Nothing
    ''' COM objects; other values are left unchanged.
    ''' </summary>
    Public Sub Release(Of t)(ByRef arg As t)
        If Not IsNothing(arg) AndAlso Marshal.IsComObject(arg) Then
            Try
                ' Errors from the release are swallowed, and the reference is still cleared.
                Marshal.ReleaseComObject(arg) 'REMEMBER: ALWAYS set com objects to nothing unless you want to leak process after closing Application!!!
            Catch ex As Exception
                'eat it
            Finally
                arg = Nothing
            End Try
        End If
    End Sub
End Module
