' Wraps user32 functions that read a window's rectangle and placement, move it, show or hide it,
' and bring it to the front. GetWindowState fills a WINDOWPLACEMENT and returns its show command,
' which callers can compare with the SW_ constants.
Imports System.Runtime.InteropServices

Public Module WindowCalls

    ' Commands to show or hide a window through the Win32 API.
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Const SW_MAXIMIZE As Integer = 3
    Public Const SW_MINIMIZE As Long = 6

    'handy structures
    Public Structure WP_RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Public Structure WP_POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' Field order and types match the native layout: three integers, two points and a rectangle,
    ''' 44 bytes in all.
    ''' </summary>
    Public Structure WINDOWPLACEMENT
        Dim Length As Integer
        Dim flags As Integer
        Dim showCmd As Integer
        Dim ptMinPosition As WP_POINTAPI
        Dim ptMaxPosition As WP_POINTAPI
        Dim rcNormalPosition As WP_RECT
    End Structure

    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Public Function GetWindowRectangle(ByVal Handle As IntPtr, ByRef Rectangle As WP_RECT) As Boolean
    End Function

    <DllImport("User32.dll")>
    Public Function MoveWindow(ByVal handle As IntPtr,
                              ByVal x As Integer,
                              ByVal y As Integer,
                              ByVal width As Integer,
                              ByVal height As Integer,
                              ByVal redraw As Boolean) As Boolean
    End Function

    Declare Function ShowWindow Lib "User32.dll" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Declare Function BringWindowToTop Lib "User32.dll" (ByVal hwnd As IntPtr) As Boolean
    Declare Function GetWindowPlacement Lib "user32" (ByVal hWnd As IntPtr, ByRef lpwndpl As WINDOWPLACEMENT) As Long

    Function GetWindowState(hWnd As IntPtr) As Long
        Dim lpwndpl As WINDOWPLACEMENT

        ' The native call expects Length to hold the structure size before it runs; Len gives 44
        ' here.
        lpwndpl.Length = Len(lpwndpl)
        GetWindowPlacement(hWnd, lpwndpl)
        ' If the call fails, showCmd stays zero, the same value as SW_HIDE.
        GetWindowState = lpwndpl.showCmd
    End Function

End Module
